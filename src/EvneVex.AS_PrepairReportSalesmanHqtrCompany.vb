' Builds a daily salesman-by-headquarter summary grid with one amount column per selected company,
' taken from sales, transfer-outs or both within a date range. One ADO connection feeds three
' recordsets. The company list sets the grid columns, and the salesman list sets the order of the
' row blocks. The aggregated amount query is pivoted into a DataTable with one row per date,
' salesman and district. The grid is then filled salesman by salesman, with per-salesman and grand
' totals kept in two dictionaries keyed by company name.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Partial Public Class EvneVex
    Public Sub AS_PrepairReportSalesmanHqtrCompany(ByVal myform As Object, ByVal constring As String,
                ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal SaleManCode As String, ByVal tblfrom As Long, ByVal loginoperator As String, ByVal P_TCOMP As String, ByVal hqtr As Integer)

        ' From here on, any failing statement is skipped and execution continues; only the amount
        ' query's Open is checked explicitly through Err.
        On Error Resume Next
        Dim pmm As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim rs1 As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim rs3 As ADODB.Recordset


        ' One connection serves all three recordsets and is closed at the end of the method.
        cn.Open(constring)

        ' Rebuilds the label font with the same name and size but bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)

        Dim strr As String
        Dim strc As String

        Dim fff As String = "Daily-SalesMan-HQtr-Company (Company and HeadQuater Selection)"

        myform.Text = "|| Daily-Salesman-Hqtr-Company Summary (Company and HeadQuater Selection)||"

        ' tblfrom 1 selects the Sale tables, 2 selects the transferout tables, and any other value
        ' combines both; the same branching picks the SQL further down.
        If tblfrom = 1 Then
            fff = fff & " [Sale] "
        ElseIf tblfrom = 2 Then
            fff = fff & " [Tout]"
        Else
            fff = fff & " [Sale / Tout] "
        End If

        fff = fff & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Label3.Text = fff

        rs1 = New ADODB.Recordset
        rs2 = New ADODB.Recordset
        rs3 = New ADODB.Recordset

        Dim fg As String = ""
        Dim ghj As String = ""


        ' P_TCOMP is pasted into IN (...), so it must already be a comma-separated list of company
        ' codes in SQL form, for example "12,15". DISTINCT keeps each company name once, which the
        ' later dictionary Add relies on.
        ghj = "Select Distinct Party.Pname From Product INNER JOIN Party On Product.Company = Party.Pcode" & _
        " WHERE Party.Pcode in (" & P_TCOMP & ")" & _
        " Order By Party.Pname"

        rs3 = Nothing
        rs3 = New ADODB.Recordset
        rs3.Open(ghj, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim fff1 As String = ""

        ' State 1 means the recordset is open; the static cursor makes RecordCount usable for this
        ' check.
        If rs3.State = 1 AndAlso rs3.RecordCount <> 0 Then
            Do While Not rs3.EOF

                If fg = "" Then

                    fg = "'" & rs3.Fields("Pname").Value.ToString.Replace(".", "_") & "'"
                    ' fff1 collects the raw names joined by commas, in name order, and later
                    ' becomes the list of company columns.
                    fff1 = rs3.Fields("Pname").Value
                Else

                    fg = fg & ",'" & rs3.Fields("Pname").Value & "'"
                    fff1 = fff1 & "," & rs3.Fields("Pname").Value & ""

                End If

                rs3.MoveNext()

            Loop

        End If


        With myform.MSHFlexGrid1
            ' Setting Rows to 0 clears the grid, then a single header row is added; columns 0 and
            ' 1 hold the date/salesman and headquarter text.
            .Rows = 0
            .Rows = .Rows + 1
            .Cols = 2
            .TextMatrix(.Rows - 1, 0) = "DATE / SALESMAN"
            .ColWidth(0) = 2800
            .ColAlignment(0) = 1
            .ColAlignmentFixed(0) = 1

            .TextMatrix(.Rows - 1, 1) = "HQtr NAME"
            .ColWidth(1) = 1500
            .ColAlignment(1) = 1
            .ColAlignmentFixed(1) = 1
            Dim compNames() As String

            ' If no company matched, fff1 is empty and Split returns one empty string, which gives
            ' a single blank company column.
            compNames = Split(fff1, ",")
            .Cols = 2 + compNames.Length

            ' Company columns start at index 2, after the two label columns.
            Dim CNT As Short = 2
            Dim chwi As Integer = 0
            Dim nam As String

            Dim d As String = ""
            Dim dictsaleAmount As New Dictionary(Of String, Double)()
            For Each itm As String In compNames
                d = itm.Replace("'", "")
                .TextMatrix(.Rows - 1, CNT) = d
                ' The width is about 180 twips per character, clamped to 1900–3000. For example, 3
                ' characters gives 540, raised to 1900; 12 characters gives 2160; 20 characters
                ' gives 3600, cut to 3000.
                chwi = d.Length * 180
                nam = itm

                ' Per-salesman running totals start at zero for every company column.
                dictsaleAmount.Add(nam, 0)
                If (chwi < 1900) Then
                    chwi = 1900

                End If

                If (chwi > 3000) Then
                    chwi = 3000

                End If

                .ColWidth(CNT) = chwi
                .ColAlignment(CNT) = 7
                .ColAlignmentFixed(CNT) = 7
                CNT = CNT + 1

            Next
            ' Copies the same zero-valued keys for the grand total; unlike the per-salesman
            ' totals, this one is never reset.
            Dim TotalsaleAmount As New Dictionary(Of String, Double)(dictsaleAmount)

            ' The union adds a fixed 'BLANK' salesman with pcode 0, matching the amount queries
            ' that map a missing salesman to name 'BLANK' and code 0. For example, SaleManCode
            ' "0,45" yields BLANK plus party 45, provided it has accounttype 30.
            strc = "select pname, pcode from (select distinct 'BLANK' AS PNAME, 0 as pcode from party union select pname,pcode from party where accounttype=30) as a" &
                         " WHERE a.pcode in (" & SaleManCode & ")" & _
            " order by pname"

            rs2 = Nothing
            rs2 = New ADODB.Recordset
            rs2.Open(strc, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            Dim strWhr As String = ""


            ' hqtr 0 means no headquarter filter. Otherwise the district condition is joined by
            ' And in front of the salesman condition in every WHERE clause below.
            If (hqtr) = 0 Then
                strWhr = ""
            Else
                strWhr = "district.districtno = " & hqtr & " And"
            End If


            If tblfrom = 1 Then

                ' Uses Access-style #MM/dd/yyyy# date literals and iif. The line amount is
                ' quantity*rate - discount + tax; for example, 10*5 - 3 + 2 = 49. Results are
                ' summed per date, salesman, salesman code, district and company.
                strr = " SELECT sale.invdate, iif(salesman.pname is null or salesman.pname = '','BLANK',salesman.pname) AS Salesman," & _
                             " iif(len(trim(salesman.pcode))>0,salesman.pcode,0) as salesmanpcode,district.districtname,Sum((SaleDetail.quantity*SaleDetail.rate)" & _
                             " - SaleDetail.discount + SaleDetail.tax) AS Amount,company.pname as company " & _
                             " FROM (((((((Select * from Sale where invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#)" & _
                             " As sale LEFT JOIN SaleDetail On sale.invno = SaleDetail.invno)" & _
                             "  LEFT JOIN party As salesman On salesman.pcode = sale.salespersonno)" & _
                             " LEFT JOIN product On product.pno1 = SaleDetail.pno1)" & _
                             "  LEFT JOIN party As company On company.pcode = product.company)" & _
                             " left join party On party.pcode=sale.pcode)" & _
                             "  left join district On district.districtno = party." & _
                             "partydistrict) where " & strWhr & " iif(len(trim(salesman.pcode))>0,salesman.pcode,0) In (" & SaleManCode & ") " & _
                             " GROUP BY sale.invdate,salesman.pname,district.districtname,iif(len(trim(salesman.pcode))>0,salesman.pcode,0),company.pname  "

            ElseIf tblfrom = 2 Then

                strr = " SELECT transferout.invdate, iif(salesman.pname is null or salesman.pname = '','BLANK',salesman.pname) AS Salesman," & _
                             " iif(len(trim(salesman.pcode))>0,salesman.pcode,0) as salesmanpcode,district.districtname," & _
                             "  Sum((transferoutdetail.quantity*transferoutdetail.rate) - transferoutdetail.discount + transferoutdetail.tax)" & _
                             " AS Amount, company.pname as company " & _
                             " FROM (((((((Select * from transferout where invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#)" & _
                             " As transferout LEFT JOIN transferoutdetail On transferout.invno = transferoutdetail.invno)" & _
                             "  LEFT JOIN party As salesman On salesman.pcode = transferout.salespersonno)" & _
                             " LEFT JOIN product On product.pno1 = transferoutdetail.pno1)" & _
                             "  LEFT JOIN party As company On company.pcode = product.company)" & _
                             " left join party On party.pcode=transferout.pcode)" & _
                             "  left join district On district.districtno = party." & _
                             "partydistrict) where " & strWhr & " iif(len(trim(salesman.pcode))>0,salesman.pcode,0) In (" & SaleManCode & ") " & _
                             " GROUP BY transferout.invdate,salesman.pname,district.districtname,iif(len(trim(salesman.pcode))>0,salesman.pcode,0),company.pname  "

            Else

                ' Unions raw line amounts from Sale and transferout, then sums them in the outer
                ' query per date, salesman, district and company. The outer query drops the
                ' salesman code column.
                strr = "select a.invdate,a.Salesman,a.districtname,sum(a.Amount_) as Amount,a.compname as company" &
                     " from(SELECT sale.invdate,  iif(salesman.pname is null or salesman.pname = '','BLANK',salesman.pname) AS Salesman," & _
                             " iif(len(trim(salesman.pcode))>0,salesman.pcode,0) as salesmanpcode," & _
                             " district.districtname,company.pname as compname," & _
                             "((SaleDetail.quantity*SaleDetail.rate) - SaleDetail.discount + SaleDetail.tax) AS Amount_" & _
                             "  FROM (((((((Select * from Sale where invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#)" & _
                             " As sale LEFT JOIN SaleDetail On sale.invno = SaleDetail.invno)" & _
                             "  LEFT JOIN party As salesman On salesman.pcode = sale.salespersonno)" & _
                             " LEFT JOIN product On product.pno1 = SaleDetail.pno1)" & _
                             "   LEFT JOIN party As company On company.pcode = product.company)" & _
                             " left join party On party.pcode=sale.pcode)" & _
                             "   left join district On district.districtno = party." & _
                             "partydistrict) where " & strWhr & " iif(len(trim(salesman.pcode))>0,salesman.pcode,0) In (" & SaleManCode & ") " & _
                             " union all " & _
                             " SELECT transferout.invdate," & _
                             " iif(salesman.pname is null or salesman.pname = '','BLANK',salesman.pname) AS Salesman," & _
                             "  iif(len(trim(salesman.pcode))>0,salesman.pcode,0) as salesmanpcode,district.districtname,company.pname as compname," & _
                             " ((transferoutdetail.quantity*transferoutdetail.rate) - transferoutdetail.discount + transferoutdetail.tax) AS Amount_" & _
                             "  FROM (((((((Select * from transferout where invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#)" & _
                             " As transferout" & _
                             "  LEFT JOIN transferoutdetail On transferout.invno = transferoutdetail.invno)" & _
                             "  LEFT JOIN party As salesman On salesman.pcode = transferout.salespersonno)" & _
                             " LEFT JOIN product On product.pno1 = transferoutdetail.pno1)" & _
                             "  LEFT JOIN party As company On company.pcode = product.company)" & _
                             " left join party On party.pcode=transferout.pcode)" & _
                             " left join district On district.districtno = party." & _
                             "partydistrict) where " & strWhr & " IIf(Len(Trim(salesman.pcode)) > 0, salesman.pcode, 0) In (" & SaleManCode & ")" & _
                             " ) As a " & _
                             " group by a.invdate,a.Salesman,a.districtname,a.compname "

            End If
            rs1 = Nothing
            rs1 = New ADODB.Recordset
            ' The error is cleared first so the check below reflects only this Open. On failure,
            ' the message is shown and the method exits after closing the connection.
            Err.Clear()
            rs1.Open(strr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Err.Number <> 0 Then
                MsgBox(Err.Description)
                If cn.State = 1 Then cn.Close()
                Exit Sub
            End If
            ' The three text columns identify a row; one Double column per company found in the
            ' data is added next.
            Dim saleTable As New DataTable()
            saleTable.Columns.Add("invdate", GetType(String))
            saleTable.Columns.Add("Salesman", GetType(String))
            saleTable.Columns.Add("district", GetType(String))


            Dim coldic As New HashSet(Of String)

            ' First pass: collects the distinct company names in the result so the DataTable can
            ' get one column per company.
            rs1.MoveFirst()
            Do While rs1.State = 1 AndAlso Not rs1.EOF
                If Not coldic.Contains(rs1.Fields("company").Value.ToString()) Then
                    coldic.Add(rs1.Fields("company").Value.ToString)
                End If
                rs1.MoveNext()
            Loop


            For Each itm As String In coldic
                ' The Contains check skips a name that is already a column.
                If Not saleTable.Columns.Contains(itm) Then
                    saleTable.Columns.Add(itm, GetType(Double))
                End If
            Next

            Dim dicRows As New Dictionary(Of String, DataRow)
            rs1.MoveFirst()
            Do While rs1.State = 1 AndAlso Not rs1.EOF
                ' Rows are grouped by the day text in dd/MM/yy, not by the raw date value.
                Dim dateval As String = Format(rs1.Fields("invdate").Value, "dd/MM/yy")
                ' Pivot key. For example, (RAM, NORTH, CompA, 100) and (RAM, NORTH, CompB, 50) on
                ' the same day become one DataRow with CompA=100 and CompB=50. Repeated keys add
                ' into the same cell.
                Dim key As String = dateval & "|" + rs1.Fields("salesman").Value.ToString() & "|" + rs1.Fields("districtname").Value.ToString()
                If Not dicRows.ContainsKey(key) Then
                    Dim rowDataObj As DataRow = saleTable.NewRow()
                    rowDataObj("invdate") = dateval
                    rowDataObj("Salesman") = rs1.Fields("salesman").Value
                    rowDataObj("district") = rs1.Fields("districtname").Value
                    saleTable.Rows.Add(rowDataObj)
                    dicRows(key) = rowDataObj
                End If
                'update amount

                Dim colname As String = rs1.Fields("company").Value.ToString()
                ' Val of the text gives 0 for a null amount, which converts to an empty string.
                Dim x As Object = Val(rs1.Fields("amount").Value.ToString())

                ' Lines without a company name, such as detail rows with no matching product, are
                ' not added to any column.
                If Not colname.Trim() = "" Then
                    ' A new DataRow starts with DBNull in each company column, so the first amount
                    ' is added to 0.
                    dicRows(key)(colname) = CDbl(IIf(IsDBNull(dicRows(key)(colname)), 0, dicRows(key)(colname))) + CDbl(x)
                End If
                rs1.MoveNext()
            Loop



            ' The salesman list, not the amount data, decides which blocks appear and in what
            ' order. A salesman with no rows still gets a header and a zero total row.
            If rs2.State = 1 AndAlso rs2.RecordCount > 0 Then


                Do While rs2.EOF = False

                    Dim classfication_date As String = rs2.Fields("pname").Value & " (SALESMAN)"

                    ' Adds a blank spacer row plus the salesman header row, shown in bold on
                    ' yellow.
                    .Rows = .Rows + 2
                    .TextMatrix(.Rows - 1, 0) = classfication_date
                    .row = .Rows - 1
                    .Col = 0
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow


                    Dim cnt1 As Integer = 0

                    If saleTable.Rows.Count > 0 Then

                        ' Single quotes in the name are doubled as the DataTable filter syntax
                        ' requires.
                        Dim rowsOfName() As DataRow = saleTable.Select("Salesman = '" & rs2.Fields("pname").Value.ToString().Replace("'", "''") & "'")


                        For Each rowData As DataRow In rowsOfName

                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 0) = rowData("invdate")

                            Dim dstname As String = IIf(IsDBNull(rowData("district")), "", rowData("district"))
                            .TextMatrix(.Rows - 1, 1) = dstname


                            CNT = 2
                            Dim quan As Double = 0


                            For Each itm As String In compNames
                                d = itm
                                ' A company from the selected list may have no activity in the
                                ' date range, and so no DataTable column; it then shows 0.
                                If saleTable.Columns.Contains(d) Then
                                    quan = IIf(IsDBNull(rowData(d)), 0, rowData(d))
                                Else
                                    quan = 0
                                End If


                                ' Two decimals with at least one integer digit: 1234.5 becomes
                                ' "1234.50" and 0 becomes "0.00".
                                .TextMatrix(.Rows - 1, CNT) = Format(quan, "###############0.00")

                                If dictsaleAmount.ContainsKey(d) Then
                                    ' The rounded, displayed value is what gets added, so the
                                    ' totals equal the sum of the shown cells.
                                    dictsaleAmount(d) = dictsaleAmount(d) + Val(Format(quan, "###############0.00"))
                                End If
                                If TotalsaleAmount.ContainsKey(d) Then
                                    TotalsaleAmount(d) = TotalsaleAmount(d) + Val(Format(quan, "###############0.00"))
                                End If
                                CNT = CNT + 1
                            Next

                            cnt1 = cnt1 + 1
                        Next


                    End If


                    CNT = 2
                    .Rows = .Rows + 1
                    ' cnt1 is the number of date rows printed for this salesman.
                    .TextMatrix(.Rows - 1, 0) = "SM TOTAL :" & cnt1

                    .row = .Rows - 1
                    .Col = 0
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow

                    For Each itm As String In compNames
                        d = itm
                        .TextMatrix(.Rows - 1, CNT) = Format(dictsaleAmount(d), "###############0.00")
                        .row = .Rows - 1
                        .Col = CNT
                        .CellFontBold = True
                        .CellBackColor = Color.Yellow
                        ' Resetting after printing lets the next salesman start from zero, while
                        ' TotalsaleAmount keeps accumulating.
                        dictsaleAmount(d) = 0
                        CNT = CNT + 1
                    Next

                    rs2.MoveNext()
                Loop
                CNT = 2

                ' The grand total row sums every salesman block and is written only when the
                ' salesman list returned rows.
                .Rows = .Rows + 1
                .TextMatrix(.Rows - 1, 0) = "GRAND TOTAL"

                .row = .Rows - 1
                .Col = 0
                .CellFontBold = True
                .CellBackColor = Color.Yellow


                For Each itm As String In compNames
                    d = itm
                    .TextMatrix(.Rows - 1, CNT) = Format(TotalsaleAmount(d), "###############0.00")
                    .row = .Rows - 1
                    .Col = CNT
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                    CNT = CNT + 1
                Next
            End If
            ' Adds a trailing blank row so there is at least one row below the header, then makes
            ' row 0 the fixed header.
            .Rows = .Rows + 1
            .FixedRows = 1
            .Col = 1
        End With
        rs1.Close()
        rs2.Close()
        rs3.Close()
        cn.Close()
    End Sub

End Class
