' Fills the grid on the form passed in with a sales report grouped by salesman, then by product
' label, then by product and MRP, with totals at each level. It first builds WHERE clauses from
' ready-made list arguments, joins the sale and transfer-out queries according to the report type,
' and opens them sorted by salesman, label, product and MRP. One pass over that sorted recordset
' finds each change of group by comparing the current key with the one kept from the previous
' record. As groups close it writes header and total rows, and it keeps four levels of sums. A
' progress window lets the user cancel, and the finished report is logged for the operator.
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' P_TSalesman, P_TLabel and P_THQR are pasted straight into SQL IN lists, so each must already
    ''' be list text such as 'A','B'. p_Dt1 and p_Dt2 go inside # date literals, while cdt1 and cdt2
    ''' only feed the titles. P_RTYPE picks the sources: 1 for sales, 2 for transfers out, 3 for
    ''' both.
    ''' </summary>
    Public Sub Sk_SalesmanLevelProdSale_280510(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TLabel As String, ByVal P_TSalesman As String, ByVal P_THQR As String, ByVal P_TBSERIES As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' Errors are skipped rather than raised, so a failed query open leaves the recordset
        ' closed and the report shows only its header row. The code that follows tests counts and
        ' values instead of catching errors.
        On Error Resume Next
        Dim clsPmsErrorLog As New clsPmsErrorLog
        Dim L_Cn As New ADODB.Connection
        ' The connection stays open for the whole run. It is closed either on a user cancel inside
        ' the loop or at the end.
        L_Cn.Open(constring)
        Dim N_isformloaded As Boolean = False
        Dim M_WHERESTRING As String = ""
        Dim N_WHERESTRING As String = ""
        Dim RegSalesmanNos As String = ""
        Dim SalesRpt As String
        Dim SQ1 As String
        Dim MkDts As String
        Dim MkDts1 As String
        Dim innerJoin As String = ""
        Dim LeftJoin1 As String = ""
        Dim LeftJoin2 As String = ""
        Dim ExclInvStr As String = ""
        Dim ExclInvStr2 As String = ""
        Dim tmpSalesman As String
        Dim tmpLabel As String
        Dim tmpProduct As String
        Dim tmpBtopID As String
        Dim innerJoin3 As String
        Dim innerJoin4 As String
        Dim blnExFound As Boolean = False
        Dim blnTFound As Boolean = False

        Dim pTaxvalDisc1 As Double
        Dim pTaxvalDisc2 As Double
        Dim pTax As Double
        Dim pSTax As Double
        Dim tmpAmt1 As Double
        Dim tmpAmt2 As Double
        Dim tmpTax As Double
        Dim TAMT As Double
        Dim tQty As Double
        Dim tFree As Double
        Dim tRQty As Double
        Dim PSST1 As Double
        Dim PSST2 As Double
        Dim PSST3 As Double
        Dim SST1 As Double
        Dim SST2 As Double
        Dim SST3 As Double
        Dim CNST1 As Double
        Dim CNST2 As Double
        Dim pCnt As Integer
        Dim pCntSalesman As Integer
        Dim NCNT As Integer
        Dim N As Integer
        Dim I As Object
        Dim MyTString As String
        Dim i_Cnt As Integer
        Dim I_Sno As Long
        Dim P_Sno As Long
        Dim pTblArray() As Object
        Dim tmpAmt() As Object
        Dim LRS_SALESMAN As ADODB.Recordset
        Dim tmpInvNo As String
        Dim SUBQUERY1 As String
        Dim SUBQUERY2 As String
        Dim SUBQUERY3 As String
        Dim SUBQUERY4 As String
        Dim SUBQUERY5 As String
        Dim SUBQUERY6 As String
        Dim Rptstring As String
        Dim rsReport As New ADODB.Recordset
        Dim cCnt As Integer
        Dim tcnt As Integer = 0
        ' acnt counts product/MRP rows under the current label, scnt counts labels under the
        ' current salesman, and gCnt counts salesmen. Each total row is written only when its
        ' count is above 1, so a group with a single child gets no total line of its own.
        Dim acnt As Integer = 0
        Dim scnt As Integer = 0
        Dim gCnt As Integer = 0
        Dim trwcnt As Boolean = False
        Dim frwcnt As Boolean = False
        Dim tmpsman As String
        Dim tmpsmancode As String
        ' Sums come in four levels. TQty1, TFree1, TRQty1, pTax and TAMT hold one record. C*,
        ' SQty1, SFree1, sRQty1 and TTot belong to the current product/MRP row, S* (SAmt, SDisc1,
        ' SDisc2, STax) to the current label, TP* to the current salesman, and g* with GAmt to the
        ' whole report. Each level is reset only when its own group changes.
        Dim TQty1 As Double
        Dim TFree1 As Double
        Dim TRQty1 As Double
        Dim TTot As Double
        Dim TPAmt As Double
        Dim TPdisc1 As Double
        Dim TPdisc2 As Double
        Dim TPtax As Double
        Dim SQty1 As Double
        Dim SFree1 As Double
        Dim sRQty1 As Double
        Dim SAmt As Double
        Dim SDisc1 As Double
        Dim SDisc2 As Double
        Dim STax As Double
        Dim GAmt As Double
        Dim gdisc1 As Double
        Dim gdisc2 As Double
        Dim gtax As Double
        Dim CQty1 As Double
        Dim CFree1 As Double
        Dim Crqty1 As Double
        Dim CDisc1 As Double
        Dim CDisc2 As Double
        Dim CTax As Double
        Dim msgtxt1 As String
        Dim Taxval1 As String
        Dim tmpprdname As String
        Dim tmpprd As String
        Dim Tmptaxdisc1 As String
        Dim tmptaxdisc2 As String
        Dim tmptaxvat As String
        Dim ttaxvat As String
        Dim SNO As Integer
        Dim LRS_SNO As ADODB.Recordset
        Dim tmpstr As String
        Dim tmplab As String
        Dim tmpslmn As String
        Dim tmpslmncode As String
        Dim tmphq As String
        Dim tmpprod As String
        Dim tmpmrp As String
        Dim Process As Integer
        Dim Flag As Long
        Dim ProcessCount As Long
        Dim msgtxt As String
        Dim FRomCnt As Integer
        Dim TotCnt As Integer
        Dim tmpDisc1 As Double
        Dim tmpDisc2 As Double
        With myform
            ' The heading shows dates as day/month/two-digit year. The form is shown before the
            ' query runs, so it is visible while the grid fills.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = "Level Wise Product SalesMan Wise Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

            .Text = "|| Level Wise SalesMan-Product (Special Report) ||"
            .Show()
            If VB.LTrim(VB.RTrim(tmpBtopID)) <> "" Then
                If VB.LTrim(VB.RTrim(P_THQR)) <> "" Then
                    pTblArray = Split(tmpBtopID, ",")
                    For I = LBound(pTblArray) To UBound(pTblArray)
                        tmpInvNo = pTblArray(I) & "%"
                        SUBQUERY1 = "Sale.Invno Like '" & tmpInvNo & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And district.districtname In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                        SUBQUERY2 = "Transferout.Invno Like '" & tmpInvNo & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And district.districtname In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                        If N_WHERESTRING = "" Then
                            N_WHERESTRING = SUBQUERY1
                        Else
                            N_WHERESTRING = N_WHERESTRING & " OR " & SUBQUERY1
                        End If
                        If M_WHERESTRING = "" Then
                            M_WHERESTRING = SUBQUERY2
                        Else
                            M_WHERESTRING = M_WHERESTRING & " OR " & SUBQUERY2
                        End If

                    Next I
                Else
                    pTblArray = Split(tmpBtopID, ",")
                    For I = LBound(pTblArray) To UBound(pTblArray)
                        tmpInvNo = pTblArray(I) & "%"
                        SUBQUERY1 = "Sale.Invno Like '" & tmpInvNo & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                        SUBQUERY2 = "Transferout.Invno Like '" & tmpInvNo & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                        If N_WHERESTRING = "" Then
                            N_WHERESTRING = SUBQUERY1
                        Else
                            N_WHERESTRING = N_WHERESTRING & " OR " & SUBQUERY1
                        End If
                        If M_WHERESTRING = "" Then
                            M_WHERESTRING = SUBQUERY2
                        Else
                            M_WHERESTRING = M_WHERESTRING & " OR " & SUBQUERY2
                        End If


                    Next I

                End If
            Else
                ' With no district list the district condition is left out entirely, rather than
                ' matching nothing. N_WHERESTRING filters the sale query and M_WHERESTRING the
                ' transfer-out query; they differ only in which table's invoice date is bounded.
                If VB.LTrim(VB.RTrim(P_THQR)) <> "" Then
                    ' The dates sit inside # marks as date literals, so p_Dt1 and p_Dt2 must be
                    ' text the database reads as dates in its own literal order. Between includes
                    ' both end dates.
                    N_WHERESTRING = "Party_1.Pname In (" & P_TSalesman & ") And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    M_WHERESTRING = "Party_1.Pname In (" & P_TSalesman & ") And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                Else
                    N_WHERESTRING = "Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                    M_WHERESTRING = "Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                End If

            End If
            ' Resets the grid to a header row plus one blank row, with eight columns whose widths
            ' are given in twips.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.fixedRows = 1
            .MSHFlexGrid1.set_Cols(8)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / LABEL / PRODUCT")
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "MRP")
            .MSHFlexGrid1.set_ColWidth(1, 1200)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "QTY+FREE+RPL")
            .MSHFlexGrid1.set_ColWidth(2, 1600)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "DISC1")
            .MSHFlexGrid1.set_ColWidth(3, 1300)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "DISC2")
            .MSHFlexGrid1.set_ColWidth(4, 1300)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "TAX")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "NET AMT")
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(7, 7)

            ' FRomCnt starts at 1, the blank row under the header. From here on it points at the
            ' grid row being written.
            FRomCnt = .mshflexgrid1.rows - 1

            ' SUBQUERY1 yields only rows whose party code and product number are both 0. It always
            ' comes first in the UNION ALL, so the output column names read later (Salesman,
            ' Label, Product, mrp, Qty and so on) come from it. NetAmt is selected, but the grid's
            ' net column is worked out from Amount and the discounts instead.
            SUBQUERY1 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & innerJoin4 & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt  FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode Where Sale.Pcode = (0) And Saledetail.Pno1 = (0)"
            ' SUBQUERY6 reads sale and saledetail through the sale filter, and SUBQUERY4 has the
            ' same shape over Transferout and Transferoutdetail. The inner join to party_1 on
            ' salespersonno drops any invoice with no matching salesman. The left joins keep lines
            ' whose product has no label or whose party has no district.
            SUBQUERY6 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & innerJoin4 & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt  FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode Where " & N_WHERESTRING & ""

            SUBQUERY4 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & innerJoin3 & " + Transferout.invno As invno, Transferout.invdate As invdate, party.pname As party, Transferout.total As total, Transferout.prodwisetax As Prodtax, Transferout.frieght As frieght, Transferout.roundedoff As Rnd, Transferout.gross As gross, product.pname As Product, Transferoutdetail.discount As discount,Transferoutdetail.Amount As Amount, Transferoutdetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(Transferout.invno) As Linv, Transferoutdetail.quantity As Qty, Transferoutdetail.freequantity As Free, Transferoutdetail.repqty As Rpl, Transferoutdetail.mrp As mrp, Transferoutdetail.tax As tax, Transferoutdetail.rate As rate,(Transferoutdetail.Quantity*Transferoutdetail.rate-Transferoutdetail.discount) As NetAmt  FROM (((Transferout INNER JOIN (Transferoutdetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON Transferoutdetail.pno1 = product.pno1) ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.salespersonno = party_1.pcode Where " & M_WHERESTRING & ""

            ' Any P_RTYPE other than 1, 2 or 3 leaves Rptstring empty. The open below then fails,
            ' the error is skipped, cCnt keeps its starting 0, and the grid keeps just its header.
            If P_RTYPE = 1 Then
                Rptstring = SUBQUERY1 & " UNION ALL " & SUBQUERY6 & ""

            ElseIf P_RTYPE = 2 Then
                Rptstring = SUBQUERY1 & " UNION ALL " & SUBQUERY4 & ""

            ElseIf P_RTYPE = 3 Then
                Rptstring = SUBQUERY1 & " UNION ALL " & SUBQUERY6 & " UNION ALL " & SUBQUERY4 & ""

            End If
            rsReport = Nothing
            rsReport = New ADODB.Recordset
            ' The group-break logic depends on this sort order. All rows of one salesman arrive
            ' together, within them all rows of one label, and within those all rows of one
            ' product and MRP. A static cursor is used so that RecordCount and AbsolutePosition
            ' hold real values.
            rsReport.Open(Rptstring & " Order By Salesman,Label,Product,mrp", L_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            cCnt = rsReport.RecordCount
            If cCnt > 0 Then
                ProcessCount = rsReport.RecordCount
                While (Not rsReport.EOF)
                    Dim row As Integer
                    row = rsReport.AbsolutePosition
                    Flag = row
                    msgtxt = "Level Wise Salesman/Product Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                    ' AbsolutePosition is 1 only on the first record, which opens the progress
                    ' window. Every later record polls it, and a True status closes the window,
                    ' the recordset and the connection. The sub then returns with the grid partly
                    ' filled and no totals for the groups still open.
                    If Val(Flag) = 1 Then
                        Process = pmsSetProcess("Please Wait !!! Preparing Report.....", msgtxt)
                    Else
                        If pmsProcessStatus(Process, "") Then
                            pmsCloseProcess(Process)
                            rsReport.Close()
                            L_Cn.Close()
                            Exit Sub
                        End If
                    End If
                    msgtxt1 = "Gathering Information....."
                    ' A null salesman converts to an empty string, so null and blank names both
                    ' fall into one BLANK SALESMAN group.
                    If rsReport.Fields("Salesman").Value.ToString <> "" Then
                        tmpsman = rsReport.Fields("Salesman").Value
                    Else
                        tmpsman = "BLANK SALESMAN"
                    End If
                    ' On a new salesman the open label's TOTAL row is written first, then the
                    ' SALESMAN TOTAL row, then a spacer row and the new name in a yellow cell.
                    ' acnt still holds the old label's product count here and is reset below, so
                    ' the label check that follows cannot write the same TOTAL twice.
                    If tmpsman <> tmpsmancode Then
                        If acnt > 1 Then
                            FRomCnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = FRomCnt + 1
                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            ' Total rows fill only DISC1, DISC2, TAX, AMT and NET AMT. MRP and the
                            ' quantity column stay blank.
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 0, "TOTAL : ")

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 3, Format(Val(SDisc1), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 4, Format(Val(SDisc2), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 5, Format(Val(STax), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 6, Format(Val(SAmt), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 7
                            .MSHFlexGrid1.CellFontBold = True
                            ' The net cell is worked out from the text just written: AMT minus
                            ' DISC1 minus DISC2, with TAX left out. For example, 1000.00, 50.00
                            ' and 19.00 give 931, which the next line reformats as 931.00.
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 4)))
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 7)), "########0.00"))
                        End If

                        ' SALESMAN TOTAL uses the TP* sums, which span every label of the
                        ' salesman. It is written only when the salesman had more than one label;
                        ' with a single label, the label TOTAL or the single product row already
                        ' shows the same figures.
                        If scnt > 1 Then
                            FRomCnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = FRomCnt + 1
                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 0, "SALESMAN TOTAL : ")

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 3, Format(Val(TPdisc1), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 4, Format(Val(TPdisc2), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 5, Format(Val(TPtax), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 6, Format(Val(TPAmt), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 7
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 4)))
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 7)), "########0.00"))
                        End If

                        ' On the first salesman scnt is 0 and FRomCnt is still 1, so the grid
                        ' stays at 2 rows and the name lands in row 2, leaving row 1 blank. For
                        ' later salesmen FRomCnt first moves to the end, so one empty spacer row
                        ' sits before the new name.
                        If scnt > 0 Then
                            FRomCnt = .MSHFlexGrid1.Rows
                        End If
                        .MSHFlexGrid1.Rows = FRomCnt + 1
                        FRomCnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = FRomCnt + 1
                        .MSHFlexGrid1.set_TextMatrix(FRomCnt, 0, tmpsman)
                        .MSHFlexGrid1.Row = FRomCnt
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow

                        ' Clearing tmpLabel and tmplab makes the label check below see a change
                        ' for any non-empty label. Each salesman therefore starts with its own
                        ' label header, even when the label repeats from the previous salesman.
                        scnt = 0
                        gCnt = gCnt + 1
                        acnt = 0
                        tmpLabel = ""
                        tmplab = ""
                        STax = 0
                        SAmt = 0
                        SDisc1 = 0
                        SDisc2 = 0
                        TPtax = 0
                        TPAmt = 0
                        TPdisc1 = 0
                        TPdisc2 = 0
                    End If
                    tmpsmancode = tmpsman
                    ' A null label is shown as BLANK LABEL, so products with no label from the
                    ' left joins still form a group of their own.
                    If Not IsDBNull(rsReport.Fields("Label").Value) Then
                        tmpLabel = rsReport.Fields("Label").Value
                    Else
                        tmpLabel = "BLANK LABEL"
                    End If
                    ' On a new label, the previous label's TOTAL is written only if that label had
                    ' more than one product row. The new label name then goes in bold and
                    ' underlined, the label sums restart, and scnt counts one more label for this
                    ' salesman.
                    If tmpLabel <> tmplab Then
                        If acnt > 1 Then
                            FRomCnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = FRomCnt + 1
                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 0, "TOTAL : ")

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 3, Format(Val(SDisc1), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 4, Format(Val(SDisc2), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 5, Format(Val(STax), "########0.00"))

                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 6, Format(Val(SAmt), "########0.00"))

                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 4)))
                            .MSHFlexGrid1.Row = FRomCnt
                            .MSHFlexGrid1.Col = 7
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 7)), "########0.00"))
                        End If
                        FRomCnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = FRomCnt + 1
                        .MSHFlexGrid1.set_TextMatrix(FRomCnt, 0, tmpLabel)
                        .MSHFlexGrid1.Row = FRomCnt
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.Cellfontbold = True
                        .MSHFlexGrid1.Cellfontunderline = True

                        tmpprdname = ""
                        tmpprd = ""
                        tmpprod = ""
                        tmpmrp = ""
                        acnt = 0
                        scnt = scnt + 1
                        STax = 0
                        SAmt = 0
                        SDisc1 = 0
                        SDisc2 = 0
                    End If
                    tmplab = tmpLabel

                    ' Product name and MRP together form the row key, so one product sold at two
                    ' MRPs gets two rows. The name is written only on the first of them: Soap at
                    ' 10 and then Soap at 12 shows Soap once, with both MRPs. The per-row sums
                    ' restart on each new key.
                    tmpprod = rsReport.Fields("Product").Value & rsReport.Fields("Mrp").Value
                    If tmpprod <> tmpmrp Then
                        FRomCnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = FRomCnt + 1
                        tmpprdname = rsReport.Fields("Product").Value
                        If tmpprdname <> tmpprd Then
                            .MSHFlexGrid1.set_TextMatrix(FRomCnt, 0, rsReport.Fields("Product").Value)
                        End If
                        tmpprd = rsReport.Fields("Product").Value
                        .MSHFlexGrid1.set_TextMatrix(FRomCnt, 1, Format(rsReport.Fields("Mrp").Value, "########0.00"))
                        CDisc1 = 0
                        CDisc2 = 0
                        SQty1 = 0
                        SFree1 = 0
                        sRQty1 = 0
                        CTax = 0
                        TTot = 0
                        acnt = acnt + 1

                    End If
                    ' Records that share the key fall into the same grid row. That row's cells are
                    ' overwritten with running sums on every such record.
                    tmpmrp = rsReport.Fields("Product").Value & rsReport.Fields("Mrp").Value
                    ' A null quantity, free, replacement, tax or amount field counts as 0.
                    If Not IsDBNull(rsReport.Fields("Qty").Value) Then
                        TQty1 = CDbl(rsReport.Fields("Qty").Value)
                    Else
                        TQty1 = 0
                    End If
                    If Not IsDBNull(rsReport.Fields("Free").Value) Then
                        TFree1 = CDbl(rsReport.Fields("Free").Value)
                    Else
                        TFree1 = 0
                    End If

                    If Not IsDBNull(rsReport.Fields("Rpl").Value) Then
                        TRQty1 = CDbl(rsReport.Fields("Rpl").Value)
                    Else
                        TRQty1 = 0
                    End If

                    If Not IsDBNull(rsReport.Fields("Tax").Value) Then
                        pTax = CDbl(rsReport.Fields("Tax").Value)
                    Else
                        pTax = 0
                    End If
                    If Not IsDBNull(rsReport.Fields("Amount").Value) Then
                        TAMT = CDbl(rsReport.Fields("Amount").Value)
                    Else
                        TAMT = 0
                    End If


                    ' Assigning the formatted string back to a Double rounds each running quantity
                    ' to two decimals after every addition.
                    SQty1 = Val(SQty1) + Val(TQty1)
                    SQty1 = Format(Val(SQty1), "########0.00")

                    SFree1 = Val(SFree1) + Val(TFree1)
                    SFree1 = Format(Val(SFree1), "########0.00")

                    sRQty1 = Val(sRQty1) + Val(TRQty1)
                    sRQty1 = Format(Val(sRQty1), "########0.00")

                    ' Each record's tax and amount go into all four levels at once; only the
                    ' points where each level is reset differ.
                    CTax = Val(CTax) + Val(pTax)
                    TPtax = Val(TPtax) + Val(pTax)
                    gtax = Val(gtax) + Val(pTax)
                    STax = Val(STax) + Val(pTax)

                    TTot = Val(TTot) + Val(TAMT)
                    TPAmt = Val(TPAmt) + Val(TAMT)
                    GAmt = Val(GAmt) + Val(TAMT)
                    SAmt = Val(SAmt) + Val(TAMT)

                    ' The cell shows quantity+free+replacement. The replacement part is dropped
                    ' when it is zero, and the free part only when both are zero. For example,
                    ' 10,2,0 gives 10+2; 10,0,3 gives 10+0+3; and 10,0,0 gives 10.
                    If Val(SFree1) > 0 Or Val(sRQty1) > 0 Then
                        If Val(sRQty1) > 0 Then
                            tmpstr = Val(SQty1) & "+" & Val(SFree1) & "+" & Val(sRQty1)
                        Else
                            tmpstr = Val(SQty1) & "+" & Val(SFree1)
                        End If

                    Else
                        tmpstr = Val(SQty1)
                    End If

                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 2, tmpstr)
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 5, Format(Val(CTax), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 6, Format(Val(TTot), "########0.00"))
                    ' tmpBtopID takes this record's batchtoprint text, which is read as up to two
                    ' percentages joined by +.
                    If Not IsDBNull(rsReport.Fields("BtoP").Value) Then
                        tmpBtopID = rsReport.Fields("BtoP").Value
                    Else
                        tmpBtopID = ""
                    End If
                    If Not IsDBNull(rsReport.Fields("Discount").Value) Then
                        pTaxvalDisc1 = rsReport.Fields("Discount").Value
                    Else
                        pTaxvalDisc1 = 0
                    End If
                    If Not IsDBNull(rsReport.Fields("Amount").Value) Then
                        pTaxvalDisc2 = rsReport.Fields("Amount").Value
                    Else
                        pTaxvalDisc2 = 0
                    End If

                    tmpDisc1 = 0
                    tmpDisc2 = 0

                    ' With percentages present, DISC1 is the first percent of the line amount and
                    ' DISC2 is the second percent of what remains. Amount 1000 with 5+2 gives
                    ' 50.00, then 950 × 2% = 19.00. Parts beyond the second are ignored, and a
                    ' zero or non-numeric part gives no discount. Without percentages, DISC1 is
                    ' the stored line discount and DISC2 is 0.
                    If VB.LTrim(VB.RTrim(tmpBtopID)) <> "" Then
                        tmpAmt = Split(tmpBtopID, "+")
                        If Val(tmpAmt(0)) > 0 Then
                            tmpDisc1 = Val(pTaxvalDisc2) * Val(tmpAmt(0)) / 100
                            tmpDisc1 = CDbl(Format(Val(tmpDisc1), "########0.00"))
                        End If
                        If UBound(tmpAmt) >= 1 Then
                            If Val(tmpAmt(1)) > 0 Then
                                tmpAmt1 = Val(pTaxvalDisc2) - Val(tmpDisc1)
                                tmpDisc2 = Val(tmpAmt1) * Val(tmpAmt(1)) / 100
                                tmpDisc2 = CDbl(Format(Val(tmpDisc2), "########0.00"))
                            End If
                        End If

                    Else
                        tmpDisc1 = pTaxvalDisc1
                    End If

                    ' The two discounts are rounded to two decimals before they enter every level,
                    ' so the totals add rounded figures.
                    CDisc1 = Val(CDisc1) + Val(tmpDisc1)
                    CDisc2 = Val(CDisc2) + Val(tmpDisc2)
                    TPdisc1 = Val(TPdisc1) + Val(tmpDisc1)
                    TPdisc2 = Val(TPdisc2) + Val(tmpDisc2)
                    gdisc1 = Val(gdisc1) + Val(tmpDisc1)
                    gdisc2 = Val(gdisc2) + Val(tmpDisc2)
                    SDisc1 = Val(SDisc1) + Val(tmpDisc1)
                    SDisc2 = Val(SDisc2) + Val(tmpDisc2)

                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 3, Format(Val(CDisc1), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 4, Format(Val(CDisc2), "########0.00"))

                    ' The row's net is recomputed on each record from its current AMT and discount
                    ' cells.
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 4)))
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 7)), "########0.00"))

                    rsReport.MoveNext()

                End While
                ' After the last record, the still-open label and salesman groups are closed with
                ' the same count rules as inside the loop.
                If acnt > 1 Then
                    FRomCnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = FRomCnt + 1
                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 0, "TOTAL : ")

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 3, Format(Val(SDisc1), "########0.00"))

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 4, Format(Val(SDisc2), "########0.00"))

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 5, Format(Val(STax), "########0.00"))

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 6, Format(Val(SAmt), "########0.00"))

                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 4)))
                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 7
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 7)), "########0.00"))
                End If
                If scnt > 1 Then
                    FRomCnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = FRomCnt + 1
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 0, "SALESMAN TOTAL : ")
                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 3, Format(Val(TPdisc1), "########0.00"))

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 4, Format(Val(TPdisc2), "########0.00"))

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 5, Format(Val(TPtax), "########0.00"))

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 6, Format(Val(TPAmt), "########0.00"))

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 7
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 4)))
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 7)), "########0.00"))
                End If

                ' The grand total appears only when more than one salesman was listed. It follows
                ' a spacer row, and its cells are shaded yellow rather than bold.
                If gCnt > 1 Then

                    FRomCnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = FRomCnt + 1
                    FRomCnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = FRomCnt + 1

                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 3, Format(Val(gdisc1), "########0.00"))
                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 4, Format(Val(gdisc2), "########0.00"))
                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 5, Format(Val(gtax), "########0.00"))
                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 6, Format(Val(GAmt), "########0.00"))
                    .MSHFlexGrid1.Row = FRomCnt
                    .MSHFlexGrid1.Col = 7
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 4)))
                    .MSHFlexGrid1.set_TextMatrix(FRomCnt, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(FRomCnt, 7)), "########0.00"))

                End If

            End If
            ' State 1 means open. The recordset is closed only if still open, since a failed open
            ' leaves it closed.
            If Not IsNothing(rsReport) Then
                If rsReport.State = 1 Then rsReport.Close()
                rsReport = Nothing
            End If

            ' One more empty row is added at the bottom, and the current cell goes back to row 1,
            ' column 0.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' Both moves run after all totals are in place, because the net formulas read columns
            ' 3, 4 and 6 by index. The second call moves whichever column the first one shifted
            ' into index 7, not the original NET AMT column.
            .MSHFlexGrid1.set_ColPosition(7, 5)

            .MSHFlexGrid1.set_ColPosition(7, 3)

            ' Logs the form title and up to 200 characters of the heading against the operator,
            ' then closes the progress window.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(Process)

        End With
        ' This is where the connection is closed when no cancel occurred.
        L_Cn.Close()
        rsReport = Nothing
        GC.Collect()
    End Sub
End Class
