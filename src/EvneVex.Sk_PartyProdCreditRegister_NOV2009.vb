' Builds a party and product wise credit register in MSHFlexGrid1 of myform for one date range. A
' single query reads credit detail lines; when asked, sales return and TOUT return lines are added
' to it by UNION. The loop then walks the rows in order and writes them to the grid. It adds bold
' party heading rows, a BILL TOTAL when a bill has more than one line, a PARTY TOTAL when a party
' has more than one bill, and a yellow GRAND TOTAL when more than one party was listed. Party
' codes, company codes and status codes come in as ready comma lists and are pasted into the IN
' clauses. The dates come in as month first strings placed between # delimiters. A progress
' process is opened on the first record and polled on every later one; a cancel closes the
' recordset and connection and leaves.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    ''' <summary>
    ''' Sk_PartyProdCreditRegister_NOV2009_Main calls this with P_TPROD1 as the joined party codes,
    ''' P_TPROD2 as the company codes, P_Status as a quoted list such as "'E','P'", STYPE as the
    ''' sales return flag and qtype as the TOUT return flag. A flag of 1 includes its table. h_cdt1
    ''' is only compared with cdt1.
    ''' </summary>
    Function Sk_PartyProdCreditRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal P_Status As Object, ByVal STYPE As Integer, ByVal qtype As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' A failing statement is skipped. If the query fails, reading RecordCount also fails, so
        ' CNT keeps 0 and only the header rows are shown.
        On Error Resume Next

        'Declare a objet variable handle class.
        Dim myErrorHandlingProcedures As clsPmsErrorLog = New clsPmsErrorLog

        'Open the ado Connection

        Dim PmsCn As New ADODB.Connection
        ' The connection is closed on cancel inside the loop and again at the end.
        PmsCn.Open(constring)


        Dim grand_qty, bbal, pbal As Double
        Dim i, j, CNT, rv, SrNo, Bcnt, Pcnt, BillCnt, TotalBills, z As Integer
        Dim StrSelectQuery, StrSelect1, StrOrderBy, Qty, Val_company, sg As String
        Dim bname, prv_bname, pname, lot_ptr, prv_pname As String
        Dim sr, sno, prv_sno, prv_sr, Sdate, Prv_Sdate, ETYPE, ESNO, QTYPE1 As String
        Dim pg_no, dn_no, Tot_BNET, Tot_PNET, Tot_BTAX, Tot_PTAX, VAL_VRNO, VAL_DNRATE, VAL_DNQTY, Prv_VRNO As String
        Dim vrno, vrdate As String
        Dim Prv_dnno1, dnno1, dndate1 As String
        Dim dnno, PARTY, txt_caption, Cleardate, plog, blog, activity As String
        Dim fldname, fldpno1, fldssno1 As String
        Dim Tot_Pass_Days, TOT_Master_Days, Tot_Ret_Days, Pass_Qty, save_Qty As Double
        '-------------- for process ctrl --------------
        Dim rcount As Long
        Dim VAL_cur1, VAL_cur2, ProcessCode As Integer
        Dim nbal, GrandTot, Tot_Bamt, Tot_Pamt, Tot_pbom, PGQty, BPCAMT, Tot_BPCAMT, Grand_bpcamt As Double
        '------------- end process ctrl --------------
        '-------------- for mdb access ----------------

        Dim rst As New ADODB.Recordset
        '------------- end mdb access ----------------
        If letterformat = 0 Then
            ' With letterformat other than 0, the form stays hidden but the grid is still filled
            ' and logged.
            myform.Show()
        Else
            myform.Hide()
        End If

        ' A new Font is built from the current name and size so that only the style changes to
        ' bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, System.Drawing.FontStyle.Bold)

        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Party/Product Wise Credit [P DIFF] Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Party/Product Wise Credit [P DIFF] Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        myform.Text = "|| Party/Product Wise Credit Register[P DIFF] Accounts ||"

        With myform
            .MSHFlexGrid1.Clear()
            ' Row 0 is the header. New rows are always appended at Rows, so the first party
            ' heading lands on row 2 and row 1 stays blank.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(10)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "CREDIT NO")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "CDT DATE")
            .MSHFlexGrid1.set_ColWidth(2, 1100)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(3, 2500)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "QTY")
            .MSHFlexGrid1.set_ColWidth(4, 1000)
            ' Alignment 7 right aligns the numeric columns 4 to 8; the text columns use 1, left
            ' aligned.
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "INV RATE")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "CURR RATE")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "DIFF")
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "AMT")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "STATUS")
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)

            ' Lines are grouped by party, credit, date, product, both rates and status. The same
            ' product at the same rates on one credit gives one row with summed quantity and net
            ' amount (amount minus discount). Diff is rate2 minus rate1, e.g. 12.50 and 10.00 give
            ' 2.50.
            StrSelectQuery = "SELECT party.pname As Party, 'CDT-' + credit.creditno As Sno, credit.creditdate As Sdate, product.pname As Product, creditdetail.rate2 As Invrate, creditdetail.rate1 As Currate, Sum(creditdetail.quantity) AS Qty,(creditdetail.rate2-creditdetail.rate1) As Diff, Sum(creditdetail.Amount-Creditdetail.discount) As Amount, CREDITDETAIL.STATUS FROM ((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN party ON credit.pcode = party.pcode) INNER JOIN product ON creditdetail.pno1 = product.pno1 Where Credit.Creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And party.pcode In (" & P_TPROD1 & ") And Creditdetail.Status In (" & P_Status & ") and product.company in (" & P_TPROD2 & ") GROUP BY party.pname, credit.creditno, credit.creditdate, product.pname, creditdetail.rate2, creditdetail.rate1, CREDITDETAIL.STATUS"
            StrSelect1 = " ORDER BY PARTY.PNAME "
            If STYPE = 1 Then
                ' Sales return lines are tagged 'SRT-'. They are dated and filtered by the sale
                ' whose invno equals the return's creditno, and that sale also supplies the party.
                StrSelectQuery = StrSelectQuery & " UNION SELECT party.pname AS PARTY, 'SRT-' + salesreturndetail.creditno AS SNO, sale.invdate AS SDATE, product.pname AS PRODUCT, salesreturndetail.rate2 AS INVRATE, salesreturndetail.rate1 AS CURRATE, SUM(salesreturndetail.quantity) AS QTY, (salesreturndetail.rate2-salesreturndetail.rate1) AS DIFF, SUM(salesreturndetail.amount-salesreturndetail.discount) AS AMOUNT,SALESreturndetail.STATUS FROM ((salesreturndetail LEFT JOIN sale ON sale.invno=salesreturndetail.creditno) LEFT JOIN product ON product.pno1=salesreturndetail.pno1) LEFT JOIN party ON party.pcode=SALE.pcode Where SALE.INVdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And party.pcode In (" & P_TPROD1 & ") And SALESRETURNDETAIL.Status In (" & P_Status & ") and product.company in (" & P_TPROD2 & ") GROUP BY party.pname, salesreturndetail.creditno, SALE.invdate, product.pname, salesreturndetail.rate2, salesreturndetail.rate1, salesreturndetail.STATUS"

                ' Once a UNION is present, the order uses the output aliases and also sorts by
                ' SNO, so the lines of one bill arrive together for the break checks below.
                StrSelect1 = " ORDER BY PARTY,SNO "
            End If

            If qtype = 1 Then
                ' TOUT return lines are tagged 'TRT-' and take their date and party from the
                ' matching TRANSFEROUT invoice.
                StrSelectQuery = StrSelectQuery & " UNION SELECT party.pname AS PARTY,'TRT-' + TOUTRETURNDETAIL.creditno AS SNO,TRANSFEROUT.invdate AS SDATE,product.pname AS PRODUCT,TOUTRETURNDETAIL.rate2 AS INVRATE,TOUTRETURNDETAIL.rate1 AS CURRATE, SUM(TOUTRETURNDETAIL.quantity) AS QTY, (TOUTRETURNDETAIL.rate2-TOUTRETURNDETAIL.rate1) AS DIFF, SUM(TOUTRETURNDETAIL.amount-TOUTRETURNDETAIL.discount) AS AMOUNT,TOUTreturndetail.STATUS FROM ((TOUTRETURNDETAIL LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TOUTRETURNDETAIL.creditno) LEFT JOIN product ON product.pno1=TOUTRETURNDETAIL.pno1)LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode Where TRANSFEROUT.INVdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And party.pcode In (" & P_TPROD1 & ") And TOUTRETURNDETAIL.Status In (" & P_Status & ") and product.company in (" & P_TPROD2 & ") GROUP BY party.pname, TOUTRETURNDETAIL.creditno, TRANSFEROUT.invdate, product.pname, TOUTRETURNDETAIL.rate2, TOUTRETURNDETAIL.rate1 , TOUTreturndetail.STATUS"

                StrSelect1 = " ORDER BY PARTY,SNO "
            End If

            rst = Nothing
            rst = New ADODB.Recordset
            ' A static cursor gives a real RecordCount, which CNT relies on.
            rst.Open(StrSelectQuery & StrSelect1, PmsCn, CursorTypeEnum.adOpenStatic)
            CNT = rst.RecordCount
            'parameters for bar
            Dim mx, p As Long
            mx = CNT + 5
            p = 1

            PARTY = "Party Product Wise Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            If CNT > 0 Then
                While Not rst.EOF
                    ' AbsolutePosition starts at 1, so only the first record opens the progress
                    ' process.
                    i = rst.AbsolutePosition
                    rcount = i

                    ETYPE = "Party Product Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                    If (Val(rcount) = 1) Then
                        ProcessCode = pmsSetProcess("Please Wait !!! Preparing Report.....", ETYPE)
                    Else
                        ' When the process reports a cancel, the rows written so far stay in the
                        ' grid and the routine ends here.
                        If pmsProcessStatus(ProcessCode, "") Then
                            rst.Close()
                            PmsCn.Close()
                            Exit Function
                        End If
                    End If

                    ESNO = "Gathering Information....."
                    bname = rst.Fields("Party").Value
                    If bname <> prv_bname Then
                        If Val(TotalBills) > 1 Then
                            Bcnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Bcnt + 1
                            .MSHFlexGrid1.row = Bcnt
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(Bcnt, 0, "BILL TOTAL : ")
                            .MSHFlexGrid1.row = Bcnt
                            .MSHFlexGrid1.col = 8
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(Bcnt, 8, Format(Val(BPCAMT), "########0.00"))
                        End If
                        If Val(BillCnt) > 1 Then
                            Bcnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Bcnt + 1
                            .MSHFlexGrid1.row = Bcnt
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(Bcnt, 0, "PARTY TOTAL : ")
                            .MSHFlexGrid1.row = Bcnt
                            .MSHFlexGrid1.col = 8
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(Bcnt, 8, Format(Val(Tot_BPCAMT), "########0.00"))
                        End If
                        ' The bold party name row also receives that party's first line, because
                        ' the bill check below finds TotalBills reset to 0 and adds no row.
                        Bcnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Bcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(Bcnt, 0, rst.Fields("Party").Value)
                        .MSHFlexGrid1.Row = Bcnt
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        BillCnt = 0
                        Pcnt = Pcnt + 1
                        BPCAMT = 0
                        ' Resetting TotalBills here stops the bill check below from writing a
                        ' second BILL TOTAL for the bill just closed.
                        TotalBills = 0
                        Tot_BPCAMT = 0
                    Else
                        ' Within the same party, each line gets a fresh row.
                        Bcnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Bcnt + 1
                    End If

                    prv_bname = rst.Fields("Party").Value

                    sr = rst.Fields("Sno").Value
                    If sr <> prv_sr Then
                        ' If a bill with several lines ends inside a party, the row just appended
                        ' stays empty. The BILL TOTAL takes the next row, and this line the row
                        ' after that.
                        If Val(TotalBills) > 1 Then
                            Bcnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Bcnt + 1
                            .MSHFlexGrid1.row = Bcnt
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(Bcnt, 0, "BILL TOTAL : ")
                            .MSHFlexGrid1.row = Bcnt
                            .MSHFlexGrid1.col = 8
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(Bcnt, 8, Format(Val(BPCAMT), "########0.00"))

                            Bcnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Bcnt + 1
                        End If
                        ' The bill number and date appear only on the first line of each bill;
                        ' later lines show product columns only.
                        .MSHFlexGrid1.set_TextMatrix(Bcnt, 1, rst.Fields("Sno").Value)
                        .MSHFlexGrid1.set_TextMatrix(Bcnt, 2, Format(rst.Fields("Sdate").Value, "dd/MM/yy"))
                        BillCnt = BillCnt + 1
                        BPCAMT = 0
                        TotalBills = 0

                    End If

                    prv_sr = rst.Fields("Sno").Value
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 3, rst.Fields("Product").Value)
                    ' Fractions keep up to four decimals, e.g. 2.5 shows as "2.5", while a whole 3
                    ' shows as "3".
                    If rst.Fields("Qty").Value <> Int(rst.Fields("Qty").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(Bcnt, 4, Format(rst.Fields("Qty").Value, "########0.0###"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(Bcnt, 4, rst.Fields("Qty").Value)
                    End If
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 5, Format(rst.Fields("Invrate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 6, Format(rst.Fields("Currate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 7, Format(rst.Fields("Diff").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 8, Format(rst.Fields("Amount").Value, "########0.00"))

                    ' A status letter outside E, P, B and F leaves column 9 empty.
                    If rst.Fields("STATUS").Value = "E" Then
                        .MSHFlexGrid1.set_TextMatrix(Bcnt, 9, "EXPIRY")
                    ElseIf rst.Fields("STATUS").Value = "P" Then
                        .MSHFlexGrid1.set_TextMatrix(Bcnt, 9, "PRICE DIFF")
                    ElseIf rst.Fields("STATUS").Value = "B" Then
                        .MSHFlexGrid1.set_TextMatrix(Bcnt, 9, "BREAKAGE")
                    ElseIf rst.Fields("STATUS").Value = "F" Then
                        .MSHFlexGrid1.set_TextMatrix(Bcnt, 9, "SALES RET")
                    End If


                    ' The three totals add the two decimal text just written to column 8. Each
                    ' line therefore counts at its rounded amount; for example, 10.005 may count
                    ' as 10.01.
                    BPCAMT = Val(BPCAMT) + Val(.MSHFlexGrid1.get_TextMatrix(Bcnt, 8))
                    Tot_BPCAMT = Val(Tot_BPCAMT) + Val(.MSHFlexGrid1.get_TextMatrix(Bcnt, 8))
                    Grand_bpcamt = Val(Grand_bpcamt) + Val(.MSHFlexGrid1.get_TextMatrix(Bcnt, 8))

                    ' TotalBills counts the lines of the current bill and decides whether a BILL
                    ' TOTAL is due.
                    TotalBills = TotalBills + 1

                    txt_caption = bname

                    rst.MoveNext()

                End While

                ' After the last record, the final bill and party totals are written under the
                ' same rules as at a party change.
                If Val(TotalBills) > 1 Then
                    Bcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Bcnt + 1
                    .MSHFlexGrid1.row = Bcnt
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 0, "BILL TOTAL : ")
                    .MSHFlexGrid1.row = Bcnt
                    .MSHFlexGrid1.col = 8
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 8, Format(Val(BPCAMT), "########0.00"))
                End If


                If Val(BillCnt) > 1 Then
                    Bcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Bcnt + 1
                    .MSHFlexGrid1.row = Bcnt
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 0, "PARTY TOTAL : ")
                    .MSHFlexGrid1.row = Bcnt
                    .MSHFlexGrid1.col = 8
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 8, Format(Val(Tot_BPCAMT), "########0.00"))
                End If

                ' The grand total appears only for two or more parties. It is written after one
                ' blank row, in a yellow highlighted row.
                If Val(Pcnt) > 1 Then
                    Bcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Bcnt + 1
                    Bcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Bcnt + 1
                    .MSHFlexGrid1.row = Bcnt
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.row = Bcnt
                    .MSHFlexGrid1.col = 8
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(Bcnt, 8, Format(Val(Grand_bpcamt), "########0.00"))
                End If

            End If
            ' The recordset is closed here even when CNT was 0.
            rst.Close()

            'Redraw the Grid
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            ' Row 0 is frozen as the header, and the current cell moves to the first body cell.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' ProcessCode stays 0 when no record was read.
            Call pmsCloseProcess(ProcessCode)

            'End of Redraw Grid
            Call WriteUserlog(.Text, VB.Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        PmsCn.Close()
        rst = Nothing
        ' The connection is closed and the recordset dropped before a full collection is forced.
        Call GC.Collect()

    End Function

End Class
