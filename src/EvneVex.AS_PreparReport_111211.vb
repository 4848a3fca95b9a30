' Builds a contribution report in the form's grid for the date range cdt1 to cdt2. It queries the
' database through one ADO connection opened from constring, using SQL with #-delimited dates and
' iif. Three scalar queries come first and give the overall sales, outstanding (gross minus paid)
' and credit totals. A grouped query by product company and another by salesman then fill rows
' with each group's amounts and their percentages of those totals, so the totals must exist before
' any detail row is written. tblfrom picks the sources: 1 reads the sale tables, 2 the transferout
' tables, and any other value unions both. At the end the caption is set and logged, and the
' progress window and connection are closed.
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late bound, so it must expose Label3, Text and MSHFlexGrid1. A missing member is
    ''' only found at run time, and On Error Resume Next then skips that statement.
    ''' </summary>
    Public Sub AS_PreparReport_111211(ByVal myform As Object, ByVal constring As String, ByVal tblfrom As Integer, ByVal loginoperator As String)
        ' From here on a failing statement is skipped and execution goes on with the next one, so
        ' a bad query or a bad cast leaves a variable or cell as it was instead of stopping the
        ' report.
        On Error Resume Next
        Dim r As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        ' This one connection serves every query below. It is closed either at the end of the
        ' method or when the progress window reports a cancel inside the company loop.
        con.Open(constring)
        '-----------------------------------
        Dim IUpperLimit As Integer
        Dim IProcessNo As Integer
        Dim IProcessCounter As Long
        Dim ProcessTitle As String
        Dim ProcessText As String
        ' These are the overall totals used as denominators in every % CONTRI column. They start
        ' at 0, and the percentage formulas show 0 instead of dividing by a zero total.
        Dim TSale As Double
        Dim GetOut As Double
        Dim GetCredit As Double
        '-------------------------------------
        Dim strsql, strreport As String
        Dim rs As New ADODB.Recordset
        ' The caption shows the dates as dd/MM/yy. The SQL below formats the same dates as
        ' MM/dd/yyyy inside # delimiters.
        strreport = "Contribution Report Company SalesMan"
        strreport = strreport & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Contribution Report Company SalesMan (Special Report) ||"
        ' The tag appended here matches the tblfrom branches used for every query in the method.
        If tblfrom = 1 Then
            strreport = strreport & " [Sale] "
        ElseIf tblfrom = 2 Then
            strreport = strreport & " [Tout] "
        Else
            strreport = strreport & " [Sale/Tout] "
        End If
        With myform
            ' The grid has eight columns. Column 1 (TOTAL) is filled only for the three overall
            ' rows, and columns 2 to 7 hold each group's amount and percentage in pairs.
            .MSHFlexGrid1.Cols = 8
            ' Setting Rows to 0 drops anything left from an earlier run before the header row is
            ' added back.
            .MSHFlexGrid1.Rows = 0
            .MSHFlexGrid1.Rows += 1
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = "OVERALL / COMPANY / SALESMAN DETAILS"
            .MSHFlexGrid1.ColWidth(0) = 4500
            ' Column 0 is aligned left, and every numeric column uses 7 so the amounts line up on
            ' the right.
            .MSHFlexGrid1.ColAlignment(0) = 1
            .MSHFlexGrid1.ColAlignmentFixed(0) = 1
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 1) = "TOTAL"
            .MSHFlexGrid1.ColWidth(1) = 1500
            .MSHFlexGrid1.ColAlignment(1) = 7
            .MSHFlexGrid1.ColAlignmentFixed(1) = 7
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 2) = "SALES"
            .MSHFlexGrid1.ColWidth(2) = 1500
            .MSHFlexGrid1.ColAlignment(2) = 7
            .MSHFlexGrid1.ColAlignmentFixed(2) = 7
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 3) = "% CONTRI"
            .MSHFlexGrid1.ColWidth(3) = 1200
            .MSHFlexGrid1.ColAlignment(3) = 7
            .MSHFlexGrid1.ColAlignmentFixed(3) = 7
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 4) = "OUTSTANDING"
            .MSHFlexGrid1.ColWidth(4) = 1500
            .MSHFlexGrid1.ColAlignment(4) = 7
            .MSHFlexGrid1.ColAlignmentFixed(4) = 7
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 5) = "% CONTRI"
            .MSHFlexGrid1.ColWidth(5) = 1200
            .MSHFlexGrid1.ColAlignment(5) = 7
            .MSHFlexGrid1.ColAlignmentFixed(5) = 7
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 6) = "CREDIT"
            .MSHFlexGrid1.ColWidth(6) = 1200
            .MSHFlexGrid1.ColAlignment(6) = 7
            .MSHFlexGrid1.ColAlignmentFixed(6) = 7
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 7) = "% CONTRI"
            .MSHFlexGrid1.ColWidth(7) = 1200
            .MSHFlexGrid1.ColAlignment(7) = 7
            .MSHFlexGrid1.ColAlignmentFixed(7) = 7
            ' Going from 1 row to 4 leaves row 1 blank, puts the heading in row 2 (Rows - 2) and
            ' leaves row 3 for Total Sales. Outstanding and Credit are added later as rows 4 and
            ' 5.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
            ' The header row is made fixed only after rows exist beyond it, since the fixed rows
            ' cannot fill the whole grid.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.FixedCols = 0
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 2, 0) = "OVERALL DETAILS"
            ' Cell colour and bold apply to the current cell, so Row and Col are moved to the
            ' heading cell first.
            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 2
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            'Total Sales ,total outstanding , total credit
            Dim qrySale, qryout, qrycredit As String
            ' A line amount here is quantity * rate - discount, without tax. Lines are picked by
            ' their invoice's date.
            qrySale = "SELECT SUM(saledetail.quantity * saledetail.rate - saledetail.discount) AS Amt " & _
                "FROM (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                "WHERE (sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#)"
            qryout = "SELECT SUM(transferoutdetail.quantity * transferoutdetail.rate - transferoutdetail.discount) AS Amt " & _
                "FROM (transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                "WHERE (transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#)"
            ' Each source gives a one-row sum, and the outer SUM adds them. With both sources,
            ' sale 1000 and transferout 500 give Amt 1500.
            If tblfrom = 1 Then
                strsql = "Select sum(Amt) as Amt from (" & qrySale & ")"
            ElseIf tblfrom = 2 Then
                strsql = "Select sum(Amt) as Amt from (" & qryout & ")"
            Else
                strsql = "Select sum(Amt) as Amt from (" & qrySale & " UNION ALL " & qryout & ")"
            End If
            ' Each query gets a fresh recordset object.
            rs = Nothing
            rs = New ADODB.Recordset
            ' A static cursor gives a real RecordCount. An aggregate with no GROUP BY still
            ' returns one row when nothing matches, and Amt is Null in that row.
            rs.Open((strsql), con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rs.RecordCount > 0 Then
                ' When Amt is Null the assignment fails and is skipped, so TSale keeps its
                ' starting 0. The credit total below tests for DBNull explicitly instead.
                TSale = rs("amt").Value
            Else
                TSale = 0
            End If
            ' State 1 means open. The recordset is closed before the reference is dropped.
            If Not IsNothing(rs) Then
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            ' Outstanding is taken from invoice headers as gross - paid per invoice, not from
            ' detail lines.
            qrySale = "select sum(gross-paid) as out from sale where invdate between #" & _
                Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
            qryout = "select sum(gross-paid) as out from transferout where invdate between #" & _
                Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
            strsql = ""
            If tblfrom = 1 Then
                strsql = "Select sum(out) as out from (" & qrySale & ")"
            ElseIf tblfrom = 2 Then
                strsql = "Select sum(out) as out from (" & qryout & ")"
            Else
                strsql = "Select sum(out) as out from (" & qrySale & " UNION ALL " & qryout & ")"
            End If
            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open((strsql), con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rs.RecordCount > 0 Then
                GetOut = rs("out").Value
            Else
                GetOut = 0
            End If
            If Not IsNothing(rs) Then
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            qrySale = "" : qryout = "" : strsql = ""
            ' Returns are tied to sale invoices through salesreturndetail.creditno = sale.invno.
            ' They are filtered by the original invoice's date, not by a return date.
            qrySale = "Select sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) as Credit from " & _
                "sale inner join salesreturndetail on sale.invno=salesreturndetail.creditno" & _
                " where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
                "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
            qryout = "Select sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) as Credit from " & _
               "transferout inner join toutreturndetail on transferout.invno=toutreturndetail.creditno" & _
               " where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
               "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
            Dim qrycredit1 As String
            Dim qrySale1 As String
            ' Credit notes are filtered by their own creditdate. They are part of the credit total
            ' whatever tblfrom is.
            qrycredit1 = "Select sum(creditdetail.amount+creditdetail.taxamount-creditdetail.discount) as Credit from " & _
                "credit inner join creditdetail on credit.creditno=creditdetail.creditno" & _
                " where credit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & _
                "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
            If tblfrom = 1 Then
                strsql = "Select sum(credit) as credit from (" & qrySale & " union all " & qrycredit1 & ")"
            ElseIf tblfrom = 2 Then
                strsql = "Select sum(credit) as credit from (" & qryout & " union all " & qrycredit1 & ")"
            Else
                strsql = "Select sum(credit) as credit from (" & qrySale & " union all " & qryout & _
                    " union all " & qrycredit1 & ")"
            End If
            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open((strsql), con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rs.RecordCount > 0 Then
                ' A Null sum becomes 0 here, so the percentage columns never divide by an
                ' undefined credit total.
                GetCredit = IIf(IsDBNull(rs("credit").Value) = False, rs("credit").Value, 0)
            Else
                GetCredit = 0
            End If
            ' With Rows at 4, Rows - 1 is row 3, the row left for Total Sales when the overall
            ' block was laid out.
            .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.col = 0
            .MSHFlexGrid1.cellfontbold = True
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = "Total Sales : "
            .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.col = 1
            .MSHFlexGrid1.cellfontbold = True
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 1) = Format(TSale, "#0.00")
            ' Each further total first adds a row, so Outstanding lands on row 4 and Credit on row
            ' 5.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.col = 0
            .MSHFlexGrid1.cellfontbold = True
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = "Total Outstanding : "
            .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.col = 1
            .MSHFlexGrid1.cellfontbold = True
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 1) = Format(GetOut, "#0.00")
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.col = 0
            .MSHFlexGrid1.cellfontbold = True
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = "Total Credit : "
            .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.col = 1
            .MSHFlexGrid1.cellfontbold = True
            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 1) = Format(GetCredit, "#0.00")
            ' The credit recordset stays open until the three totals are written, and is closed
            ' only here.
            If Not IsNothing(rs) Then
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            'Company Details
            qrySale = "select party.pname,sum(saledetail.quantity*saledetail.rate-saledetail.discount) as SAmt,0 as GrossAmt," & _
                "0 as gross,0 as paid,0 as RestAmt,0 as ItemAmt,0 as SaleContri,0 as TotalOut,0 as Invno,0 as CreditAmt" & _
                " from ((sale left join saledetail on sale.invno=saledetail.invno)" & _
                " left join product on saledetail.pno1=[product].[pno1]) left join party on [product].[company]=party.pcode" & _
                " where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
                "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                " group by party.pname union all " & _
                " SELECT party.pname,0 as SAmt, " & _
                " (sale.total + sale.prodwisetax - sale.prodwisediscount) AS GrossAmt, sale.gross, sale.paid, " & _
                " sale.gross - sale.paid AS RestAmt, sum(((saledetail.quantity * saledetail.rate) - saledetail.discount) + saledetail.tax) AS ItemAmt," & _
                " iif(grossAmt>0,Itemamt * 100 / grossAmt,0) AS SaleContri, RestAmt*SaleContri/100 as TotalOut, " & _
                " sale.invno,0 as CreditAmt " & _
                " FROM ((product LEFT JOIN party ON [product].[company] = party.pcode) RIGHT JOIN" & _
                " saledetail ON [product].[pno1] = saledetail.pno1) RIGHT JOIN sale ON saledetail.invno = sale.invno" & _
                " where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
                "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, sale.invno, sale.paid,sale.gross,sale.total, sale.prodwisetax ,sale.prodwisediscount"
            ' The sale query above and this one union two kinds of row with the same eleven
            ' columns. The first kind gives each company's summed line amount as SAmt, with the
            ' other columns 0. The second kind, per invoice and company, spreads the unpaid
            ' balance by the company's share of the invoice: SaleContri = ItemAmt*100/GrossAmt and
            ' TotalOut = RestAmt*SaleContri/100. For example, GrossAmt 1000, ItemAmt 250, gross
            ' 1000 and paid 600 give SaleContri 25 and TotalOut 100.
            qryout = "select party.pname,sum(transferoutdetail.quantity*transferoutdetail.rate-transferoutdetail.discount) as SAmt,0 as GrossAmt," & _
               "0 as gross,0 as paid,0 as RestAmt,0 as ItemAmt,0 as SaleContri,0 as TotalOut,0 as Invno,0 as CreditAmt" & _
               " from ((transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno)" & _
               " left join product on transferoutdetail.pno1=[product].[pno1]) left join party on [product].[company]=party.pcode" & _
               " where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
               "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
               " group by party.pname union all " & _
               " SELECT party.pname, 0 as SAmt, " & _
               " transferout.total + transferout.prodwisetax - transferout.prodwisediscount AS GrossAmt, transferout.gross, transferout.paid, " & _
               " transferout.gross - transferout.paid AS RestAmt, sum(((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) + transferoutdetail.tax) AS ItemAmt," & _
               " iif(grossAmt>0,Itemamt * 100 / grossAmt,0) AS SaleContri, RestAmt*SaleContri/100 as TotalOut, " & _
               " transferout.invno,0 as CreditAmt " & _
               " FROM ((product LEFT JOIN party ON [product].[company] = party.pcode) RIGHT JOIN" & _
               " transferoutdetail ON [product].[pno1] = transferoutdetail.pno1) RIGHT JOIN transferout ON transferoutdetail.invno = transferout.invno" & _
               " where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
               "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, transferout.invno, transferout.paid,transferout.gross,transferout.total, transferout.prodwisetax ,transferout.prodwisediscount"
            ' This query takes returns against sale invoices in the range, grouped by the company
            ' of each returned product. Every column except CreditAmt is 0, so it adds only credit
            ' in the outer sum.
            qrycredit1 = "SELECT party.pname,0 as SAmt, 0 as grossAmt,0 as gross,0 as paid, 0 as restamt,0 as ItemAmt,0 as SaleContri,0 as TotalOut, 'SR' as invno," & _
                "format(sum((salesreturndetail.amount-salesreturndetail.discount)+salesreturndetail.taxamount),'#0.00') AS CreditAmt " & _
                " FROM ((sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) INNER JOIN product ON salesreturndetail.pno1 =" & _
                " [product].[pno1]) INNER JOIN party ON [product].[company] = party.pcode where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
               "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname"
            ' The same return grouping is applied here to transferout invoices through
            ' toutreturndetail.
            qrySale1 = "SELECT party.pname,0 as SAmt, 0 as grossAmt,0 as gross,0 as paid, 0 as restamt,0 as ItemAmt,0 as SaleContri,0 as TotalOut, 'SR' as invno," & _
                " format(sum((toutreturndetail.amount-toutreturndetail.discount)+toutreturndetail.taxamount),'#0.00') AS CreditAmt " & _
                " FROM ((transferout INNER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) INNER JOIN product ON toutreturndetail.pno1 =" & _
                " [product].[pno1]) INNER JOIN party ON [product].[company] = party.pcode where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
               "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname"
            ' This query groups credit notes by product company using their own creditdate, and is
            ' included for every tblfrom value.
            qrycredit = "SELECT party.pname,0 as SAmt, 0 as grossAmt,0 as gross,0 as paid, 0 as restamt,0 as ItemAmt,0 as SaleContri,0 as TotalOut, 'SR' as invno," & _
                " format(sum((creditdetail.amount-creditdetail.discount)+creditdetail.taxamount),'#0.00') as CreditAmt FROM" & _
                " ((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN product ON creditdetail.pno1" & _
                " = [product].[pno1]) INNER JOIN party ON [product].[company] = party.pcode" & _
                " where credit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & _
               "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname"
            strsql = ""
            ' The outer GROUP BY pname merges a company's sales, outstanding and credit parts into
            ' one row. Parts whose company has no matching party fall together into a single Null
            ' pname row.
            If tblfrom = 1 Then
                strsql = "select pname,sum(SAmt) as SAmt,sum(grossAmt) as SaleAmt,sum(TotalOut) as OutStanding, Sum(CreditAmt) as CreditAmt from (" & qrySale & _
                    " Union all " & qrycredit1 & " union all " & qrycredit & ") group by pname"
            ElseIf tblfrom = 2 Then
                strsql = "select pname,sum(SAmt) as SAmt,sum(grossAmt) as SaleAmt,sum(TotalOut) as OutStanding, Sum(CreditAmt) as CreditAmt from (" & qryout & _
                    " Union all " & qrySale1 & " union all " & qrycredit & ") group by pname"
            Else
                strsql = "select pname,sum(SAmt) as SAmt,sum(grossAmt) as SaleAmt,sum(TotalOut) as OutStanding, Sum(CreditAmt) as CreditAmt from (" & qrySale & _
                    " Union all " & qryout & " union all " & qrycredit1 & " union all " & qrySale1 & " union all " & qrycredit & ") group by pname"
            End If
            rs = Nothing : rs = New ADODB.Recordset
            rs.Open((strsql), con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' The COMPANY DETAILS heading is written only when at least one company row came back.
            If rs.RecordCount > 0 Then
                ' Adding two rows leaves one blank spacer row before the heading.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = "COMPANY DETAILS"
                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.CellFontBold = True
                While Not rs.EOF
                    ' AbsolutePosition starts at 1, so the progress window is opened only for the
                    ' first company row. Each later row checks pmsProcessStatus, and a True result
                    ' closes the recordset and the connection, then ends the method at once, before
                    ' the label text and the log entry below.
                    IUpperLimit = rs.AbsolutePosition
                    IProcessCounter = IUpperLimit
                    ProcessTitle = "Contribution Report Company SalesMan" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(IProcessCounter) = 1 Then
                        IProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", ProcessTitle)
                    Else
                        If pmsProcessStatus(IProcessNo, "") Then
                            rs.Close()
                            con.Close()
                            Exit Sub
                        End If
                    End If
                    ProcessText = "Gathering Information....."
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    ' A Null company name leaves column 0 blank but still fills the amount
                    ' columns.
                    If IsDBNull(rs("pname").Value) = False Then
                        .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = rs("pname").Value
                    End If
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 2) = Format(rs("sAmt").Value, "#0.00")
                    ' The share of total sales is SAmt*100/TSale. SAmt 250 against TSale 1000
                    ' shows 25.00, and a TSale of 0 shows 0.00.
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 3) = Format(IIf(TSale <> 0, (rs("SAmt").Value * 100) / TSale, 0), "#0.00")
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 4) = Format(rs("OutStanding").Value, "#0.00")
                    ' This percentage is formatted as a whole number, unlike the other two
                    ' percentages. A share of 33.33 shows as 33.
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 5) = Format(IIf(GetOut <> 0, (rs("OutStanding").Value * 100) / GetOut, 0), "#0")
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 6) = Format(rs("CreditAmt").Value, "#0.00")
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 7) = Format(IIf(GetCredit <> 0, (rs("CreditAmt").Value * 100) / GetCredit, 0), "#0.00")
                    rs.MoveNext()
                End While
            End If
            If Not IsNothing(rs) Then
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            'salesman wise
            qrySale = ""
            qryout = ""
            qrycredit = ""
            qrycredit1 = ""
            qrySale1 = ""
            strsql = ""
            ' Here the name comes from the invoice's salespersonno instead of the product's
            ' company. iif turns a missing party into 'BLANK', so unassigned invoices group under
            ' one row. TotSale comes from detail lines, and Out sums gross - paid over whole
            ' invoices with no sharing by company.
            qrySale = "Select iif(party.pname IS NULL, 'BLANK', party.pname) AS pname,sum((saledetail.quantity*saledetail.rate)-saledetail.discount) as TotSale,0 as out,0 as credit" & _
                " from (sale inner join saledetail on sale.invno=saledetail.invno) left join party" & _
                " on sale.salespersonno=party.pcode where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
"# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " group by party.pname Union all  SELECT iif(party.pname IS NULL, 'BLANK', party.pname) AS pname, 0 AS TotSale, " & _
                 "SUM(sale.gross - sale.paid) AS Out, 0 AS Credit  " & _
                 "FROM (sale LEFT OUTER JOIN party ON sale.salespersonno = party.pcode) where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
"# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname"
            ' This is the same two-part shape as the sale query, applied to transferout invoices
            ' and their salesperson.
            qryout = "Select iif(party.pname IS NULL, 'BLANK', party.pname) AS pname,sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) as TotSale,0 as out,0 as credit" & _
                " from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) left join party" & _
                " on transferout.salespersonno=party.pcode where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
"# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                " group by party.pname Union all SELECT iif(party.pname IS NULL, 'BLANK', party.pname) AS pname, 0 AS TotSale, SUM(transferout.gross - transferout.paid) AS Out, 0 AS Credit " & _
            " FROM (transferout LEFT OUTER JOIN party ON transferout.salespersonno = party.pcode) where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
            "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname"
            ' Credit notes per salesman use the header CREDIT.gross, whereas the overall credit
            ' total sums creditdetail lines.
            qrycredit = "SELECT iif(party.pname IS NULL, 'BLANK', party.pname) AS pname, 0 AS TotSale, 0 AS Out, SUM(CREDIT.gross) AS Credit " & _
                        " FROM (CREDIT LEFT OUTER JOIN party ON CREDIT.salespersonno = party.pcode) where CREDIT.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & _
            "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname"
            ' Returns against sale invoices are grouped by the salesperson of the original
            ' invoice.
            qrycredit1 = "select iif(party.pname IS NULL, 'BLANK', party.pname) AS pname, 0 AS TotSale, 0 as Out, SUM(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS Credit" & _
                " from (sale inner join salesreturndetail on sale.invno=salesreturndetail.creditno) left join party" & _
                " on sale.salespersonno=party.pcode where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
                "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by party.pname"
            qrySale1 = "select iif(party.pname IS NULL, 'BLANK', party.pname) AS pname, 0 AS TotSale, 0 as Out, SUM(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS Credit" & _
            " from (transferout inner join toutreturndetail on transferout.invno=toutreturndetail.creditno) left join party" & _
            " on transferout.salespersonno=party.pcode where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & _
            "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by party.pname"
            ' As with the company query, credit notes (qrycredit) join every variant. The return
            ' parts follow the chosen sources.
            If tblfrom = 1 Then
                strsql = " select pname,sum(TotSale) as TotSale, sum(out) as Out,sum(Credit) as Credit from (" & qrySale & " union all " & qrycredit & " union all " & qrycredit1 & ") group by pname"
            ElseIf tblfrom = 2 Then
                strsql = " select pname,sum(TotSale) as TotSale, sum(out) as Out,sum(Credit) as Credit from (" & qryout & " union all " & qrycredit & " union all " & qrySale1 & ") group by pname"
            Else
                strsql = " select pname,sum(TotSale) as TotSale, sum(out) as Out,sum(Credit) as Credit from (" & qrySale & " union all " & qryout & " union all " & qrycredit & " union all " & qrycredit1 & " union all " & qrySale1 & ") group by pname"
            End If
            rs = Nothing : rs = New ADODB.Recordset
            rs.Open((strsql), con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' The SALESMAN DETAILS heading comes after another blank spacer row, and only when
            ' there are rows to show.
            If rs.RecordCount > 0 Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = "SALESMAN DETAILS"
                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.CellFontBold = True
                While Not rs.EOF
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    ' pname cannot be Null here because the queries map a missing name to 'BLANK'.
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = rs("pname").Value
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 2) = Format(rs("TotSale").Value, "#0.00")
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 3) = Format(IIf(TSale <> 0, (rs("TotSale").Value * 100) / TSale, 0), "#0.00")
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 4) = Format(rs("Out").Value, "#0.00")
                    ' Out*100/GetOut is again shown as a whole number.
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 5) = Format(IIf(GetOut <> 0, (rs("Out").Value * 100) / GetOut, 0), "#0")
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 6) = Format(rs("Credit").Value, "#0.00")
                    .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 7) = Format(IIf(GetCredit <> 0, (rs("Credit").Value * 100) / GetCredit, 0), "#0.00")
                    rs.MoveNext()
                End While
            End If
            If Not IsNothing(rs) Then
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            ' The current cell goes back to row 2, the OVERALL DETAILS heading, and one empty row
            ' is added at the end of the grid.
            .MSHFlexGrid1.Row = 2 : .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
        End With
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = strreport
        ' The log gets the form title and at most the first 200 characters of the caption.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
        ' IProcessNo is still 0 here when the company query returned no rows, because the progress
        ' window is opened only inside that loop.
        pmsCloseProcess(IProcessNo)
        con.Close()
        rs = Nothing
        ' Dropping rs removes only this reference. The forced collection lets the runtime reclaim
        ' the wrappers of the ADO objects created above.
        GC.Collect()
    End Sub

End Class
