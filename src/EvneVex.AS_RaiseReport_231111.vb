' Fills a form's flex grid with a party-wise sales report for chosen product-level items over a
' date range, optionally split under headings by the chosen level's name. An inner query in the
' Jet/Access SQL dialect (# date delimiters, iif, mid, instr), picked by ReportOn, totals sale or
' transfer-out lines per party and district together with a two-stage discount taken from the
' batchtoprint text. DataFrom decides whether sales, transfers or both feed an outer query that
' re-totals per party. The loop then writes one grid row per result row, keeps per-group and
' report-wide sums, and appends group and grand total rows. A progress window from SK_ModGlobal is
' opened on the first row and polled on each later one, and the run is logged before the
' connection closes.
Imports System.Data.OleDb
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' PartyCode and ItemCode are pasted into IN (...) lists unchanged, so they must already be
    ''' comma-separated codes. ReportOn 1 to 4 picks ProdLevel1 to ProdLevel4. DataFrom 1 picks
    ''' sales, 2 picks transfer-outs, and any other value picks both.
    ''' </summary>
    Public Sub AS_RaiseReport_231111(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal PartyCode As String, ByVal ItemCode As String, ByVal isGroup As Boolean, ByVal DataFrom As Integer, ByVal ReportOn As Integer, ByVal loginoperator As String)
        ' A statement that raises an error is skipped and the next one runs, so a failed open or
        ' query leaves the grid holding whatever was written before it.
        On Error Resume Next

        Dim ePmsError As clsPmsErrorLog
        ePmsError = New clsPmsErrorLog

        Dim objCn As ADODB.Connection
        objCn = New ADODB.Connection
        objCn.Open(constring)

        ' xOk and xStationCode hold the current record position. xPrevStationCode holds the name
        ' of the current group, which is compared with each row's brandname.
        Dim xOk As Integer
        Dim xCount As Double
        Dim xPrevStationCode As String
        Dim xStationCode As Integer
        Dim xSalePrice As Double
        Dim xxPoint As Double
        Dim xPrevPartyCode As String
        Dim xTitle As String
        Dim xInfo As String
        Dim xPid As Integer

        ' These are the sums for the current group: xSaleAmount for SALE AMT, xDisCountAmount for
        ' DISC1, xVatCstAmount for DISC2 and xVatAmount for the computed NET AMT. They are reset
        ' at each new group heading.
        Dim xSaleAmount, xDisCountAmount, xVatCstAmount, xVatAmount As Double
        ' These are the report-wide sums for the grand total row, and the loop never resets them.
        ' The exception is xvOtherDis, which is reset with the group sums and feeds the group
        ' OTHER DISC total. xTotalOtherDis carries the report-wide OTHER DISC instead.
        Dim xvSaleAmount, xvDisCountAmount, xvVatCstAmount, xvOtherDis, xvNetAmount, xTotalOtherDis As Double
        Dim xItemDesc As String
        Dim myrs As ADODB.Recordset
        Dim xShowMode As Object
        myrs = New ADODB.Recordset
        xItemDesc = ""
        ' xShowMode is never assigned, so as Nothing it compares equal to 0 and the form is shown.
        If xShowMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' This first title is written while xItemDesc is still empty. It is rewritten after the
        ' level-specific queries have set the description.
        myform.Label3.Text = "Brand Party Wise Sale Report [ " & xItemDesc & IIf(isGroup = True, "] [Grouped] ", " ]") & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Brand Party Wise Sale Report (Special Report) ||"

        With myform
            With .MSHFlexGrid1
                .set_Cols(7)
                ' Setting Rows to 0 clears any earlier report from the grid before the heading row
                ' is added as row 0.
                .Rows = 0
                .Rows = .Rows + 1
                .set_TextMatrix(.Rows - 1, 0, "PARTY NAME")
                .set_ColWidth(0, 3000)
                .set_ColAlignment(0, 1)
                .set_ColAlignmentFixed(0, 1)
                .set_TextMatrix(.Rows - 1, 1, "HQtr")
                .set_ColWidth(1, 2000)
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)
                .set_TextMatrix(.Rows - 1, 2, "SALE AMT")
                .set_ColWidth(2, 1500)
                .set_ColAlignment(2, 7)
                .set_ColAlignmentFixed(2, 7)
                .set_TextMatrix(.Rows - 1, 3, "DISC1 AMT")
                .set_ColWidth(3, 1300)
                .set_ColAlignment(3, 7)
                .set_ColAlignmentFixed(3, 7)
                .set_TextMatrix(.Rows - 1, 4, "DISC2 AMT")
                .set_ColWidth(4, 1300)
                .set_ColAlignment(4, 7)
                .set_ColAlignmentFixed(4, 7)
                .set_TextMatrix(.Rows - 1, 5, "OTHER DISC")
                .set_ColWidth(5, 1500)
                .set_ColAlignment(5, 7)
                .set_ColAlignmentFixed(5, 7)
                .set_TextMatrix(.Rows - 1, 6, "NET AMT")
                .set_ColWidth(6, 1500)
                .set_ColAlignment(6, 7)
                .set_ColAlignmentFixed(6, 7)
                ' In grouped mode a blank row 1 sits under the headings, so the first group
                ' heading lands on row 2, which is the row selected at the end.
                If isGroup = True Then
                    .Rows = .Rows + 1
                End If

                Dim strQuery1, strQuery2, strQuery3 As String
                Dim xOrderClause, xGroupClause, xGridOrderClause As String
                xOrderClause = ""
                ' The outer query groups and orders by the inner query's aliases. In grouped mode
                ' brandname comes first, so all rows of one group arrive together, and the heading
                ' and subtotal logic in the loop depends on that.
                If isGroup = True Then
                    xOrderClause = " order by brandname,pname,hqtr"
                    xGroupClause = " group by brandname,pname,hqtr"
                    xGridOrderClause = " brandname, "
                Else
                    xOrderClause = " order by pname,hqtr"
                    xGroupClause = " group by pname,hqtr"
                    xGridOrderClause = ""
                End If
                Dim xDisPart1 As String
                Dim xDisPart2 As String
                xDisPart1 = ""
                xDisPart2 = ""
                Dim xDisJoinQuery1 As String
                Dim xDisJoinQuery2 As String
                Dim xDisParaQuery As String
                xDisParaQuery = " iif(trim(transferoutdetail.batchtoprint)='',trim(str(transferoutdetail.discountper))+'+0',transferoutdetail.batchtoprint) "
                xDisJoinQuery1 = "xBatchToPrint"
                xDisJoinQuery2 = xDisParaQuery
                ' xBatchToPrint holds the discount pair as text "a+b". When batchtoprint has no
                ' '+' or is null, discountper becomes the first part and 0 the second, e.g.
                ' discountper 7 gives "7+0".
                xDisPart1 = ", iif(instr(saledetail.batchtoprint, '+') = 0 OR saledetail.batchtoprint IS NULL, trim(str(saledetail.discountper)) + '+0', saledetail.batchtoprint) AS xBatchToPrint, "
                xDisPart2 = ", iif(instr(transferoutdetail.batchtoprint, '+') = 0 OR transferoutdetail.batchtoprint IS NULL, trim(str(transferoutdetail.discountper)) + '+0', transferoutdetail.batchtoprint) AS xBatchToPrint, "
                ' LeftSide and RightSide are the text before and after the '+'. Dis1Amt takes
                ' LeftSide percent of SaleAmt, and Dis2Amt takes RightSide percent of what remains
                ' after it, e.g. "10+5" on 1000 gives 100 and then 900 * 5 / 100 = 45. The sale
                ' version formats both to at least two decimals, while the transfer-out version
                ' leaves them unformatted.
                xDisPart1 = xDisPart1 & " mid(xBatchToPrint,1,instr(xBatchToPrint,'+')-1) as LeftSide, mid(xBatchToPrint,instr(xBatchToPrint,'+')+1,len(xBatchToPrint)) as RightSide, format((saleamt*leftside/100),'#0.00##') as Dis1Amt,format((saleamt-Dis1Amt)*RightSide/100,'#0.00##') as Dis2Amt"
                xDisPart2 = xDisPart2 & " mid(xBatchToPrint,1,instr(xBatchToPrint,'+')-1) as LeftSide, mid(xBatchToPrint,instr(xBatchToPrint,'+')+1,len(xBatchToPrint)) as RightSide, (saleamt*leftside/100) as Dis1Amt, (saleamt-Dis1Amt)*RightSide/100 as Dis2Amt"
                ' Each ReportOn branch builds the same pair of queries, but it joins up the
                ' product hierarchy only as far as the chosen level, filters that level's sno
                ' against ItemCode and reports its Sname as BrandName. Party and district are
                ' right-joined, so a line is kept even without a matching party or district, and a
                ' missing district shows as 'BLANK'.
                If ReportOn = 1 Then
                    'brand wise
                    strQuery1 = "SELECT party.pname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS hqtr, Sum(saledetail.quantity*saledetail.rate) AS SaleAmt " & xDisPart1 & ", ProdLevel1.Sname AS BrandName,sum(saledetail.quantity*saledetail.rate-saledetail.discount) as NetAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis FROM (district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN (((((ProdLevel4 INNER JOIN LevelProducts ON ProdLevel4.Sno = LevelProducts.Levelno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON ProdLevel2.Level1no = ProdLevel1.Sno) INNER JOIN (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) ON LevelProducts.Pno1 = saledetail.pno1) ON party.pcode = sale.pcode  where prodlevel1.sno in (" & ItemCode & ") and sale.pcode in (" & PartyCode & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, district.districtname, saledetail.batchtoprint, ProdLevel1.Sname,saledetail.discount,saledetail.rate,saledetail.quantity,saledetail.discountper"
                    ' The transfer-out query mirrors the sale query column for column, which lets
                    ' the two be combined by UNION ALL. In both queries the GROUP BY also lists
                    ' batchtoprint, discount, rate, quantity and discountper, so lines that differ
                    ' in any of these stay separate, and each keeps its own discount split until
                    ' the outer query adds them up.
                    strQuery2 = "SELECT party.pname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS hqtr, Sum(transferoutdetail.quantity*transferoutdetail.rate) AS saleAmt " & xDisPart2 & " , ProdLevel1.Sname AS BrandName ,sum(transferoutdetail.rate*transferoutdetail.quantity-transferoutdetail.discount) as NetAmt, sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis FROM (district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN (((((ProdLevel4 INNER JOIN LevelProducts ON ProdLevel4.Sno = LevelProducts.Levelno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON ProdLevel2.Level1no = ProdLevel1.Sno) INNER JOIN (transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) ON LevelProducts.Pno1 = transferoutdetail.pno1) ON party.pcode = transferout.pcode  where prodlevel1.sno in (" & ItemCode & ") and transferout.pcode in (" & PartyCode & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, transferoutdetail.batchtoprint, district.districtname, ProdLevel1.Sname,transferoutdetail.discount,transferoutdetail.rate,transferoutdetail.quantity,transferoutdetail.discountper"
                    xItemDesc = "Brand Wise"
                ElseIf ReportOn = 2 Then
                    'sub brand wise
                    strQuery1 = "SELECT party.pname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS hqtr, Sum(saledetail.quantity*saledetail.rate) AS SaleAmt " & xDisPart1 & ", ProdLevel2.Sname as BrandName,sum(saledetail.quantity*saledetail.rate-saledetail.discount) as NetAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis FROM (district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN ((((ProdLevel4 INNER JOIN LevelProducts ON ProdLevel4.Sno = LevelProducts.Levelno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) ON LevelProducts.Pno1 = saledetail.pno1) ON party.pcode = sale.pcode  where prodlevel2.sno in (" & ItemCode & ") and sale.pcode in (" & PartyCode & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, saledetail.batchtoprint, district.districtname, ProdLevel2.Sname,saledetail.discount,saledetail.rate,saledetail.quantity,saledetail.discountper"
                    strQuery2 = "SELECT party.pname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS hqtr, Sum(transferoutdetail.quantity*transferoutdetail.rate) AS saleAmt " & xDisPart2 & ", ProdLevel2.Sname as BrandName,sum(transferoutdetail.rate*transferoutdetail.quantity-transferoutdetail.discount) as NetAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis FROM (district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN ((((ProdLevel4 INNER JOIN LevelProducts ON ProdLevel4.Sno = LevelProducts.Levelno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN (transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) ON LevelProducts.Pno1 = transferoutdetail.pno1) ON party.pcode = transferout.pcode  where prodlevel2.sno in (" & ItemCode & ") and transferout.pcode in (" & PartyCode & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, transferoutdetail.batchtoprint, district.districtname, ProdLevel2.Sname,transferoutdetail.discount,transferoutdetail.rate,transferoutdetail.quantity,transferoutdetail.discountper"
                    xItemDesc = "Sub Brand Wise"
                ElseIf ReportOn = 3 Then
                    'group wise
                    strQuery1 = "SELECT party.pname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS hqtr, Sum(saledetail.quantity*saledetail.rate) AS SaleAmt " & xDisPart1 & ", ProdLevel3.Sname as BrandName,sum(saledetail.quantity*saledetail.rate-saledetail.discount) as NetAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis FROM (district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN (((ProdLevel4 INNER JOIN LevelProducts ON ProdLevel4.Sno = LevelProducts.Levelno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) ON LevelProducts.Pno1 = saledetail.pno1) ON party.pcode = sale.pcode  where prodlevel3.sno in (" & ItemCode & ") and sale.pcode in (" & PartyCode & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, saledetail.batchtoprint, district.districtname, ProdLevel3.Sname,saledetail.discount,saledetail.rate,saledetail.quantity,saledetail.discountper"
                    strQuery2 = "SELECT party.pname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS hqtr, Sum(transferoutdetail.quantity*transferoutdetail.rate) AS saleAmt " & xDisPart2 & ",ProdLevel3.Sname as BrandName ,sum(transferoutdetail.rate*transferoutdetail.quantity-transferoutdetail.discount) as NetAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis FROM (district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN (((ProdLevel4 INNER JOIN LevelProducts ON ProdLevel4.Sno = LevelProducts.Levelno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN (transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) ON LevelProducts.Pno1 = transferoutdetail.pno1) ON party.pcode = transferout.pcode  where prodlevel3.sno in (" & ItemCode & ") and transferout.pcode in (" & PartyCode & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, transferoutdetail.batchtoprint, district.districtname, ProdLevel3.Sname,transferoutdetail.discount,transferoutdetail.rate,transferoutdetail.quantity,transferoutdetail.discountper"
                    xItemDesc = "Group Wise"
                ElseIf ReportOn = 4 Then
                    'sub group wise
                    strQuery1 = "SELECT party.pname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS hqtr, Sum(saledetail.quantity*saledetail.rate) AS SaleAmt " & xDisPart1 & ", ProdLevel4.Sname as brandname,sum(saledetail.quantity*saledetail.rate-saledetail.discount) as NetAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis FROM (district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN ((ProdLevel4 INNER JOIN LevelProducts ON ProdLevel4.Sno = LevelProducts.Levelno) INNER JOIN (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) ON LevelProducts.Pno1 = saledetail.pno1) ON party.pcode = sale.pcode  where prodlevel4.sno in (" & ItemCode & ") and sale.pcode in (" & PartyCode & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, saledetail.batchtoprint, district.districtname, ProdLevel4.Sname,saledetail.discount,saledetail.rate,saledetail.quantity,saledetail.discountper"
                    strQuery2 = "SELECT party.pname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS hqtr, Sum(transferoutdetail.quantity*transferoutdetail.rate) AS saleAmt " & xDisPart2 & ", ProdLevel4.Sname as brandname,sum(transferoutdetail.rate*transferoutdetail.quantity-transferoutdetail.discount) as NetAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis FROM (district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN ((ProdLevel4 INNER JOIN LevelProducts ON ProdLevel4.Sno = LevelProducts.Levelno) INNER JOIN (transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) ON LevelProducts.Pno1 = transferoutdetail.pno1) ON party.pcode = transferout.pcode  where prodlevel4.sno in (" & ItemCode & ") and transferout.pcode in (" & PartyCode & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, transferoutdetail.batchtoprint, district.districtname, ProdLevel4.Sname,transferoutdetail.discount,transferoutdetail.rate,transferoutdetail.quantity,transferoutdetail.discountper"
                    xItemDesc = "Sub Group Wise"
                End If
                ' The title is rewritten now that xItemDesc names the level, e.g. "[ Sub Group
                ' Wise ]" without grouping or "[ Sub Group Wise] [Grouped]" with it.
                myform.Label3.Text = "Brand Party Wise Sale Report [ " & xItemDesc & IIf(isGroup = True, "] [Grouped] ", " ]") & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The outer query re-totals the inner rows per party and hqtr, and per group first
                ' when grouped. saleamt, netamt and ODis come back as text formatted to two
                ' decimals, while Dis1Amt and dis2Amt stay numeric.
                If DataFrom = 1 Then
                    strQuery3 = "Select " & xGridOrderClause & "pname,hqtr,format(sum(saleAmt),'#0.00') as saleamt, sum(dis1amt) as Dis1Amt,sum(dis2Amt) as dis2Amt,format(sum(netamt),'#0.00') as netamt,format(sum(odis),'#0.00') as ODis from (" & strQuery1 & ") " & xGroupClause & xOrderClause
                ElseIf DataFrom = 2 Then

                    strQuery3 = "Select " & xGridOrderClause & "pname,hqtr,format(sum(saleAmt),'#0.00') as saleamt, sum(dis1amt) as Dis1Amt,sum(dis2Amt) as dis2Amt,format(sum(netamt),'#0.00') as netamt,format(sum(odis),'#0.00') as ODis from (" & strQuery2 & ") " & xGroupClause & xOrderClause
                Else
                    ' With any other DataFrom, sales and transfer-outs are stacked with UNION ALL,
                    ' so a party with both kinds of line gets one row holding their sum.
                    strQuery3 = "Select " & xGridOrderClause & "pname,hqtr,format(sum(saleAmt),'#0.00') as saleamt, sum(dis1amt) as Dis1Amt,sum(dis2Amt) as dis2Amt,format(sum(netamt),'#0.00') as netamt,format(sum(odis),'#0.00') as ODis from ( " & strQuery1 & " UNION ALL " & strQuery2 & " ) " & xGroupClause & xOrderClause
                End If

                myrs = Nothing
                myrs = New ADODB.Recordset
                ' A static cursor is opened, so RecordCount and AbsolutePosition below hold real
                ' values.
                myrs.Open(strQuery3, objCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                xSaleAmount = 0
                xDisCountAmount = 0
                xVatCstAmount = 0
                xVatAmount = 0
                xvOtherDis = 0
                xvSaleAmount = 0
                xvDisCountAmount = 0
                xvVatCstAmount = 0
                xvNetAmount = 0
                xTotalOtherDis = 0
                Dim xGroupTotal As Double
                Dim xBrandTotalCount As Double
                Dim xSalesType As String
                If DataFrom = 1 Then
                    xSalesType = "SALE"
                ElseIf DataFrom = 2 Then
                    xSalesType = "TRANSFEROUT"
                Else
                    xSalesType = "SALE/TRANSFEROUT"
                End If
                ' With no rows, nothing is written beyond the headings and no total rows are
                ' added.
                If myrs.RecordCount > 0 Then
                    xCount = 0
                    While myrs.EOF = False
                        ''=====data fetch start
                        xOk = myrs.AbsolutePosition
                        xStationCode = xOk
                        xTitle = "Brand Party Wise Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                        If Val(xStationCode) = 1 Then
                            xPid = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", xTitle)
                        Else
                            ' Each later row polls the progress window. When the poll returns
                            ' True, the recordset and connection are closed and the routine leaves
                            ' at once, so the grid keeps only the rows written so far and gets no
                            ' totals.
                            If SK_ModGlobal.pmsProcessStatus(xPid, "") = True Then
                                myrs.Close()
                                myrs = Nothing
                                objCn.Close()
                                Exit Sub
                            End If
                        End If
                        xInfo = "Gathering Information....."

                        If isGroup = True Then
                            ' A heading row starts whenever brandname differs from the previous
                            ' row's. xPrevStationCode is empty before the first row, so the first
                            ' row always starts one.
                            If xPrevStationCode = "" Or xPrevStationCode <> myrs.Fields("brandname").Value Then

                                ' Before a new heading, the previous group's total row is written,
                                ' but only when that group had two or more rows. The xCount test
                                ' skips this for the very first heading.
                                If xCount > 0 Then
                                    If xBrandTotalCount > 1 Then
                                        .Rows = .Rows + 1
                                        .set_TextMatrix(.Rows - 1, 0, "BRAND TOTAL : " & xBrandTotalCount)
                                        .Row = .Rows - 1
                                        .Col = 0
                                        .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 2, Format(Val(xSaleAmount), "#0.00"))
                                        .Row = .Rows - 1
                                        .Col = 2
                                        .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 3, Format(Val(xDisCountAmount), "#0.00"))
                                        .Row = .Rows - 1
                                        .Col = 3
                                        .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 4, Format(Val(xVatCstAmount), "#0.00"))
                                        .Row = .Rows - 1
                                        .Col = 4
                                        .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 5, Format(Val(xvOtherDis), "#0.00"))
                                        .Row = .Rows - 1
                                        .Col = 5
                                        .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 6, Format(Val(xVatAmount), "#0.00"))
                                        .Row = .Rows - 1
                                        .Col = 6
                                        .CellFontBold = True

                                        .Row = .Rows - 1
                                        xxPoint = 0
                                        ' After the named cells are bolded, every column of the
                                        ' total row is bolded as well, including HQtr, which holds
                                        ' no value there.
                                        For xxPoint = 0 To .get_Cols() - 1
                                            .Col = xxPoint
                                            .CellFontBold = True
                                        Next
                                    End If

                                End If
                                ' The heading row shows the group name in column 0 on yellow. The
                                ' group sums and row count are then reset, so the next group total
                                ' covers only this group.
                                .Rows = .Rows + 1

                                .set_TextMatrix(.Rows - 1, 0, myrs.Fields("brandname").Value)
                                xPrevStationCode = myrs.Fields("brandname").Value
                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True
                                xPrevPartyCode = ""
                                ' xGroupTotal counts headings, and it later decides whether a
                                ' grand total row is added.
                                xGroupTotal = xGroupTotal + 1
                                xBrandTotalCount = 0
                                xSaleAmount = 0
                                xDisCountAmount = 0
                                xVatCstAmount = 0
                                xVatAmount = 0
                                xvOtherDis = 0
                            End If
                        End If

                        ' Each result row becomes one grid row. HQtr shows the district name or
                        ' 'BLANK', and SALE AMT and OTHER DISC show the query's already formatted
                        ' text.
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, myrs.Fields("pname").Value)
                        .set_TextMatrix(.Rows - 1, 1, myrs.Fields("hqtr").Value)
                        .set_TextMatrix(.Rows - 1, 2, myrs.Fields("saleamt").Value)

                        .set_TextMatrix(.Rows - 1, 3, Format(myrs.Fields("Dis1Amt").Value, "#0.00"))
                        .set_TextMatrix(.Rows - 1, 4, Format(myrs.Fields("Dis2Amt").Value, "#0.00"))

                        xSalePrice = 0
                        ' NET AMT is worked out here from the shown figures rather than read from
                        ' the query's netamt. Each value is first rounded to two decimals and then
                        ' subtracted, e.g. 1000 - 100 - 45 - 5 gives 850.00.
                        xSalePrice = Format(Val(myrs.Fields("saleamt").Value), "#0.00") - Format(Val(myrs.Fields("dis1amt").Value), "#0.00") - Format(Val(myrs.Fields("dis2amt").Value), "#0.00") - Format(Val(myrs.Fields("odis").Value), "#0.00")
                        .set_TextMatrix(.Rows - 1, 5, myrs.Fields("odis").Value)
                        .set_TextMatrix(.Rows - 1, 6, Format(Val(xSalePrice), "#0.00"))
                        xPrevPartyCode = myrs.Fields("pname").Value

                        ' Only a new heading resets xBrandTotalCount, so without grouping it ends
                        ' up equal to the total row count, like xCount.
                        xBrandTotalCount = xBrandTotalCount + 1
                        xCount = xCount + 1
                        xSaleAmount = Val(xSaleAmount) + myrs.Fields("saleamt").Value
                        xDisCountAmount = Val(xDisCountAmount) + myrs.Fields("Dis1Amt").Value
                        xVatCstAmount = Val(xVatCstAmount) + myrs.Fields("Dis2Amt").Value
                        xVatAmount = Val(xVatAmount) + Val(xSalePrice)

                        ' The same row values also go into the report-wide sums, which only the
                        ' grand total row reads.
                        xvSaleAmount = Val(xvSaleAmount) + myrs.Fields("saleamt").Value
                        xvDisCountAmount = Val(xvDisCountAmount) + myrs.Fields("Dis1Amt").Value
                        xvVatCstAmount = Val(xvVatCstAmount) + myrs.Fields("Dis2Amt").Value
                        xvOtherDis = Val(xvOtherDis) + myrs.Fields("odis").Value
                        xTotalOtherDis = Val(xTotalOtherDis) + myrs.Fields("odis").Value
                        xvNetAmount = Val(xvNetAmount) + Val(xSalePrice)

                        myrs.MoveNext()
                    End While

                    'set group footer
                    If isGroup = True Then
                        ' After the loop the last group still needs its total, because the loop
                        ' writes a group's total only when the next heading starts. The same
                        ' two-row minimum applies.
                        If xBrandTotalCount > 1 Then
                            .Rows = .Rows + 1

                            .set_TextMatrix(.Rows - 1, 0, "BRAND TOTAL : " & xBrandTotalCount)
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 2, Format(Val(xSaleAmount), "#0.00"))
                            .Row = .Rows - 1
                            .Col = 2
                            .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 3, Format(Val(xDisCountAmount), "#0.00"))
                            .Row = .Rows - 1
                            .Col = 3
                            .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 4, Format(Val(xVatCstAmount), "#0.00"))
                            .Row = .Rows - 1
                            .Col = 4
                            .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 5, Format(Val(xvOtherDis), "#0.00"))
                            .Row = .Rows - 1
                            .Col = 5
                            .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 6, Format(Val(xVatAmount), "#0.00"))
                            .Row = .Rows - 1
                            .Col = 6
                            .CellFontBold = True

                            .Row = .Rows - 1
                            xxPoint = 0
                            For xxPoint = 0 To .get_Cols() - 1
                                .Col = xxPoint
                                .CellFontBold = True
                            Next
                        End If

                        ' A grand total is added only when there were two or more groups. The
                        ' three added rows put it on the second-to-last row, with a blank row
                        ' before and after, and its label shows no count.
                        If xGroupTotal > 1 Then
                            .Rows = .Rows + 3
                            .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : ")

                            .set_TextMatrix(.Rows - 2, 2, Format(Val(xvSaleAmount), "#0.00"))
                            .set_TextMatrix(.Rows - 2, 3, Format(Val(xvDisCountAmount), "#0.00"))
                            .set_TextMatrix(.Rows - 2, 4, Format(Val(xvVatCstAmount), "#0.00"))
                            .set_TextMatrix(.Rows - 2, 5, Format(Val(xTotalOtherDis), "#0.00"))
                            .set_TextMatrix(.Rows - 2, 6, Format(Val(xvNetAmount), "#0.00"))

                            .Row = .Rows - 2
                            xxPoint = 0
                            For xxPoint = 0 To .get_Cols() - 1
                                .Col = xxPoint
                                .CellFontBold = True
                                .CellBackColor = Color.Yellow
                            Next

                        End If

                    Else
                        ' Without grouping, xBrandTotalCount equals the row count, so the grand
                        ' total appears only for two or more rows. Its label shows that count,
                        ' e.g. "GRAND TOTAL : 4".
                        If xBrandTotalCount > 1 Then
                            .Rows = .Rows + 3

                            .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & xCount)
                            .set_TextMatrix(.Rows - 2, 2, Format(Val(xvSaleAmount), "#0.00"))
                            .set_TextMatrix(.Rows - 2, 3, Format(Val(xvDisCountAmount), "#0.00"))
                            .set_TextMatrix(.Rows - 2, 4, Format(Val(xvVatCstAmount), "#0.00"))
                            .set_TextMatrix(.Rows - 2, 5, Format(Val(xTotalOtherDis), "#0.00"))
                            .set_TextMatrix(.Rows - 2, 6, Format(Val(xvNetAmount), "#0.00"))

                            .Row = .Rows - 2
                            xxPoint = 0
                            For xxPoint = 0 To .get_Cols() - 1
                                .Col = xxPoint
                                .CellFontBold = True
                                .CellBackColor = Color.Yellow
                            Next

                        End If

                    End If
                End If

                ' The recordset is closed only while its State is 1 (open), then its reference is
                ' dropped.
                If IsNothing(myrs) = False Then
                    If myrs.State = 1 Then
                        myrs.Close()
                    End If
                    myrs = Nothing
                End If

                ' Row 0 stays fixed as the heading row. The current cell moves to column 1 of the
                ' first row under the headings: row 2 in grouped mode, past the blank row, or row
                ' 1 otherwise.
                .FixedRows = 1
                .set_ColAlignmentFixed(1, 1)
                .Col = 1
                If isGroup = True Then
                    .Row = 2
                Else
                    .Row = 1
                End If
            End With

            ' The form caption and at most the first 200 characters of the title are logged for
            ' loginoperator.
            SK_ModGlobal.WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, loginoperator)

            ' This closes the progress window opened on the first row. When there were no rows,
            ' xPid is still its default of 0.
            SK_ModGlobal.pmsCloseProcess(xPid)
        End With

        ' The connection is closed, then the recordset reference is dropped and a garbage
        ' collection is requested.
        objCn.Close()

        myrs = Nothing
        GC.Collect()

    End Sub

End Class
