' Builds a sale HSN summary on the form passed in as myform, filling its MSHFlexGrid1 with one row
' per distinct product ProdPack value and a yellow Total row at the end. The qtype argument picks
' the source: 1 for sale/saledetail, 2 for transferout/transferoutdetail and 3 for both. It first
' gathers the tax accounts used in the date range and loads the matching parties (accounttype 20).
' Each of those parties gets a block of three grid columns. Then, for each ProdPack, it sums
' quantities and amounts and recomputes every detail line's tax through its taxplan rows. The
' RsTmp party order fixes both the column positions and the index into the per-party arrays, so
' every loop over RsTmp must walk it from the first record.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

	''' <summary>
	''' p_Dt1 and p_Dt2 are pasted as text into #...# date literals in the early queries. cdt1 and
	''' cdt2 feed the title and are cut into MM-dd-yyyy text for the per-HSN queries. qtype values
	''' other than 1, 2 and 3 leave the query strings unset.
	''' </summary>
	Public Sub RG_HSNSummary_g27052019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal Sreturn As String, ByVal Treturn As String, ByVal LoginOperator As String)
		' With Resume Next, a failing statement is skipped and execution goes on. Only the first
		' recordset open checks Err explicitly, so later failures show up only as missing or zero
		' values in the grid.
		On Error Resume Next

        ' mrate becomes the 1-based header text array. tot1 becomes three times the number of tax
        ' parties and sizes every per-party array below.
        Dim tempCratio, tot1, mrate As Object
        Dim Netamt2T, Mcigst, Mcsgst, MCRepl, MCtaxableval, FreeValT As Object
        Dim col2 As Object
        ' These per-party arrays are indexed 1..n in RsTmp order. The plain ones (Taxsale,
        ' Taxableval, NetSaleval) are zeroed for each HSN. The G-prefixed copies keep running sums
        ' that feed the Total row.
        Dim freewithrate, Taxsale, GTaxsale, Taxableval, GTaxableval, AmaRate, netrepQty, NetSaleval, GNetSaleval, cr_rate As Object
        Dim tempstock, BasicRate, PcodeClosingStock, ConCol, first14rateqty, Cgstval, Sgstval, Igstval, Purrate, sqty1 As Object
        Dim pcodestr4 As Object
        Dim RowNum, LocalProd_cls, Message, Random_cls As Object
        ' These are per-HSN accumulators reset at the top of each ProdPack pass. Newcol holds the
        ' summed discount, and NewCol1Idx holds the summed freequantity*rate value.
        Dim netsale, netfree, netrepl, netamt, Newcol, NewCol1Idx, rowCol_PmrCol As Object
        Dim netreplT, Totplus, Totplus1, netdisT, Colfirst, Ctamt, Ctotal2 As Object
        Dim Recval, SaleILocaldisc1, totaltax, TaxTypeN, Recqty, Recfre, SaleRate, SalesTaxDisc1, SaleMrp, SaleOrigRate As Object
        Dim TotBudget, netsTock, Lqty1, TotalAfterTax, TotalDas, OnCutAmot, TwoRate, SaleVatCalcPer, SaleAfterSch As Object
        Dim SaleStaxable, SaleAfterBefore, StAmapercent, StAmaQty, SaleTotCal, SalelessPerOnamt, StAmastTot As Object
        Dim SaleSchPmoP, OnAmot, SalesTaxAdd1, SaleVenderAmt, SaleLessPerTax As Object
        Dim TaxMargin, SaleTotAmount, LastCgstTot, LastSgstTot, OthcgtCol As Object
        Dim Cols, ColNo, columnNo1, GrandTaxVal, GrandTaxAmtTot As Object

        ' This single connection serves every query in the routine, so all recordsets below share
        ' it.
        Dim myConn As ADODB.Connection
        myConn = New ADODB.Connection
        myConn.Open(constring)
        Dim i As Integer
        Dim pcode1, strsql, chstr1, strsql1 As String
        ' The TotTaxAmt values are per-HSN GST splits reset for every written row. The Grand
        ' values run across all rows and are only printed in the Total row.
        Dim TotTaxval, Tottaxable, TotTaxAmtCGST, TotTaxAmtSGST, TotTaxAmtIGST As Double
        Dim GrandcgstTaxAmt, GrandsgstTaxAmt, GrandigstTaxAmt, mTxAbleVal, netfreeT As Double
        Dim ProdPack1 As String
        Dim RsTmp1 As New ADODB.Recordset
        Dim netsaleT, netamtT As Double
        Dim RsTmpSale As New ADODB.Recordset
        Dim RsTmp As New ADODB.Recordset
        Dim GstTaxSale As New ADODB.Recordset
        ' tempCratio stays 0 and only enters the header array size.
        tempCratio = 0
        tot1 = 0
        Dim RsFPlan1 As New ADODB.Recordset

        ' Each branch lists the distinct taxplan account codes used by detail lines whose invoice
        ' date falls between p_Dt1 and p_Dt2.
        If qtype = 1 Then
            chstr1 = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "
        ElseIf qtype = 2 Then
            chstr1 = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "
        ElseIf qtype = 3 Then
            strsql = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "
            strsql1 = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "
            ' UNION, rather than UNION ALL, collapses an account used by both sales and transfers
            ' into one code.
            chstr1 = strsql & " UNION " & strsql1
        End If

        ' Clearing first makes the Err.Number test below reflect only this Open and nothing
        ' skipped earlier under Resume Next.
        Err.Clear()
        RsFPlan1.Open(chstr1, myConn, ADODB.CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If myConn.State = 1 Then myConn.Close()
            Exit Sub
        End If
        ' The codes are joined with commas and no quotes, for example 101 and 102 become
        ' "101,102", and dropped into an IN (...) list.
        pcode1 = ""
        While Not RsFPlan1.EOF
            If pcode1 = "" Then
                pcode1 = RsFPlan1.Fields("acc_cd").Value
            Else
                pcode1 = pcode1 & "," & RsFPlan1.Fields("acc_cd").Value
            End If
            RsFPlan1.MoveNext()
        End While

        ' An empty list means no taxed detail line exists in the range, so the routine stops
        ' before touching the grid.
        If pcode1 = "" Then
            MsgBox("No Transaction Exist")
            Exit Sub
        Else
            RsTmp.Open("select count(*) as qq from party where accounttype=20 and pcode in (" & pcode1 & ")", myConn, ADODB.CursorTypeEnum.adOpenStatic)
            tot1 = RsTmp.Fields("qq").Value
            ' Each party gets three columns (Net Sale, On Amt. and its name), so two parties give
            ' tot1 = 6.
            tot1 = tot1 * 3
            RsTmp.Close()
            ' Ordering by pcode fixes the party order. That order decides the column positions
            ' here and the array slot that each taxplan row matches later.
            RsTmp.Open("select party.* from party where accounttype=20 and pcode in (" & pcode1 & ") order by pcode", myConn, ADODB.CursorTypeEnum.adOpenStatic)
            If RsTmp.RecordCount > 0 Then
                RsTmp.MoveFirst()
            End If

            ' The bound is 23 + 0 + tot1 + 6, and the header fills indices 1 to 14 + tot1. For
            ' tot1 = 6 the bound is 35 and the highest index used is 20.
            ReDim mrate(23 + tempCratio + tot1 + 6)
            netsaleT = 0
            netamtT = 0
            Netamt2T = 0
            Mcigst = 0
            Mcsgst = 0
            MCRepl = 0
            MCtaxableval = 0
            FreeValT = 0
            ' col2 is 1-based, so header entry k lands in grid column k - 1. After the headers it
            ' equals the total column count.
            col2 = 1

            mrate(col2) = "HSN Code"
            col2 = col2 + 1
            mrate(col2) = "Qty"
            col2 = col2 + 1
            mrate(col2) = "Free"
            col2 = col2 + 1
            mrate(col2) = "Repl"
            col2 = col2 + 1
            mrate(col2) = "Amount"
            col2 = col2 + 1
            mrate(col2) = "Dis."
            col2 = col2 + 1
            mrate(col2) = "Net Amt."
            col2 = col2 + 1
            mrate(col2) = "Free Value"
            ' Each party adds a triplet of headings. The last heading of each triplet is the
            ' party's pname, and that column later receives the party's tax amount.
            If RsTmp.RecordCount > 0 Then
                RsTmp.MoveFirst()
                While Not RsTmp.EOF
                    col2 = col2 + 1
                    mrate(col2) = "Net Sale"
                    col2 = col2 + 1
                    mrate(col2) = "On Amt."
                    col2 = col2 + 1
                    mrate(col2) = RsTmp.Fields("pname").Value

                    RsTmp.MoveNext()
                End While

            End If
            ' Six trailing total headings follow, so col2 ends at 14 + 3n for n parties. With n =
            ' 2 that is 20 columns, indices 0 to 19.
            col2 = col2 + 1
            mrate(col2) = "Net Sale(T)"
            col2 = col2 + 1
            mrate(col2) = "Tax(T)"
            col2 = col2 + 1
            mrate(col2) = "TAXABLE VALUE"
            col2 = col2 + 1
            mrate(col2) = "CGST TAX"
            col2 = col2 + 1
            mrate(col2) = "SGST TAX"
            col2 = col2 + 1
            mrate(col2) = "IGST TAX"

            ' These are sized 3n although only slots 1..n are used, one per party, so the bound
            ' always covers them. Slot 0 is never written.
            ReDim freewithrate(tot1)
            ReDim Taxsale(tot1)
            ReDim GTaxsale(tot1)
            ReDim Taxableval(tot1)
            ReDim GTaxableval(tot1)
            ReDim AmaRate(tot1)
            ReDim netrepQty(tot1)
            ReDim NetSaleval(tot1)
            ReDim GNetSaleval(tot1)
            ReDim cr_rate(tot1)
            ReDim tempstock(tot1)
            ReDim BasicRate(tot1)
            ReDim PcodeClosingStock(tot1)
            ReDim ConCol(tot1)
            ReDim first14rateqty(tot1)
            ReDim Cgstval(tot1)
            ReDim Sgstval(tot1)
            ReDim Igstval(tot1)
            ReDim Purrate(tot1)
            ReDim sqty1(tot1)

            ' Row 0 is the fixed header. The grid grows by one row per written HSN and once more
            ' for the Total, so the first rows are spare capacity.
            myform.MSHFlexGrid1.Rows = 5
            myform.MSHFlexGrid1.set_Cols(col2)
            myform.MSHFlexGrid1.FixedCols = 0
            myform.MSHFlexGrid1.Fixedrows = 1

            ' Header text goes to column i - 1. The quantity columns (Qty, Free and Repl) are made
            ' narrower than the rest.
            For i = 1 To col2
                myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, mrate(i))

                If i = 2 Or i = 3 Or i = 4 Then
                    myform.MSHFlexGrid1.set_ColWidth(i - 1, 800)
                Else
                    myform.MSHFlexGrid1.set_ColWidth(i - 1, 1500)

                End If
                myform.MSHFlexGrid1.set_ColAlignment(i - 1, 7)
            Next i
            ' These widths overwrite the loop's values for the Qty, Dis. and HSN Code columns.
            ' Column 0 is set wide and given a separate alignment from the numeric columns.
            myform.MSHFlexGrid1.set_ColWidth(1, 1000)
            myform.MSHFlexGrid1.set_ColWidth(5, 1200)
            myform.MSHFlexGrid1.set_ColWidth(0, 2500)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, CSng(myform.Label3.Font.Size), System.Drawing.FontStyle.Bold)
            myform.Text = "Sale HSN Summary Report"


            myform.Label3.Text = "Sale HSN Summary Report From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
            myform.Show()
            ' i is the next grid row to write. It starts just under the header and advances only
            ' when an HSN row is written.
            i = 1
            Dim rs1 As New ADODB.Recordset
            Dim ProdPack As New ADODB.Recordset
            Dim RsSale1 As New ADODB.Recordset
            Dim RS_pmt As New ADODB.Recordset
            Dim Rs_gstpm1 As New ADODB.Recordset
            Dim pcode2 As String

            ' This collects the product numbers that appear on in-range lines, so the ProdPack
            ' query below considers only products actually sold or transferred.
            If qtype = 1 Then
                pcodestr4 = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) "
            ElseIf qtype = 2 Then
                pcodestr4 = "select pno1 from transferoutdetail where invno in (select invno from transferout where invdate between #" & p_Dt1 & "# and # " & p_Dt2 & " #) "
            ElseIf qtype = 3 Then
                pcodestr4 = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) Union select pno1 from transferoutdetail where invno in (select invno from transferout where invdate between #" & p_Dt1 & "# and # " & p_Dt2 & " #) "
            End If

            rs1.Open(pcodestr4, myConn, ADODB.CursorTypeEnum.adOpenStatic)
            ' pcode2 becomes an unquoted comma list of pno1 values, built the same way as pcode1.
            While Not rs1.EOF
                If pcode2 = "" Then
                    pcode2 = rs1.Fields("pno1").Value
                Else
                    pcode2 = pcode2 & "," & rs1.Fields("pno1").Value
                End If

                rs1.MoveNext()
            End While
            ' Substituting "0" keeps the IN (...) list below syntactically non-empty when no lines
            ' were found.
            If pcode2 = "" Then

                pcode2 = "0"
            End If
            ' Null ProdPack values are mapped to an empty string, so all products without a
            ' ProdPack group into one blank HSN entry.
            ProdPack.Open("SELECT distinct iif(isnull(product.ProdPack),'',product.ProdPack) as ProdPack FROM product where product.pno1 in (" & pcode2 & ")  ", myConn, ADODB.CursorTypeEnum.adOpenStatic)
            If ProdPack.RecordCount > 0 Then ProdPack.MoveFirst()
            While Not ProdPack.EOF

                ' AbsolutePosition is 1 only on the first record. That record opens the progress
                ' display, and every later record polls it.
                RowNum = ProdPack.AbsolutePosition
                LocalProd_cls = RowNum

                Message = "Commodity Wise Sale From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                If Val(LocalProd_cls) = 1 Then
                    Random_cls = pmsSetProcess("Please Wait !!! Preparing Report.....", Message)
                Else
                    ' A True status ends the whole routine immediately, leaving the grid with the
                    ' rows written so far.
                    If (pmsProcessStatus(Random_cls, "") = True) Then Exit Sub
                End If

                ' Doubling single quotes lets the value sit inside a quoted SQL literal, so O'X
                ' becomes O''X.
                ProdPack1 = Replace(ProdPack.Fields("ProdPack").Value, "'", "''")

                netsale = 0
                netfree = 0
                netrepl = 0
                netamt = 0
                Newcol = 0
                NewCol1Idx = 0
                ' rowCol_PmrCol walks the party list and, after each pass, ends one past the last
                ' party slot.
                rowCol_PmrCol = 1

                ' Only the per-HSN party slots are cleared here. The G-prefixed arrays keep
                ' accumulating across HSNs for the Total row.
                If RsTmp.RecordCount > 0 Then
                    RsTmp.MoveFirst()
                    While Not RsTmp.EOF

                        Taxsale(rowCol_PmrCol) = 0
                        Taxableval(rowCol_PmrCol) = 0
                        NetSaleval(rowCol_PmrCol) = 0

                        rowCol_PmrCol = rowCol_PmrCol + 1
                        RsTmp.MoveNext()
                    End While
                End If

                ' For qtype 3, the sale sums and then the transfer-out sums are both added onto
                ' the same accumulators.
                If qtype = 3 Then
                    If RsTmp1.State = ADODB.ObjectStateEnum.adStateOpen = True Then RsTmp1.Close()
                    ' The dates are rebuilt with Mid from the text form of cdt1 and cdt2. When
                    ' that text reads dd/MM/yyyy, 05/04/2019 becomes #04-05-2019#.
                    RsTmp1.Open("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from saledetail where invno in (select sale.invno from sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select pno1 from product where prodpack='" & ProdPack1 & "')", myConn, ADODB.CursorTypeEnum.adOpenStatic)

                    ' SUM returns Null when no detail line matches, so each guard leaves the
                    ' accumulator at its previous value instead of assigning Null.
                    If IsDBNull(RsTmp1.Fields("ss").Value) = False Then
                        netsale = netsale + RsTmp1.Fields("ss").Value
                    End If
                    If IsDBNull(RsTmp1.Fields("ssfree").Value) = False Then
                        netfree = netfree + RsTmp1.Fields("ssfree").Value
                    End If
                    If IsDBNull(RsTmp1.Fields("ssrepl").Value) = False Then
                        netrepl = netrepl + RsTmp1.Fields("ssrepl").Value
                    End If
                    If IsDBNull(RsTmp1.Fields("SSS").Value) = False Then
                        netamt = netamt + RsTmp1.Fields("SSS").Value
                    End If
                    If IsDBNull(RsTmp1.Fields("sssdis").Value) = False Then
                        Newcol = Newcol + RsTmp1.Fields("sssdis").Value
                    End If
                    If IsDBNull(RsTmp1.Fields("esssfree").Value) = False Then
                        NewCol1Idx = NewCol1Idx + RsTmp1.Fields("esssfree").Value
                    End If
                    If RsSale1.State = ADODB.ObjectStateEnum.adStateOpen = True Then RsSale1.Close()
                    ' This is the same aggregate query against transferoutdetail. Its results add
                    ' onto the sale totals above.
                    RsSale1.Open("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select pno1 from product where prodpack='" & ProdPack1 & "')", myConn, ADODB.CursorTypeEnum.adOpenStatic)

                    If IsDBNull(RsSale1.Fields("ss").Value) = False Then
                        netsale = netsale + RsSale1.Fields("ss").Value
                    End If
                    If IsDBNull(RsSale1.Fields("ssfree").Value) = False Then
                        netfree = netfree + RsSale1.Fields("ssfree").Value
                    End If
                    If IsDBNull(RsSale1.Fields("ssrepl").Value) = False Then
                        netrepl = netrepl + RsSale1.Fields("ssrepl").Value
                    End If
                    If IsDBNull(RsSale1.Fields("SSS").Value) = False Then
                        netamt = netamt + RsSale1.Fields("SSS").Value
                    End If
                    If IsDBNull(RsSale1.Fields("sssdis").Value) = False Then
                        Newcol = Newcol + RsSale1.Fields("sssdis").Value
                    End If
                    If IsDBNull(RsSale1.Fields("esssfree").Value) = False Then
                        NewCol1Idx = NewCol1Idx + RsSale1.Fields("esssfree").Value
                    End If
                Else
                    ' For qtype 1, only saledetail is summed.
                    If qtype = 1 Then
                        If RsTmp1.State = ADODB.ObjectStateEnum.adStateOpen = True Then RsTmp1.Close()
                        RsTmp1.Open("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from saledetail where invno in (select sale.invno from sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select pno1 from product where prodpack='" & ProdPack1 & "')", myConn, ADODB.CursorTypeEnum.adOpenStatic)
                        If IsDBNull(RsTmp1.Fields("ss").Value) = False Then
                            netsale = netsale + RsTmp1.Fields("ss").Value
                        End If
                        If IsDBNull(RsTmp1.Fields("ssfree").Value) = False Then
                            netfree = netfree + RsTmp1.Fields("ssfree").Value
                        End If
                        If IsDBNull(RsTmp1.Fields("ssrepl").Value) = False Then
                            netrepl = netrepl + RsTmp1.Fields("ssrepl").Value
                        End If
                        If IsDBNull(RsTmp1.Fields("SSS").Value) = False Then
                            netamt = netamt + RsTmp1.Fields("SSS").Value
                        End If
                        If IsDBNull(RsTmp1.Fields("sssdis").Value) = False Then
                            Newcol = Newcol + RsTmp1.Fields("sssdis").Value
                        End If
                        If IsDBNull(RsTmp1.Fields("esssfree").Value) = False Then
                            NewCol1Idx = NewCol1Idx + RsTmp1.Fields("esssfree").Value
                        End If
                    ElseIf qtype = 2 Then
                        If RsSale1.State = ADODB.ObjectStateEnum.adStateOpen = True Then RsSale1.Close()

                        RsSale1.Open("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(freequantity*rate) as esssfree from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select pno1 from product where prodpack='" & ProdPack1 & "') ", myConn, ADODB.CursorTypeEnum.adOpenStatic)
                        If IsDBNull(RsSale1.Fields("ss").Value) = False Then
                            netsale = netsale + RsSale1.Fields("ss").Value
                        End If
                        If IsDBNull(RsSale1.Fields("ssfree").Value) = False Then
                            netfree = netfree + RsSale1.Fields("ssfree").Value
                        End If
                        If IsDBNull(RsSale1.Fields("ssrepl").Value) = False Then
                            netrepl = netrepl + RsSale1.Fields("ssrepl").Value
                        End If
                        If IsDBNull(RsSale1.Fields("SSS").Value) = False Then
                            netamt = netamt + RsSale1.Fields("SSS").Value
                        End If
                        If IsDBNull(RsSale1.Fields("sssdis").Value) = False Then
                            Newcol = Newcol + RsSale1.Fields("sssdis").Value
                        End If
                        If IsDBNull(RsSale1.Fields("esssfree").Value) = False Then
                            NewCol1Idx = NewCol1Idx + RsSale1.Fields("esssfree").Value
                        End If
                    End If
                End If


                ' A row is written only when some quantity, free quantity or replacement quantity
                ' is positive. An HSN with amounts but no positive quantity is skipped and i does
                ' not advance.
                If netsale > 0 Or netfree > 0 Or netrepl > 0 Then

                    ' Because the query already mapped Null to "", this check in practice catches
                    ' the blank group and labels it "BLANK HSN".
                    If ProdPack.Fields("prodpack").Value = "" Or IsDBNull(ProdPack.Fields("prodpack").Value) = True Then

                        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "BLANK HSN")

                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 0, ProdPack.Fields("prodpack").Value)
                    End If

                    If netsale > 0 Then
                        ' Fractional quantities are shown with one decimal, so 12.34 becomes
                        ' "12.3", while whole numbers are written as they are. The formatted text
                        ' is then added to the running total through implicit conversion.
                        If Int(netsale) - netsale <> 0 Then
                            netsale = Format(Val(netsale), "########0.0")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, netsale)
                        netsaleT = netsaleT + netsale
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, 0)
                    End If
                    If netfree > 0 Then
                        If Int(netfree) - netfree <> 0 Then
                            netfree = Format(Val(netfree), "########0.0")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, netfree)
                        netfreeT = netfreeT + netfree
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, 0)
                    End If
                    If netrepl > 0 Then
                        If Int(netrepl) - netrepl <> 0 Then
                            netrepl = Format(Val(netrepl), "########0.0")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(i, 3, netrepl)
                        netreplT = netreplT + netrepl
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 3, 0)
                    End If

                    Totplus = 0
                    Totplus1 = 0

                    ' Totplus and Totplus1 carry the amount and discount only when positive,
                    ' otherwise 0. The Net Amt. column is their difference, so an amount of 1000
                    ' with a discount of 50 gives 950.00.
                    If netamt > 0 Then

                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(netamt), "########0.00"))
                        Totplus = netamt

                        netamtT = netamtT + netamt

                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, 0)
                    End If

                    If Newcol > 0 Then

                        myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(Newcol), "########0.00"))
                        Totplus1 = Newcol

                        netdisT = netdisT + Newcol

                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 5, 0)
                    End If

                    myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(Totplus - Totplus1), "########0.00"))
                    Netamt2T = Netamt2T + (Totplus - Totplus1)

                    ' Totplus1 is reused here to hold the free value for this row.
                    Totplus1 = 0
                    If NewCol1Idx > 0 Then

                        myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(NewCol1Idx), "########0.00"))
                        Totplus1 = NewCol1Idx

                        FreeValT = FreeValT + NewCol1Idx

                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 7, 0)
                    End If

                    ' Colfirst is the index of the Free Value column, so the first party triplet
                    ' starts one column after it, at column 8.
                    Colfirst = 7
                    TotTaxAmtCGST = 0
                    TotTaxAmtSGST = 0
                    TotTaxAmtIGST = 0

                    If RsTmpSale.State = ADODB.ObjectStateEnum.adStateOpen = True Then RsTmpSale.Close()
                    ' The per-line query returns individual detail lines. In the combined case
                    ' UNION ALL keeps identical sale and transfer lines as separate rows, so none
                    ' of their tax is lost.
                    If qtype = 3 Then
                        strsql = "select amount,discount,taxper,quantity,freequantity,rate,discountper,mrp,orgrate from saledetail where invno in (select sale.invno from sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where prodpack='" & ProdPack1 & "') "
                        strsql1 = "select amount,discount,taxper,quantity,freequantity,rate,discountper,mrp,orgrate from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where prodpack='" & ProdPack1 & "') "
                        strsql = strsql & " UNION ALL " & strsql1
                    ElseIf qtype = 1 Then
                        strsql = "select amount,discount,taxper,quantity,freequantity,rate,discountper,mrp,orgrate from saledetail where invno in (select sale.invno from sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where prodpack='" & ProdPack1 & "') "
                    ElseIf qtype = 2 Then
                        strsql = "select amount,discount,taxper,quantity,freequantity,rate,discountper,mrp,orgrate from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where prodpack='" & ProdPack1 & "') "
                    End If

                    RsTmpSale.Open(strsql, myConn, ADODB.CursorTypeEnum.adOpenStatic)
                    If RsTmpSale.RecordCount > 0 Then RsTmpSale.MoveFirst()

                    Ctamt = 0
                    Ctotal2 = 0
                    While Not RsTmpSale.EOF

                        Recval = RsTmpSale.Fields("amount").Value
                        SaleILocaldisc1 = RsTmpSale.Fields("discount").Value
                        totaltax = 0
                        TaxTypeN = RsTmpSale.Fields("taxper").Value
                        Recqty = RsTmpSale.Fields("quantity").Value
                        Recfre = RsTmpSale.Fields("freequantity").Value
                        SaleRate = RsTmpSale.Fields("rate").Value
                        SalesTaxDisc1 = RsTmpSale.Fields("discountper").Value
                        SaleMrp = RsTmpSale.Fields("mrp").Value

                        If GstTaxSale.State = ADODB.ObjectStateEnum.adStateOpen = True Then GstTaxSale.Close()
                        ' This loads the taxplan rows for the line's taxper name in orderby
                        ' sequence. Each row carries its party name (tx) and GSTTYPE. The order
                        ' matters because later rows can build on tax accumulated by earlier ones
                        ' in TotalDas.
                        GstTaxSale.Open("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan LEFT join party on  taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(TaxTypeN)), "'", "''") & "' order by orderby", myConn, ADODB.CursorTypeEnum.adOpenStatic)

                        ' A Null orgrate is treated as 0. The rate used in the tax base is
                        ' whatever RG_GetSaleRate returns from orgrate, rate and this tax plan
                        ' recordset.
                        SaleOrigRate = 0
                        If IsDBNull(RsTmpSale.Fields("orgrate").Value) = False Then
                            SaleOrigRate = Val(RsTmpSale.Fields("orgrate").Value)
                        End If

                        SaleRate = RG_GetSaleRate(SaleOrigRate, RsTmpSale.Fields("rate").Value, GstTaxSale)

                        ' Rewinding here makes the component loop start at the first taxplan row
                        ' wherever the recordset was left.
                        If GstTaxSale.RecordCount > 0 Then
                            GstTaxSale.MoveFirst()
                        End If

                        ' Per-line tax state is reset so that one detail line's components never
                        ' leak into the next line.
                        TotBudget = 0
                        netsTock = 0
                        Lqty1 = 0
                        TotalAfterTax = 0
                        TotalDas = 0
                        totaltax = 0
                        OnCutAmot = 0
                        TwoRate = 0

                        TotBudget = 0
                        netsTock = 0
                        Lqty1 = 0
                        TotalAfterTax = 0
                        TotalDas = 0
                        SaleVatCalcPer = 0
                        totaltax = 0
                        OnCutAmot = 0
                        TwoRate = 0
                        SaleAfterSch = 0

                        ' Each taxplan row is one tax component applied to the current detail
                        ' line.
                        While Not GstTaxSale.EOF

                            TwoRate = TwoRate + TotalDas
                            SaleStaxable = GstTaxSale.Fields("taxsur").Value
                            SaleAfterBefore = GstTaxSale.Fields("afterbefore").Value
                            StAmapercent = GstTaxSale.Fields("taxonrate").Value
                            StAmaQty = GstTaxSale.Fields("taxonfree").Value
                            SaleTotCal = GstTaxSale.Fields("calculateon").Value
                            SalelessPerOnamt = GstTaxSale.Fields("lessperonamt").Value


                            ' taxonrate picks the base. Mode 1 uses rate × qty, mode 2 uses mrp ×
                            ' qty, and mode 3 uses mrp with this component's percent stripped out.
                            ' taxonfree adds the free quantity unless SaleSchPmoP is True.
                            If StAmapercent = 1 Then
                                If StAmaQty = False Then
                                    OnCutAmot = SaleRate * Recqty
                                    StAmastTot = SaleRate * Recqty
                                Else
                                    If SaleSchPmoP = False Then
                                        OnCutAmot = SaleRate * (Recqty + Recfre)
                                        StAmastTot = SaleRate * (Recqty + Recfre)
                                    Else
                                        OnCutAmot = SaleRate * (Recqty)
                                        StAmastTot = SaleRate * (Recqty)

                                    End If
                                End If

                                ' In mode 1 the discount is OnAmot when positive. Otherwise it is
                                ' discountper of the base, so 1000 at 5% gives 50.00. Modes 2 and
                                ' 3 zero the discount.
                                If OnAmot > 0 Then
                                    SaleILocaldisc1 = OnAmot
                                Else
                                    SaleILocaldisc1 = Format(StAmastTot * SalesTaxDisc1 / 100, "##########0.00")
                                End If

                                If SalesTaxAdd1 > 0 Then
                                    SaleILocaldisc1 = SaleILocaldisc1 + SalesTaxAdd1
                                End If
                            ElseIf StAmapercent = 2 Then
                                If StAmaQty = False Then
                                    OnCutAmot = SaleMrp * Recqty
                                Else
                                    If SaleSchPmoP = True Then
                                        OnCutAmot = SaleMrp * Recqty
                                    Else
                                        OnCutAmot = SaleMrp * (Recqty + Recfre)
                                    End If
                                End If
                                SaleILocaldisc1 = 0
                            ElseIf StAmapercent = 3 Then
                                If StAmaQty = False Then
                                    ' This removes the tax already inside the MRP. With mrp 118,
                                    ' qty 10 and percent 18, it gives 100/118 × 118 × 10 = 1000.
                                    OnCutAmot = (100 / (100 + Val(GstTaxSale.Fields("percent").Value))) * SaleMrp * Recqty
                                Else
                                    If SaleSchPmoP = True Then
                                        OnCutAmot = (100 / (100 + Val(GstTaxSale.Fields("percent").Value))) * SaleMrp * Recqty
                                    Else
                                        OnCutAmot = (100 / (100 + Val(GstTaxSale.Fields("percent").Value))) * SaleMrp * (Recqty + Recfre)
                                    End If
                                End If
                                SaleILocaldisc1 = 0
                            End If
                            ' When calculateon is anything but 2, the tax from earlier components
                            ' of this line (TotalDas) is added to the base, which compounds the
                            ' taxes.
                            If SaleTotCal = 2 Then
                                OnCutAmot = OnCutAmot
                            Else
                                OnCutAmot = OnCutAmot + TotalDas
                            End If
                            ' lessperonamt cuts the base by a percentage, so 1000 with 10 becomes
                            ' 900.
                            If SalelessPerOnamt <> 0 Then
                                OnCutAmot = OnCutAmot - ((OnCutAmot * SalelessPerOnamt) / 100)
                            End If

                            If SaleVenderAmt <> 0 Then
                                OnCutAmot = OnCutAmot + (SaleVenderAmt * Recqty)
                            End If
                            If SaleLessPerTax > 0 Then
                                SaleILocaldisc1 = SaleILocaldisc1 - ((SaleILocaldisc1 * SaleLessPerTax) / 100)
                            End If

                            ' TaxMargin starts at 0 for every component. A taxsur 3 component
                            ' therefore adds no tax to the party and GST totals below.
                            TaxMargin = 0
                            SaleTotAmount = OnCutAmot
                            TotalAfterTax = SaleTotAmount

                            If Val(GstTaxSale.Fields("percent").Value) >= 0 Then
                                ' With taxsur 2 the base becomes an earlier tax amount instead of
                                ' the goods value. That is SaleVatCalcPer when calculateon is 2,
                                ' otherwise totaltax.
                                If GstTaxSale.Fields("taxsur").Value = 2 Then
                                    If SaleTotCal = 2 Then
                                        TotalAfterTax = SaleVatCalcPer
                                    Else
                                        TotalAfterTax = totaltax
                                    End If
                                End If
                                ' With afterbefore 1 the discount is taken off before the percent
                                ' applies. A base of 1000, discount 50 and 9% gives TaxMargin
                                ' 85.50 and TotBudget 950.
                                If GstTaxSale.Fields("afterbefore").Value = 1 Then
                                    If GstTaxSale.Fields("taxsur").Value = 3 Then
                                        LastCgstTot = totaltax - LastCgstTot + (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                        LastSgstTot = LastSgstTot + (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                        SaleTotAmount = SaleTotAmount - (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                    Else
                                        totaltax = totaltax - LastCgstTot + (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                        TotalDas = TotalDas + (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                        TaxMargin = (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                        SaleTotAmount = SaleTotAmount + (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                        TotBudget = TotalAfterTax - SaleILocaldisc1

                                    End If
                                Else
                                    ' Without afterbefore 1 the percent applies to the full base,
                                    ' and TotBudget records that base as the taxable value.
                                    If GstTaxSale.Fields("taxsur").Value = 3 Then
                                        LastCgstTot = totaltax - LastCgstTot + (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                        LastSgstTot = LastSgstTot + (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                        SaleTotAmount = SaleTotAmount - (((TotalAfterTax - SaleILocaldisc1) * GstTaxSale.Fields("percent").Value) / 100)
                                    Else
                                        totaltax = (totaltax - LastCgstTot) + ((TotalAfterTax * GstTaxSale.Fields("percent").Value) / 100)

                                        TotalDas = TotalDas + (TotalAfterTax * GstTaxSale.Fields("percent").Value) / 100
                                        TaxMargin = (TotalAfterTax * GstTaxSale.Fields("percent").Value) / 100
                                        SaleTotAmount = SaleTotAmount + (TotalAfterTax * GstTaxSale.Fields("percent").Value) / 100
                                        TotBudget = TotalAfterTax

                                    End If
                                End If
                                ' SaleVatCalcPer keeps the first non-zero TotalDas reached on this
                                ' line. Later taxsur 2 components with calculateon 2 use it as
                                ' their base.
                                If SaleVatCalcPer = 0 Then
                                    SaleVatCalcPer = TotalDas
                                End If
                                ' For taxsur 1 and 3 the amount after this component becomes the
                                ' base carried into the next component.
                                If GstTaxSale.Fields("taxsur").Value = 1 Then
                                    TotalAfterTax = SaleTotAmount
                                ElseIf GstTaxSale.Fields("taxsur").Value = 3 Then
                                    TotalAfterTax = SaleTotAmount
                                End If

                                ' This scans the party list to find the slot whose pname equals
                                ' this component's party name (tx). The scan leaves rowCol_PmrCol
                                ' at n + 1, which the output loop below uses as its bound.
                                OthcgtCol = 0
                                rowCol_PmrCol = 1
                                If RsTmp.RecordCount > 0 Then
                                    RsTmp.MoveFirst()
                                End If
                                While Not RsTmp.EOF
                                    If GstTaxSale.Fields("tx").Value = RsTmp.Fields("pname").Value Then

                                        ' GSTTYPE 0 feeds SGST, 1 feeds IGST and 2 feeds CGST. The
                                        ' taxable base goes into mTxAbleVal only for types 0 and
                                        ' 1, so a line taxed by a type 0 and a type 2 component
                                        ' adds its base once.
                                        If IsDBNull(GstTaxSale.Fields("GSTTYPE").Value) = False Then
                                            If GstTaxSale.Fields("GSTTYPE").Value = 0 Then

                                                ' Format rounds to two decimals and returns text,
                                                ' which += turns back into a number. Each component
                                                ' is therefore rounded before summing, so 85.554
                                                ' adds 85.55.
                                                TotTaxAmtSGST += Format(Val(TaxMargin), "########0.00")
                                                GrandsgstTaxAmt += Format(Val(TaxMargin), "########0.00")

                                                mTxAbleVal += Format(Val(TotBudget), "########0.00")

                                            ElseIf GstTaxSale.Fields("GSTTYPE").Value = 1 Then

                                                TotTaxAmtIGST += Format(Val(TaxMargin), "########0.00")
                                                GrandigstTaxAmt += Format(Val(TaxMargin), "########0.00")

                                                mTxAbleVal += Format(Val(TotBudget), "########0.00")

                                            ElseIf GstTaxSale.Fields("GSTTYPE").Value = 2 Then

                                                TotTaxAmtCGST += Format(Val(TaxMargin), "########0.00")
                                                GrandcgstTaxAmt += Format(Val(TaxMargin), "########0.00")

                                            End If
                                        End If

                                        ' Slot rowCol_PmrCol gathers this party's tax, taxable
                                        ' value and net line value (amount minus discount). Both
                                        ' the per-HSN and the grand arrays are updated, and the
                                        ' net value is added once for each matching component row.
                                        Taxsale(rowCol_PmrCol) = Val(Taxsale(rowCol_PmrCol)) + Format(Val(TaxMargin), "########0.00")
                                        Taxableval(rowCol_PmrCol) = Val(Taxableval(rowCol_PmrCol)) + Format(Val(TotBudget), "########0.00")
                                        NetSaleval(rowCol_PmrCol) = Val(NetSaleval(rowCol_PmrCol)) + (RsTmpSale.Fields("amount").Value - RsTmpSale.Fields("discount").Value)
                                        GTaxsale(rowCol_PmrCol) = Val(GTaxsale(rowCol_PmrCol)) + Format(Val(TaxMargin), "########0.00")
                                        GTaxableval(rowCol_PmrCol) = Val(GTaxableval(rowCol_PmrCol)) + Format(Val(TotBudget), "########0.00")
                                        GNetSaleval(rowCol_PmrCol) = Val(GNetSaleval(rowCol_PmrCol)) + (RsTmpSale.Fields("amount").Value - RsTmpSale.Fields("discount").Value)

                                    End If
                                    rowCol_PmrCol = rowCol_PmrCol + 1
                                    RsTmp.MoveNext()
                                End While
                            End If

                            GstTaxSale.MoveNext()
                        End While

                        RsTmpSale.MoveNext()
                    End While

                    ' Party k's triplet goes to columns 8 + 3(k−1) to 10 + 3(k−1) as net value,
                    ' taxable value and tax. With two parties that is columns 8–10 and 11–13.
                    Cols = Colfirst
                    ColNo = 1
                    columnNo1 = ColNo
                    While columnNo1 < rowCol_PmrCol
                        myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(NetSaleval(columnNo1)), "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo + 1, Format(Val(Taxableval(columnNo1)), "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo + 2, Format(Val(Taxsale(columnNo1)), "########0.00"))
                        ' TotTaxval sums every party's rounded tax for this HSN and is written to
                        ' the Tax(T) column.
                        TotTaxval += Format(Val(Taxsale(columnNo1)), "########0.00")
                        columnNo1 = columnNo1 + 1
                        ColNo = ColNo + 3
                    End While

                    ' Because ColNo now equals 1 + 3n, the six trailing values start at column 8 +
                    ' 3n, right after the last triplet. That column takes the summed taxable value
                    ' from types 0 and 1. The third trailing column copies the Amount in column 4.
                    Tottaxable = mTxAbleVal
                    myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(Tottaxable), "########0.00"))
                    ColNo = ColNo + 1
                    myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(TotTaxval), "########0.00"))
                    ColNo = ColNo + 1
                    myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(i, 4)), "########0.00"))
                    ColNo = ColNo + 1
                    myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(TotTaxAmtCGST), "########0.00"))
                    ColNo = ColNo + 1
                    myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(TotTaxAmtSGST), "########0.00"))
                    ColNo = ColNo + 1
                    myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(TotTaxAmtIGST), "########0.00"))

                    ' The row figures are added to the grand totals. The per-row sums are then
                    ' reset, because they are declared outside the HSN loop and would otherwise
                    ' carry into the next row.
                    GrandTaxVal = GrandTaxVal + Tottaxable
                    GrandTaxAmtTot = GrandTaxAmtTot + TotTaxval
                    Tottaxable = 0
                    mTxAbleVal = 0
                    TotTaxval = 0

                    ' One row is added per written HSN, so a spare row always stays beyond i.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    i = i + 1
                End If

                ProdPack.MoveNext()
            End While

            ' This adds a row and skips one, leaving a blank row before the Total. With three HSN
            ' rows in rows 1–3, row 4 stays empty, the Total lands in row 5 and the grid has 9
            ' rows.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "Total")
            ' The quantity totals are written unformatted, while the money totals use two
            ' decimals.
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, Val(netsaleT))
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, Val(netfreeT))
            myform.MSHFlexGrid1.set_TextMatrix(i, 3, Val(netreplT))
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(netamtT), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(netdisT), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(Netamt2T), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(FreeValT), "########0.00"))

            ' Walking RsTmp again from the start keeps the Total row's triplets in the same party
            ' order as the slot indices of the G-prefixed arrays.
            If RsTmp.RecordCount > 0 Then
                RsTmp.MoveFirst()
            End If
            ColNo = 1
            columnNo1 = 1
            While Not RsTmp.EOF
                myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(GNetSaleval(columnNo1)), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo + 1, Format(Val(GTaxableval(columnNo1)), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo + 2, Format(Val(GTaxsale(columnNo1)), "########0.00"))
                RsTmp.MoveNext()
                ColNo = ColNo + 3
                columnNo1 = columnNo1 + 1
            End While

            ' The trailing totals mirror the row layout. The grand taxable and tax sums come
            ' first, then the Total row's own Amount copied from column 4, then the CGST, SGST and
            ' IGST grand amounts.
            myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(GrandTaxVal), "########0.00"))
            ColNo = ColNo + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(GrandTaxAmtTot), "########0.00"))
            ColNo = ColNo + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(i, 4)), "########0.00"))
            ColNo = ColNo + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(GrandcgstTaxAmt), "########0.00"))
            ColNo = ColNo + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(GrandsgstTaxAmt), "########0.00"))
            ColNo = ColNo + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, Cols + ColNo, Format(Val(GrandigstTaxAmt), "########0.00"))

            ' A cell's back color can only be set on the current cell, so Row and Col are moved to
            ' each column of the Total row in turn.
            For col2 = 0 To myform.MSHFlexGrid1.get_Cols() - 1
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = col2
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            Next col2

            ' This closes the progress display opened for the first ProdPack record.
            pmsCloseProcess(Random_cls)
        End If

    End Sub
End Class
