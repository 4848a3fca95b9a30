' Fills myform.MSHFlexGrid1 with a sales comparison across several financial years by running one
' query per connection in M_Con, whose periods come from the index-aligned M_ConCdt1 and M_ConCdt2
' arrays. The header is built first, either as one quantity/amount column pair per calendar month
' (P_Rt2 above zero) or as one pair per connection, and each query row is then added into the
' column whose header text matches its Smonth value. Two hidden key columns at the right end hold
' the group key and the group-plus-name key; the grid is sorted on them, same-named rows are
' merged, a grand total is appended, and group headings with subtotals are inserted. The order of
' these steps matters: headers are matched as plain text before the (Q) suffix is added, and the
' hidden columns must stay in place until the final column trim.
Partial Public Class EvneVex
    Public Sub SK_MultipleYearSaleReportHqrParty_090210(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal groupnme As Object, ByVal spnme As Object, ByVal M_Con() As ADODB.Connection, ByVal M_ConCdt1() As Date, ByVal M_ConCdt2() As Date, ByVal P_THQR As Object, ByVal P_RTYPE As Integer, ByVal P_Rt1 As Integer, ByVal P_Rt2 As Integer, ByVal P_Rt3 As Integer, ByVal P_Rt44 As Integer, ByVal P_Rt55 As Integer, ByVal P_Rt11 As Integer, ByVal P_Rt33 As Integer, ByVal P_NarrationP1 As Object, ByVal P_NarrationP As Object, ByVal loginoperator As String)
        ' Each failing statement is skipped rather than raised, so the routine always runs on to
        ' the end and the caller never sees an error, even when a query or grid call fails
        ' partway.
        On Error Resume Next
        Dim i, j
        Dim Rt As New clsPmsErrorLog
        Dim cnt As New ADODB.Connection
        cnt.Open(constring)
        Dim rsst As New ADODB.Recordset
        Dim Dt1 As Date, Dt2 As Date, H_Dt1 As Date, H_Dt2 As Date
        Dim monstr As String = "", monstrc As String = "", Periodstr As String, smonth As String, xstr As String, SN As String, Prvstr As String = "", prStr As String = "", OldSN As String = "", Smonthstr As String
        Dim Rowcount As Integer, RowStart As Integer = 0, rcnt As Integer = 0, tolrow As Integer, rcnt1 As Integer = 0, rcnt2 As Integer = 0, tolrowCount As Integer = 0
        Dim ColTot
        Dim ClForm As Integer = 0, HideForm As Integer = 0
        ' HideForm is declared as 0 just above and never changes, so the form is always shown here
        ' and the progress window further down is always opened.
        If HideForm = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        Dim col1 As Integer, col1num As Integer, TotFlag As Integer
        Dim ColArr, ColHead, mon1, MonArr, mon2
        Dim [cstr] As String, cstr1 As String, cstr2 As String
        Dim day1, yr2, day2, yr1
        Dim nGrp As String, Pname As String = "", procstr As String = "", PartyPhone As String
        Dim prow As Integer = 0, pcol As Integer = 0, ColCnt As Integer, CAddr As Integer, rcount As Integer
        Dim Amt As Double, SQty As Double
        ' Collects the distinct two-digit years met while stepping through the report months, in
        ' order of first appearance; it drives the per-year TOTAL and AMT columns and stays empty
        ' in the per-connection layout, which turns off the per-year accumulation later on.
        Dim YearArr As New ArrayList
        With myform
            Dim ColHeadStr As String
            Dim StartCol As Double
            Dim PcodeStr As String
            Dim m As Integer

            ' A P_Rt2 value above zero picks the monthly break-up layout, with one quantity/amount
            ' pair per calendar month across all years. Otherwise each connection in M_Con gets a
            ' single pair that covers its whole period.
            If Val(P_Rt2) > 0 Then
                Dt1 = CDate(Format(cdt1, "dd/MM/yyyy"))
                Dt2 = CDate(Format(cdt2, "dd/MM/yyyy"))
                ' Dt1 steps forward one month at a time from the start date until it passes Dt2,
                ' so each pass of this loop handles one calendar month and keeps the day of month
                ' taken from cdt1.
                Do Until Dt1 > Dt2
                    mon1 = Format(Dt1, "MM")
                    yr1 = Format(Dt1, "yy")
                    If Not YearArr.Contains(yr1) Then
                        YearArr.Add(yr1)
                    End If
                    smonth = ""
                    ' The same month test runs once per connection, but the label depends only on
                    ' Dt1, so the InStr check below records each label once. A label is produced
                    ' only while Dt1 is still before Dt2; when the stepped date lands exactly on
                    ' Dt2 the inner loop does not run and smonth stays empty for that pass.
                    For i = LBound(M_Con) To UBound(M_Con)
                        ' mon1 and mon2 are both read from the same Dt1, so the first pass always
                        ' matches and exits; the loop body therefore runs at most once per
                        ' connection.
                        Do While Dt1 < Dt2
                            mon2 = Format(Dt1, "MM")
                            If Val(mon1) = Val(mon2) Then
                                smonth = Format(Dt1, "MMM yy")
                                Exit Do
                            End If
                        Loop
                        ' monstr keeps the labels joined by $ to build the column headers, and
                        ' monstrc keeps the same labels quoted and comma-separated for the SQL In
                        ' lists. With three months, the first holds three $-separated labels and
                        ' the second holds the same three labels, each in single quotes.
                        If smonth <> "" And InStr(monstr, smonth) = 0 Then
                            If monstr = "" Then
                                monstr = smonth
                            Else
                                monstr = monstr & "$" & smonth
                            End If
                            If monstrc = "" Then
                                monstrc = "'" & smonth & "'"
                            Else
                                monstrc = monstrc & ",'" & smonth & "'"
                            End If
                        End If
                    Next
                    Dt1 = DateAdd("m", 1, Dt1)
                Loop
                MonArr = Split(monstr, "$")
                ' Row 0 is the fixed header. Row 1 starts empty and is never filled, so the later
                ' passes begin at row 2 and leave it blank.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(3)
                ' In the summary layout (P_Rt3 above zero) column 0 holds the grouping value
                ' itself and columns 1 and 2 have no header. Otherwise column 0 holds the party
                ' name, and columns 1 and 2 later receive nGrp and the joined phone numbers.
                If Val(P_Rt3) > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr NAME")
                Else
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
                End If
                .MSHFlexGrid1.set_ColWidth(0, 3000)
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                col1num = 0
                If Val(P_Rt3) = 0 Then
                    .MSHFlexGrid1.set_TextMatrix(0, 1, "HQTR NAME")
                End If
                .MSHFlexGrid1.set_ColWidth(1, 1800)
                .MSHFlexGrid1.set_ColAlignment(1, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
                If Val(P_Rt3) = 0 Then
                    .MSHFlexGrid1.set_TextMatrix(0, 2, "MOB NO")
                End If
                .MSHFlexGrid1.set_ColWidth(2, 1800)
                .MSHFlexGrid1.set_ColAlignment(2, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
                ' A month label holds no comma, so ColArr has a single element. After the last
                ' label the loop sets i to -1 and raises col1num to 1, which is above
                ' UBound(ColArr), so the loop ends. Three months therefore add columns 3 to 8, a
                ' label column and an AMT column for each month.
                For i = LBound(MonArr) To UBound(MonArr)
                    ColArr = Split(MonArr(i), ",")
                    ColHead = ColArr(col1num)
                    col1 = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(col1 + 2)
                    .MSHFlexGrid1.set_TextMatrix(0, col1, UCase(ColHead))
                    .MSHFlexGrid1.set_ColWidth(col1, 1800)
                    .MSHFlexGrid1.set_ColAlignment(col1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)
                    .MSHFlexGrid1.set_TextMatrix(0, col1 + 1, "AMT")
                    .MSHFlexGrid1.set_ColWidth(col1 + 1, 1500)
                    .MSHFlexGrid1.set_ColAlignment(col1 + 1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(col1 + 1, 7)
                    If i = UBound(MonArr) Then
                        i = -1
                        col1num = col1num + 1
                    End If
                    If col1num > UBound(ColArr) Then
                        Exit For
                    End If
                Next
                ' Totals are added whenever more than one year or more than one month is being
                ' compared.
                If UBound(M_Con) > 0 Or UBound(MonArr) > 0 Then
                    TotFlag = 1
                Else
                    TotFlag = 0
                End If
                If Val(TotFlag) > 0 Then
                    col1 = .MSHFlexGrid1.get_Cols
                    ' This adds two columns per year plus one more. With two years starting at
                    ' column c, m=0 writes TOTAL and AMT into c and c+1, m=1 first raises col1 to
                    ' c+1 and then writes c+2 and c+3, and column c+4 is left without a header.
                    .MSHFlexGrid1.set_Cols(col1 + 1 + YearArr.Count * 2)
                    prow = YearArr.Count
                    For m = 0 To YearArr.Count - 1
                        If m <> 0 Then
                            col1 = col1 + 1
                        End If
                        .MSHFlexGrid1.set_TextMatrix(0, col1 + m, "TOTAL " & YearArr(m))
                        .MSHFlexGrid1.set_ColWidth(col1 + m, 1500)
                        .MSHFlexGrid1.set_ColAlignment(col1 + m, 7)
                        .MSHFlexGrid1.set_ColAlignmentFixed(col1 + m, 7)
                        .MSHFlexGrid1.set_TextMatrix(0, col1 + 1 + m, "AMT " & YearArr(m))
                        .MSHFlexGrid1.set_ColWidth(col1 + 1 + m, 1500)
                        .MSHFlexGrid1.set_ColAlignment(col1 + 1 + m, 7)
                        .MSHFlexGrid1.set_ColAlignmentFixed(col1 + 1 + m, 7)
                    Next
                End If
                ' These two columns of width 1 are hidden keys. The next-to-last column gets nGrp
                ' and the last one gets nGrp & Pname for each data row; the sort and grouping
                ' passes read them, and the column trim at the end removes them.
                col1 = .MSHFlexGrid1.get_Cols
                .MSHFlexGrid1.set_Cols(col1 + 2)
                .MSHFlexGrid1.set_ColWidth(col1, 1)
                .MSHFlexGrid1.set_ColWidth(col1 + 1, 1)
            Else
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(1)
                If Val(P_Rt3) > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / GROUP / SALESPERSON")
                Else
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
                End If
                .MSHFlexGrid1.set_ColWidth(0, 3300)
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                ' One column pair per connection, headed by the upper-cased MMM yy - MMM yy span
                ' of M_ConCdt1(i) and M_ConCdt2(i). The queries in this layout return that same
                ' span text as Smonth, which is how their rows find this column.
                For i = LBound(M_Con) To UBound(M_Con)
                    Periodstr = Format(M_ConCdt1(i), "MMM yy") & " - " & Format(M_ConCdt2(i), "MMM yy")
                    col1 = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(col1 + 2)
                    .MSHFlexGrid1.set_TextMatrix(0, col1, UCase(Periodstr))
                    .MSHFlexGrid1.set_ColWidth(col1, 1500)
                    .MSHFlexGrid1.set_ColAlignment(col1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)
                    ' Both columns of the pair are tagged with the 1-based connection index, so
                    ' the first connection's pair carries 1, the second's 2 and so on.
                    .MSHFlexGrid1.set_ColData(col1, i + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, col1 + 1, "AMT")
                    .MSHFlexGrid1.set_ColWidth(col1 + 1, 1600)
                    .MSHFlexGrid1.set_ColAlignment(col1 + 1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(col1 + 1, 7)
                    .MSHFlexGrid1.set_ColData(col1 + 1, i + 1)
                Next
                ' A single connection has nothing to compare, so the TOTAL pair is added only when
                ' M_Con holds at least two connections.
                If UBound(M_Con) > 0 Then
                    TotFlag = 1
                Else
                    TotFlag = 0
                End If
                If Val(TotFlag) > 0 Then
                    col1 = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(col1 + 2)
                    .MSHFlexGrid1.set_TextMatrix(0, col1, "TOTAL")
                    .MSHFlexGrid1.set_ColWidth(col1, 1500)
                    .MSHFlexGrid1.set_ColAlignment(col1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)
                    .MSHFlexGrid1.set_TextMatrix(0, col1 + 1, "AMT")
                    .MSHFlexGrid1.set_ColWidth(col1 + 1, 1500)
                    .MSHFlexGrid1.set_ColAlignment(col1 + 1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(col1 + 1, 7)
                End If
                col1 = .MSHFlexGrid1.get_Cols
                .MSHFlexGrid1.set_Cols(col1 + 2)
                .MSHFlexGrid1.set_ColWidth(col1, 1)
                .MSHFlexGrid1.set_ColWidth(col1 + 1, 1)
            End If
            ColHeadStr = String.Empty
            StartCol = 0
            ' StartCol is the first numeric column. It is 3 in the monthly layout, after name,
            ' HQtr name and phone, and 1 otherwise. Every zero-fill, sum and total loop below
            ' starts from it.
            If Val(P_Rt2) > 0 Then
                StartCol = 3
            Else
                StartCol = 1
            End If
            If HideForm = 0 Then
                ' P_NarrationP is passed ByVal, so this text stays local; it is shown in the
                ' progress window now and copied to Label3 at the end.
                P_NarrationP = "MultiYear Sale HQtr Party Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ClForm = pmsSetProcess("Please Wait !!! Preparing Report.....", P_NarrationP)
            End If
            ' Party.PCode is added to both the select list and the Group By of every query, so
            ' each result row keeps the code that the phone join below relies on.
            PcodeStr = ", Party.PCode"
            ' One pass per year: M_Con(i) is queried, and M_ConCdt1(i) and M_ConCdt2(i) give that
            ' year's boundaries, so the three arrays must stay aligned by index.
            For i = LBound(M_Con) To UBound(M_Con)
                mon1 = Format(cdt1, "MM")
                day1 = Format(cdt1, "dd")
                yr1 = Format(M_ConCdt1(i), "yyyy")
                mon2 = Format(cdt2, "MM")
                day2 = Format(cdt2, "dd")
                yr2 = Format(M_ConCdt2(i), "yyyy")
                ' The report's month and day are placed into each year. For example, if M_ConCdt1
                ' falls in month 4 of year Y and the report starts in month 1, DateSerial gives
                ' month 1 of Y, which is before the year's start, so one year is added to give
                ' month 1 of Y+1. H_Dt2 takes the year of M_ConCdt2(i) and has no such check.
                H_Dt1 = DateSerial(yr1, mon1, day1)
                If H_Dt1 < M_ConCdt1(i) Then H_Dt1 = DateAdd("yyyy", 1, H_Dt1)
                ' The dates are written as MM/dd/yyyy because they go straight into the
                ' #-delimited literals of the Between clauses below.
                p_Dt1 = Format(H_Dt1, "MM/dd/yyyy")
                H_Dt2 = DateSerial(yr2, mon2, day2)
                p_Dt2 = Format(H_Dt2, "MM/dd/yyyy")
                ' This span text is exactly the header written for connection i in the
                ' per-connection layout, so the Smonth literal returned by the range queries finds
                ' its column.
                smonth = Format(M_ConCdt1(i), "MMM yy") & " - " & Format(M_ConCdt2(i), "MMM yy")
                ' [cstr] is bracketed because CStr is also a VB keyword. Its Where clause lets
                ' through only rows whose sale pcode and Pno1 are both 0; it sets the column list
                ' that the other half of each UNION must match.
                [cstr] = "Select '1' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,'' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where sale.pcode = (0) And Product.Pno1 = (0)  Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate" & PcodeStr
                ' The query filter follows the grouping mode. P_Rt44 filters by product group,
                ' P_Rt55 filters by salesperson, and any other mode filters by HQtr only. Within
                ' each mode, P_Rt2 chooses between month-label queries and date-range queries.
                If Val(P_Rt44) = 1 Then
                    ' Both lists must be non-empty for either filter to apply. If only one of them
                    ' is given, the Else branch runs and the queries have no HQtr or group filter
                    ' at all.
                    If LTrim(RTrim(groupnme)) <> "" And LTrim(RTrim(P_THQR)) <> "" Then
                        If Val(P_Rt2) > 0 Then
                            ' In the monthly variant rows are kept only when their invoice month
                            ' label is in monstrc, and that same label comes back as Smonth so it
                            ' can match a month column. Type 2 reads Sale/Saledetail and type 3
                            ' reads Transferout/Transferoutdetail.
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and  product.groupname In (" & groupnme & " ) And Format(Sale.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode)LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where  district.districtname In (" & P_THQR & ") and  product.groupname In (" & groupnme & " ) And Format(Transferout.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        Else
                            ' In the range variant rows are kept by invoice date between p_Dt1 and
                            ' p_Dt2, and the fixed span text smonth comes back as Smonth so every
                            ' row lands in connection i's column pair.
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and  product.groupname In (" & groupnme & " ) And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and  product.groupname In (" & groupnme & " ) And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        End If
                    Else
                        If Val(P_Rt2) > 0 Then
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        Else
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        End If
                    End If
                ElseIf Val(P_Rt55) = 1 Then
                    ' SM is a second alias of party, joined on the sale's or transfer's
                    ' salespersonno, so this filter matches the salesperson's name and not the
                    ' customer's. As above, both lists must be non-empty for either filter to
                    ' apply.
                    If LTrim(RTrim(spnme)) <> "" And LTrim(RTrim(P_THQR)) <> "" Then
                        If Val(P_Rt2) > 0 Then
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and  SM.pname In (" & spnme & " ) And Format(Sale.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode)LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where  district.districtname In (" & P_THQR & ") and  SM.pname In (" & spnme & " ) And Format(Transferout.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        Else
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and  SM.pname In (" & spnme & " ) And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and  SM.pname In (" & spnme & " ) And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        End If
                    Else
                        If Val(P_Rt2) > 0 Then
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        Else
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        End If
                    End If
                Else
                    ' The default mode filters only by HQtr, that is the district name of the
                    ' customer party, and drops the filter when P_THQR is blank.
                    If LTrim(RTrim(P_THQR)) <> "" Then
                        If Val(P_Rt2) > 0 Then
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") And Format(Sale.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode)LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") And Format(Transferout.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        Else
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        End If
                    Else
                        If Val(P_Rt2) > 0 Then
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & monstrc & ") Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        Else
                            cstr1 = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Sale.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & PcodeStr & " From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Sale.Invdate" & PcodeStr
                            cstr2 = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Party.Pname As Product,Transferout.Invdate As Sdate,'" & smonth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & PcodeStr & " From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Party.Pname,Transferout.Invdate" & PcodeStr
                        End If
                    End If
                End If
                ' P_RTYPE 1 pairs the empty placeholder with sales, 2 pairs it with transfer-outs,
                ' and 3 combines sales with transfer-outs. Any other value leaves procstr as it
                ' was.
                If P_RTYPE = 1 Then
                    procstr = [cstr] & " UNION " & cstr1 & ""
                ElseIf P_RTYPE = 2 Then
                    procstr = [cstr] & " UNION " & cstr2 & ""
                ElseIf P_RTYPE = 3 Then
                    procstr = cstr1 & " UNION " & cstr2 & ""
                End If
                ' The combined rows are wrapped so that each one gets a phone column: Phone1,
                ' Phone2 and Phone3 are joined with commas, skipping the blank ones. If only
                ' Phone1 and Phone3 are set, the result is Phone1,Phone3.
                procstr = "Select c.*,iif(len(trim(p.Phone1))> 0,iif(Len(trim(p.Phone2)) >0, iif(Len(trim(p.Phone3))>0,p.Phone1 & ',' & p.Phone2 &','& p.Phone3, p.Phone1 & ',' & p.Phone2),iif(Len(trim(p.Phone3))>0,p.Phone1 &','& p.Phone3, p.Phone1)),iif(Len(trim(p.Phone2)) >0, iif(Len(trim(p.Phone3))>0,p.Phone2 &','& p.Phone3, p.Phone2),p.Phone3)) as phone from (" & procstr & ") as c left join party as p on c.pcode =p.pcode"
                ' The order groups rows so that consecutive records share a group and name.
                ' Because P_Rt3 = 1 is already caught by the first test, the later branches are
                ' reached only when P_Rt3 is 0.
                If Val(P_Rt1) = 1 Or Val(P_Rt3) = 1 Then
                    rsst = Nothing
                    rsst = New ADODB.Recordset
                    rsst.Open(procstr & " Order By Hqr,Product", M_Con(i), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ElseIf Val(P_Rt44) = 1 Or Val(P_Rt3) = 1 Then
                    rsst = Nothing
                    rsst = New ADODB.Recordset
                    rsst.Open(procstr & " Order By grpname,Product", M_Con(i), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ElseIf Val(P_Rt55) = 1 Or Val(P_Rt3) = 1 Then
                    rsst = Nothing
                    rsst = New ADODB.Recordset
                    rsst.Open(procstr & " Order By partyname,Product", M_Con(i), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Else
                    rsst = Nothing
                    rsst = New ADODB.Recordset
                    rsst.Open(procstr & " Order By Product", M_Con(i), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                End If
                ' RecordCount is read from a static cursor, so it gives the row total up front;
                ' with 0 rows this connection adds nothing to the grid.
                rcount = rsst.RecordCount
                If rcount > 0 Then
                    Do While Not rsst.EOF
                        ' nGrp is the grouping key, set only outside the summary layout. Null
                        ' values become BLANK HQtr, BLANK GROUP or BLANK SALESPERSON so those rows
                        ' still form a group. When none of the three flags is set, nGrp is empty
                        ' and the heading pass later does nothing.
                        If Val(P_Rt1) = 1 And Val(P_Rt3) = 0 Then
                            If Not IsDBNull(rsst.Fields("Hqr").Value) Then
                                nGrp = rsst.Fields("Hqr").Value
                            Else
                                nGrp = "BLANK HQtr"
                            End If
                        ElseIf Val(P_Rt44) = 1 And Val(P_Rt3) = 0 Then
                            If Not IsDBNull(rsst.Fields("grpname").Value) Then
                                nGrp = rsst.Fields("grpname").Value
                            Else
                                nGrp = "BLANK GROUP"
                            End If
                        ElseIf Val(P_Rt55) = 1 And Val(P_Rt3) = 0 Then
                            If Not IsDBNull(rsst.Fields("partyname").Value) Then
                                nGrp = rsst.Fields("partyname").Value
                            Else
                                nGrp = "BLANK SALESPERSON"
                            End If
                        Else
                            nGrp = ""
                        End If
                        ' In the summary layout the grouping value becomes the row name, so rows
                        ' collapse to one per HQtr, group or salesperson. Otherwise the row name
                        ' comes from the Product alias, which the type 2 and 3 queries fill with
                        ' Party.Pname.
                        If Val(P_Rt3) > 0 Then
                            If Val(P_Rt1) = 1 Then
                                If Not IsDBNull(rsst.Fields("Hqr").Value) Then
                                    Pname = rsst.Fields("Hqr").Value
                                Else
                                    Pname = "BLANK HQtr"
                                End If
                            ElseIf Val(P_Rt44) = 1 Then
                                If Not IsDBNull(rsst.Fields("grpname").Value) Then
                                    Pname = rsst.Fields("grpname").Value
                                Else
                                    Pname = "BLANK GROUP"
                                End If
                            ElseIf Val(P_Rt55) = 1 Then
                                If Not IsDBNull(rsst.Fields("partyname").Value) Then
                                    Pname = rsst.Fields("partyname").Value
                                Else
                                    Pname = "BLANK SALESPERSON"
                                End If
                            End If
                        Else
                            If Not IsDBNull(rsst.Fields("Product").Value) Then
                                Pname = rsst.Fields("Product").Value
                            Else
                                Pname = ""
                            End If
                        End If
                        If Not IsDBNull(rsst.Fields("Phone").Value) Then
                            PartyPhone = rsst.Fields("Phone").Value
                        Else
                            PartyPhone = ""
                        End If
                        ' SN is compared only with the previous record, and OldSN is not reset
                        ' between connections. A new grid row starts whenever group or name
                        ' changes, so the same party usually gets one row per year; the merge pass
                        ' after sorting joins these rows.
                        SN = nGrp & Pname
                        If SN <> OldSN Then
                            prow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = prow + 1
                            .MSHFlexGrid1.set_TextMatrix(prow, 0, Pname)
                            ' New rows are zero-filled from StartCol: columns headed exactly AMT
                            ' get 0.00 and every other column gets 0, including the per-year AMT
                            ' yy columns, since their header is not exactly AMT.
                            For j = StartCol To .MSHFlexGrid1.get_Cols - 1
                                If .MSHFlexGrid1.get_TextMatrix(0, j) = "AMT" Then
                                    .MSHFlexGrid1.set_TextMatrix(prow, j, "0.00")
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(prow, j, "0")
                                End If
                            Next
                        End If
                        OldSN = SN
                        ' Smonth is the month label in the monthly variant and the connection's
                        ' span text in the range variant; either way it must equal a header to
                        ' place the values.
                        Smonthstr = rsst.Fields("Smonth").Value
                        If Not IsDBNull(rsst.Fields("Qty").Value) Then
                            SQty = rsst.Fields("Qty").Value
                        Else
                            SQty = 0
                        End If
                        If Not IsDBNull(rsst.Fields("Amount").Value) Then
                            ' The amount is rounded to two decimals through Format before it is
                            ' added, so cell sums build up from two-decimal values.
                            Amt = CDbl(Format(rsst.Fields("Amount").Value, "########0.00"))
                        Else
                            Amt = 0
                        End If
                        ' Headers were written in upper case, so the comparison upper-cases both
                        ' sides. If no header matches, pcol keeps whatever value it last held.
                        For j = StartCol To .MSHFlexGrid1.get_Cols - 1
                            If UCase(Smonthstr) = UCase(.MSHFlexGrid1.get_TextMatrix(0, j)) Then
                                pcol = j
                                Exit For
                            End If
                        Next
                        ' In the monthly layout columns 1 and 2 are overwritten on every record of
                        ' the row, so they show the last record's group key and phone.
                        If Val(P_Rt2) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(prow, 1, nGrp)
                            .MSHFlexGrid1.set_TextMatrix(prow, 2, PartyPhone)
                        End If
                        ' Values are added to what the cell already holds. The queries group by
                        ' invoice date, so one party and month can bring several rows, and they
                        ' all sum into one cell.
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Val(.MSHFlexGrid1.get_TextMatrix(prow, pcol)) + Val(SQty))
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol + 1, Val(.MSHFlexGrid1.get_TextMatrix(prow, pcol + 1)) + Val(Amt))
                        ' Per-year totals are filled only when YearArr has entries, which happens
                        ' only in the monthly layout. The scan starts at the first TOTAL column,
                        ' Cols minus (3 + 2 x years), and stops before the last key column.
                        If Val(TotFlag) > 0 Then
                            CAddr = .MSHFlexGrid1.get_Cols - (3 + YearArr.Count * 2)
                            For pcol = CAddr To .MSHFlexGrid1.get_Cols - 2
                                ColHeadStr = .MSHFlexGrid1.get_TextMatrix(0, pcol).ToString().ToUpper()
                                If YearArr.Count > 0 And ColHeadStr.Length > 0 Then
                                    ' The last two characters of a month label are its two-digit
                                    ' year, so a row for any month of that year is added to both
                                    ' the TOTAL and the AMT column whose header contains that
                                    ' year.
                                    If ColHeadStr.Contains(Right(Smonthstr, 2).Trim()) And ColHeadStr.Contains("TOTAL") Then
                                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Val(.MSHFlexGrid1.get_TextMatrix(prow, pcol)) + Val(SQty))
                                    End If
                                    If ColHeadStr.Contains(Right(Smonthstr, 2).Trim()) And ColHeadStr.Contains("AMT") Then
                                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Val(.MSHFlexGrid1.get_TextMatrix(prow, pcol)) + Val(Amt))
                                    End If
                                End If
                            Next
                        End If
                        ' CAddr + 2 and CAddr + 3 are the last two columns. They receive the group
                        ' key and the sort key that the sort, merge and heading passes depend on.
                        CAddr = .MSHFlexGrid1.get_Cols - 4
                        .MSHFlexGrid1.set_TextMatrix(prow, CAddr + 2, nGrp)
                        .MSHFlexGrid1.set_TextMatrix(prow, CAddr + 3, nGrp & Pname)
                        rsst.MoveNext()
                    Loop
                End If
                If Not IsNothing(rsst) Then
                    If rsst.State = 1 Then
                        rsst.Close()
                    End If
                    rsst = Nothing
                End If
            Next
            ' Sort = 1 sorts the data rows by the column set in Col, here the nGrp & Pname key, so
            ' every group's rows come together with same-named rows next to each other. Row 1's
            ' empty key sorts first, so it stays the blank row.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Col = .MSHFlexGrid1.get_Cols - 1
            .MSHFlexGrid1.Sort = 1
            Rowcount = .MSHFlexGrid1.Rows - 1
            ColCnt = .MSHFlexGrid1.get_Cols - 1
            ' ColTot has one slot per column. The merge pass fills it with grand sums, and the
            ' heading pass then reuses it for per-group sums.
            ReDim ColTot(ColCnt)
            ' Rows are walked from the bottom up to row 2. A row whose name equals the row below
            ' it is added into that row and then moved to the bottom and cut off. For names X in
            ' rows 5 and 6, row 6 becomes RowStart, row 5 is added into it and dropped, and
            ' RowStart falls to 5, the merged X row.
            For i = Rowcount To 2 Step -1
                For pcol = CInt(StartCol) To .MSHFlexGrid1.get_Cols - 1
                    ' Every row, merged or not, adds into ColTot before any merge, so each value
                    ' is counted once in the grand total.
                    ColTot(pcol) = Val(ColTot(pcol)) + Val(.MSHFlexGrid1.get_TextMatrix(i, pcol))
                Next
                xstr = .MSHFlexGrid1.get_TextMatrix(i, 0)
                CAddr = .MSHFlexGrid1.get_Cols - 2
                nGrp = .MSHFlexGrid1.get_TextMatrix(i, CAddr)
                ' This counts the rows the heading pass will insert for each new group: one
                ' heading, one blank separator once a row has been seen, and one subtotal once
                ' more than one has been seen. rcnt2 is never reset, so it counts names across all
                ' groups.
                If nGrp <> Prvstr Then
                    If rcnt2 > 1 Then
                        tolrowCount = tolrowCount + 1
                    End If
                    If rcnt2 > 0 Then
                        tolrowCount = tolrowCount + 1
                    End If
                    tolrowCount = tolrowCount + 1
                End If
                ' Only the name in column 0 is compared here, not the group key, so adjacency
                ' after sorting decides which rows merge.
                If xstr <> prStr Then
                    RowStart = i
                    rcnt1 = 0
                    rcnt = rcnt + 1
                    rcnt2 = rcnt2 + 1
                End If
                prStr = .MSHFlexGrid1.get_TextMatrix(i, 0)
                CAddr = .MSHFlexGrid1.get_Cols - 2
                Prvstr = .MSHFlexGrid1.get_TextMatrix(i, CAddr)
                ' rcnt1 is 0 just after a new name sets RowStart, so the first row of a name is
                ' never merged; later rows with the same name are.
                If rcnt1 > 0 Then
                    For pcol = StartCol To .MSHFlexGrid1.get_Cols - 3
                        .MSHFlexGrid1.set_TextMatrix(RowStart, pcol, Val(.MSHFlexGrid1.get_TextMatrix(RowStart, pcol)) + Val(.MSHFlexGrid1.get_TextMatrix(i, pcol)))
                        If .MSHFlexGrid1.get_TextMatrix(0, pcol) = "AMT" Then
                            .MSHFlexGrid1.set_TextMatrix(RowStart, pcol, Format(Val(.MSHFlexGrid1.get_TextMatrix(RowStart, pcol)), "########0.00"))
                        End If
                    Next
                    ' Moving row i to the end shifts every row below it up by one, which is why
                    ' RowStart is lowered by one afterwards to keep pointing at the merged row.
                    .MSHFlexGrid1.set_RowPosition(i, .MSHFlexGrid1.Rows - 1)
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 1
                    RowStart = RowStart - 1
                End If
                ' Any value above zero works here; it only marks that the next row with the same
                ' name must be merged.
                rcnt1 = 5
            Next
            ' The grand total is written only when more than one distinct name remains. One blank
            ' row and then a yellow TOTAL row are appended, filled from ColTot up to the last
            ' column before the hidden keys.
            If rcnt > 1 Then
                prow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = prow + 1
                prow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = prow + 1
                .MSHFlexGrid1.row = prow
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(prow, 0, "TOTAL : ")
                For pcol = CInt(StartCol) To .MSHFlexGrid1.get_Cols - 3
                    .MSHFlexGrid1.row = prow
                    .MSHFlexGrid1.col = pcol
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    If .MSHFlexGrid1.get_TextMatrix(0, pcol) = "AMT" Then
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Format(Val(ColTot(pcol)), "########0.00"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Val(ColTot(pcol)))
                    End If
                Next
            End If
            If rcnt2 > 1 Then
                tolrowCount = tolrowCount + 1
            End If
            ' The For bound below is read only once, so the grid is grown first by the estimated
            ' count, making room for the heading, blank and subtotal rows that the next pass
            ' inserts. The added rows have an empty group key and are skipped by that pass.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + tolrowCount
            tolrow = .MSHFlexGrid1.Rows - 1
            nGrp = ""
            Prvstr = ""
            rcnt = 0
            tolrowCount = 0
            ' Rows are walked top-down. Each inserted row is appended and then moved into place
            ' with set_RowPosition, which pushes the current data row down, and RowStart follows
            ' it.
            For i = 2 To tolrow - 1
                CAddr = .MSHFlexGrid1.get_Cols - 2
                ' Rows with an empty group key are skipped: the blank and grown rows, and every
                ' data row in the summary layout or when no grouping flag is set.
                If LTrim(RTrim(.MSHFlexGrid1.get_TextMatrix(i, CAddr))) <> "" Then
                    nGrp = .MSHFlexGrid1.get_TextMatrix(i, CAddr)
                    RowStart = i
                    If nGrp <> Prvstr Then
                        ' rcnt counts the data rows already in the previous group. A subtotal is
                        ' inserted only when that group had more than one row, and it is placed at
                        ' RowStart, just above the current row, so it closes the previous group
                        ' using the per-group sums in ColTot.
                        If rcnt > 1 Then
                            If Val(P_Rt1) = 1 Then
                                prow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = prow + 1
                                .MSHFlexGrid1.Row = prow
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(prow, 0, "HQtr TOTAL")
                            ElseIf Val(P_Rt44) = 1 Then
                                prow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = prow + 1
                                .MSHFlexGrid1.Row = prow
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(prow, 0, "GROUP TOTAL")
                            ElseIf Val(P_Rt55) = 1 Then
                                prow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = prow + 1
                                .MSHFlexGrid1.Row = prow
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(prow, 0, "SALESPERSON TOTAL")
                            End If
                            For pcol = CInt(StartCol) To .MSHFlexGrid1.get_Cols - 3
                                .MSHFlexGrid1.Row = prow
                                .MSHFlexGrid1.Col = pcol
                                .MSHFlexGrid1.CellFontBold = True
                                If .MSHFlexGrid1.get_TextMatrix(0, pcol) = "AMT" Then
                                    .MSHFlexGrid1.set_TextMatrix(prow, pcol, Format(Val(ColTot(pcol)), "########0.00"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(prow, pcol, Val(ColTot(pcol)))
                                End If
                            Next
                            .MSHFlexGrid1.set_RowPosition(prow, RowStart)
                            RowStart = RowStart + 1
                        End If
                        ' A blank separator row goes between groups, but not above the first
                        ' heading, because rcnt is 0 there.
                        If rcnt > 0 Then
                            prow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = prow + 1
                            .MSHFlexGrid1.set_RowPosition(prow, RowStart)
                            RowStart = RowStart + 1
                        End If
                        ' The yellow heading row carries the group name. Inserting it at RowStart
                        ' puts it directly above the first data row of its group.
                        prow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = prow + 1
                        .MSHFlexGrid1.Row = prow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(prow, 0, nGrp)
                        .MSHFlexGrid1.set_RowPosition(prow, RowStart)
                        RowStart = RowStart + 1
                        rcnt = 0
                        tolrowCount = tolrowCount + 1
                        ' The heading row's columns 1 and 2 are cleared whenever TotFlag is set.
                        If Val(TotFlag) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(prow, 1, "")
                            .MSHFlexGrid1.set_TextMatrix(prow, 2, "")
                        End If
                        ' ColTot still holds the grand sums at the first heading, but rcnt is 0
                        ' then, so they are only cleared and never written out.
                        For pcol = CInt(StartCol) To .MSHFlexGrid1.get_Cols - 1
                            ColTot(pcol) = 0
                        Next
                    End If
                    ' RowStart now points at the current data row after the inserted rows pushed
                    ' it down, so its key and values are read from there.
                    CAddr = .MSHFlexGrid1.get_Cols - 2
                    Prvstr = .MSHFlexGrid1.get_TextMatrix(RowStart, CAddr)
                    For pcol = CInt(StartCol) To .MSHFlexGrid1.get_Cols - 3
                        ColTot(pcol) = Val(ColTot(pcol)) + Val(.MSHFlexGrid1.get_TextMatrix(RowStart, pcol))
                    Next
                    rcnt = rcnt + 1
                    ' Setting i to RowStart makes Next continue just past this data row, so the
                    ' rows inserted above it are not visited again.
                    i = RowStart
                End If
            Next
            ' The loop writes a subtotal only when a following group starts, so the last group's
            ' subtotal is added here. The tolrowCount test means it appears only when more than
            ' one heading was inserted, and RowStart is set two rows from the end before the new
            ' row is moved there.
            If rcnt > 1 And Val(P_Rt1) > 0 And Val(tolrowCount) > 1 Then
                RowStart = .MSHFlexGrid1.Rows - 2
                prow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = prow + 1
                .MSHFlexGrid1.row = prow
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(prow, 0, "HQtr TOTAL")
                For pcol = CInt(StartCol) To .MSHFlexGrid1.get_Cols - 3
                    .MSHFlexGrid1.row = prow
                    .MSHFlexGrid1.col = pcol
                    .MSHFlexGrid1.cellfontbold = True
                    If .MSHFlexGrid1.get_TextMatrix(0, pcol) = "AMT" Then
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Format(Val(ColTot(pcol)), "########0.00"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Val(ColTot(pcol)))
                    End If
                Next
                .MSHFlexGrid1.set_RowPosition(prow, RowStart)
                RowStart = RowStart + 1
            ElseIf rcnt > 1 And Val(P_Rt44) > 0 And Val(tolrowCount) > 1 Then
                RowStart = .MSHFlexGrid1.Rows - 2
                prow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = prow + 1
                .MSHFlexGrid1.row = prow
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(prow, 0, "GROUP TOTAL")
                For pcol = CInt(StartCol) To .MSHFlexGrid1.get_Cols - 3
                    .MSHFlexGrid1.row = prow
                    .MSHFlexGrid1.col = pcol
                    .MSHFlexGrid1.cellfontbold = True
                    If .MSHFlexGrid1.get_TextMatrix(0, pcol) = "AMT" Then
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Format(Val(ColTot(pcol)), "########0.00"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Val(ColTot(pcol)))
                    End If
                Next
                .MSHFlexGrid1.set_RowPosition(prow, RowStart)
                RowStart = RowStart + 1
            ElseIf rcnt > 1 And Val(P_Rt55) > 0 And Val(tolrowCount) > 1 Then
                RowStart = .MSHFlexGrid1.Rows - 2
                prow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = prow + 1
                .MSHFlexGrid1.row = prow
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(prow, 0, "SALESPERSON TOTAL")
                For pcol = CInt(StartCol) To .MSHFlexGrid1.get_Cols - 3
                    .MSHFlexGrid1.row = prow
                    .MSHFlexGrid1.col = pcol
                    .MSHFlexGrid1.cellfontbold = True
                    If .MSHFlexGrid1.get_TextMatrix(0, pcol) = "AMT" Then
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Format(Val(ColTot(pcol)), "########0.00"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(prow, pcol, Val(ColTot(pcol)))
                    End If
                Next
                .MSHFlexGrid1.set_RowPosition(prow, RowStart)
                RowStart = RowStart + 1
            End If
            ' The (Q) suffix marks quantity columns. It is added only now because every earlier
            ' lookup compared header text with Smonth or with AMT, and a suffix added earlier
            ' would have broken those matches.
            For pcol = CInt(StartCol) To .MSHFlexGrid1.get_Cols - 3
                If .MSHFlexGrid1.get_TextMatrix(0, pcol) <> "AMT" Then
                    .MSHFlexGrid1.set_TextMatrix(0, pcol, .MSHFlexGrid1.get_TextMatrix(0, pcol) & "(Q)")
                End If
            Next
            .MSHFlexGrid1.FixedRows = 1
            ' This trims the two hidden key columns, plus one more trailing column when TotFlag is
            ' set. In the monthly layout that extra column is the one left without a header after
            ' the per-year totals.
            If Val(TotFlag) > 0 Then
                .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols - 3)
            Else
                .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols - 2)
            End If
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' The label and the form caption come from the narration texts, so the log entry below
            ' records the caption and at most the first 200 characters of the label.
            .Label3.Text = P_NarrationP
            .Text = P_NarrationP1
            .MSHFlexGrid1.FixedRows = 1
            WriteUserlog(myform.text, Mid(myform.Label3.text, 1, 200), "", "")
            ' ClForm is the handle returned when the progress window was opened above, so the
            ' window opened at the start is closed here.
            pmsCloseProcess(ClForm)
        End With
        If cnt.State = 1 Then
            cnt.Close()
        End If
        rsst = Nothing
        GC.Collect()
    End Sub
End Class
