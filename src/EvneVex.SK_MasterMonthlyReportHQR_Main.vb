' Builds a month-by-month report of amounts per area and HQtr in the grid of the late-bound form
' passed in, then shows that form. It first settles the report dates, then calls Sk_LoadCusparty
' and reads the sale types, HQtrs, month columns and report sections picked on SK_FrmCusparty's
' grids. From those picks it builds one SQL text per section and joins the chosen ones with UNION.
' It reads the result through one ADO connection, ordered by section, area, HQtr and month. A
' single pass over the ordered rows writes section headings, area rows, HQtr rows, area totals and
' section totals, while the DADetail and DADetail1 arrays keep the running sums that the total
' rows print.
Partial Public Class EvneVex
    ''' <summary>
    ''' myform is late-bound, so MSHFlexGrid1, Label3, Text and Show are looked up at run time and
    ''' the object must have all of them. cddt1 and cddt2 are ByVal, so assigning them later does
    ''' not change the caller's values.
    ''' </summary>
    Function SK_MasterMonthlyReportHQR_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String)
        ' With On Error Resume Next a failing statement is skipped and the next one runs, so a
        ' failed query or a missing field leaves cells or totals unset instead of stopping the
        ' report.
        On Error Resume Next
        Dim cnt
        Dim errlog As New clsPmsErrorLog
        ' The one connection is used for the company lookup, is passed to Sk_LoadCusparty and runs
        ' the report query; each early exit below closes it before leaving.
        Dim mcn As New ADODB.Connection
        mcn.Open(constring)
        ' The grid, title label and caption are cleared before any dialog, so a run that is
        ' cancelled leaves an empty form rather than the last report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim RepNote As String
        Dim RepNote1 As String
        Dim RepNote2 As String
        Dim RepNote3 As String
        Dim RepNote4 As String
        Dim RepNote5 As String
        Dim RepNote6 As String
        Dim RepNote7 As String
        Dim RepNote8 As String
        Dim RepNote9 As String
        Dim RepNote10 As String
        Dim RepNote11 As String
        Dim RepNote12 As String
        Dim RepNote13 As String
        Dim RepNote14 As String
        Dim RepNote15 As String
        Dim ColTyp As String
        Dim ColCol As String
        Dim ColW As String
        Dim ColF As String
        Dim ColHeader As String
        Dim Parameter1 As String
        Dim Parameter2 As String
        Dim Parameter3 As String
        Dim Parameter4 As String
        Dim Parameter5 As String
        Dim Parameter6 As String
        Dim Parameter7 As String

        Dim mdte1 As String
        Dim mdte2 As String

        Dim ChkI As Integer
        Dim ChkCol As Integer

        Dim sYearAs As String

        Dim DispHqr As Integer
        Dim DispMonth As Integer
        Dim DispArea As Integer
        Dim DispHqrName As Integer
        Dim TypeSel As Integer
        Dim StackFlag As Integer

        Dim MonthTotal As Integer
        Dim ColDI As Integer
        Dim j1 As Integer
        Dim OpenAdded As Integer
        Dim OpenStock As Double
        Dim mAmount As Double

        Dim DADetail()
        Dim DADetail1()

        Dim RecsCnt As Integer
        Dim RecsAffected As Long
        Dim RecPos As Integer
        Dim RetStr As String
        Dim RetStr2 As String

        Dim RetLng As Integer
        Dim RetLng1 As Long
        Dim DtUniv As Date
        Dim mProcessNo As Integer

        Dim MonthDispColumn As String
        Dim MonthName As String
        Dim PrevDate As String
        Dim PrevMonth As String

        Dim cAreaName As String
        Dim pAreaName As String
        Dim cHqrName As String
        Dim pHqrName As String
        Dim pTotalName As String
        Dim pMonth As String
        Dim pType As String

        Dim rs As New ADODB.Recordset

        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, the company year is the fallback for unset dates and
        ' the date dialog is always called; otherwise the dialog is called only when a date is
        ' unset.
        If UseReportDateUniv = False Then
            Dim rsCompany As ADODB.Recordset
            rsCompany = New ADODB.Recordset
            ' The fallback year comes from the first row that the company query returns.
            sYearAs = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(sYearAs, mcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' CDate("12:00:00 AM") equals the empty Date value, so this test treats an unset start
            ' or end date as missing and replaces both dates with yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompany.Fields("yearto").Value
                cdt1.AddDays(1)

                DtUniv = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()
            ' A return value of 5 from Sk_CallDateDialog ends the run here, with the connection
            ' closed and the cleared form left as it is.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                mcn.Close()
                Exit Function
            End If
        Else
            ' In this branch dates that are already set are used as they are, without the dialog.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    mcn.Close()
                    Exit Function
                End If
            End If
        End If

        mdte1 = Format(cdt1, "MM/dd/yyyy")
        mdte2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        '***************** For Month ***************** 
        Parameter1 = "|SL|SALE,TRANSFEROUT"
        ' Parameter1 to Parameter7 only feed the Sk_LoadCusparty call below. Parameter5's query
        ' lists district names; the HQtr text read back from column 2 of MSHFlexGrid2 is later
        ' matched against district.districtname in every query, so it must hold names, not
        ' numbers.
        Parameter2 = "1"
        Parameter3 = "3000"
        Parameter4 = "SELECT SALE TYPE"
        Parameter5 = "Select districtname,districtno From district Order By districtname"
        Parameter6 = "HQtr Name,HQtr No"
        Parameter7 = "3000,1000"

        'for monthly changes

        Dim dtm1 As Date
        Dim dtm2 As Date
        dtm1 = DateSerial(Year(cdt1), Month(cdt1), 1)
        dtm2 = cdt2

        ' A month is listed while dtm1, which starts on the first day of cdt1's month, is not past
        ' cdt2. For example, from the 15th of one month to the 10th of the second month after it,
        ' all three months are listed.
        Do Until dtm1 > dtm2
            ' 'MMM yy' gives text such as 'Jan 24'. The same text is used for the grid column
            ' headers and in each query's WHERE and sMonth, so all three must keep this exact
            ' format or no row finds its column.
            MonthDispColumn = Format(dtm1, "MMM yy")
            If RepNote3 = "" Then
                RepNote3 = MonthDispColumn
            Else
                RepNote3 = RepNote3 & "," & MonthDispColumn
            End If
            dtm1 = DateAdd("M", 1, dtm1)
        Loop

        ' The month list goes to Sk_LoadCusparty as ColF with type MONTH. The month texts read
        ' back from MSHFlexGrid3 become both the column headers and the IN list, so they must have
        ' this same form.
        ColF = RepNote3
        ColTyp = "MONTH"
        ColW = "3500" 'no of months should be considered
        ColCol = "1"

        ' The loop over MSHFlexGrid4 maps rows 1 to 8 to the section queries in this same order,
        ' so a name added or moved here needs a matching change in that loop.
        RepNote8 = "TARGET,PRIMARY,CREDIT NOTE,NET SALE,SEC,COLLECTION,INVENTORY,OUTSTANDINGS"
        RepNote7 = ""
        RepNote6 = "3000"   'Width

        RepNote = "Select Invoice Type Monthly HQtr Wise"

        ' Everything after this call reads the picks back from SK_FrmCusparty: cbCheckReject,
        ' Check1 and MSHFlexGrid1 to MSHFlexGrid4. The form must still hold those values when this
        ' returns.
        Sk_LoadCusparty(Parameter1, 1, Parameter4, Parameter3, Parameter2, 1, mcn, 0, "", "Show Area Total", Parameter5, 0, Parameter6, Parameter7, Parameter2, 1, mcn, ColF, 1, ColTyp, ColW, ColCol, 1, mcn, RepNote8, 1, RepNote7, RepNote6, Parameter2, 1, mcn, "", 0, 0, 0, 0, 0, 0, 0, True, RepNote, "", "", False)

        ' A ticked cbCheckReject ends the run, with the connection closed, before any query is
        ' built.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mcn.Close()
            Exit Function
        End If

        ChkI = 0

        ' ChkI decides which invoice tables feed the sale-based sections. 1 uses only the Sale
        ' queries, 2 only the Transferout queries, and 3 joins both with UNION. Column 1 of rows 1
        ' and 2 holds the flags; both set or both clear give 3, so an empty pick counts as both.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            ChkI = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                ChkI = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    ChkI = 2
                End If
            End If
        End If

        ' ChkCol counts the ticked HQtrs. If it is still 0 after this loop, the next loop takes
        ' every HQtr instead.
        ChkCol = 0

        ' The loops start at row 1 because row 0 is the header. A grid with one row offers no
        ' HQtr, so the run ends with the connection closed.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            mcn.Close()
            Exit Function
        Else
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 Step 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 1) = 1 Then
                    If RepNote1 = "" Then
                        ' Each name is wrapped in single quotes, with any quote inside doubled,
                        ' for the SQL IN list. A name such as North's becomes 'North''s', and two
                        ' names give 'East','North''s'.
                        RepNote1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2), "'", "''") & "'"
                    Else
                        RepNote1 = RepNote1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2), "'", "''") & "'"
                    End If
                    DispHqr = DispHqr + 1
                    ChkCol = ChkCol + 1
                End If
            Next cnt
        End If

        ' When no HQtr is ticked, every row of MSHFlexGrid2 goes into the list, so an empty pick
        ' reports on all HQtrs.
        If ChkCol = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 Step 1
                If RepNote1 = "" Then
                    RepNote1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2), "'", "''") & "'"
                Else
                    RepNote1 = RepNote1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2), "'", "''") & "'"
                End If
                DispHqr = DispHqr + 1
            Next cnt
        End If

        With myform
            ChkCol = 0
            RepNote3 = ""
            .MSHFlexGrid1.Clear()
            ' Rows = 2 keeps row 0 for headers and leaves row 1 blank. Every report row is
            ' appended at the current Rows count, so the first section heading lands on row 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)

            DispMonth = 0

            ' Column 0 holds the section, area and HQtr names; the month columns and TOTAL are
            ' appended after it.
            .MSHFlexGrid1.set_TextMatrix(0, 0, "AREA / HQtr")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                mcn.Close()
                Exit Function
            Else
                For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1 Step 1
                    If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 1) = 1 Then
                        ' Each ticked month is appended at the current Cols count, with the month
                        ' text as its header. The fill loop finds a record's column by comparing
                        ' sMonth with these headers. RepNote3 is rebuilt here as the quoted IN
                        ' list, such as 'Jan 24','Feb 24'.
                        j1 = .MSHFlexGrid1.get_Cols
                        .MSHFlexGrid1.set_Cols(j1 + 1)
                        .MSHFlexGrid1.set_TextMatrix(0, j1, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2))
                        .MSHFlexGrid1.set_ColWidth(j1, 1500)
                        .MSHFlexGrid1.set_ColAlignment(j1, 7)
                        .MSHFlexGrid1.set_ColAlignmentFixed(j1, 7)
                        DispMonth = DispMonth + 1
                        If RepNote3 = "" Then
                            RepNote3 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2), "'", "''") & "'"
                        Else
                            RepNote3 = RepNote3 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2), "'", "''") & "'"
                        End If
                        DispHqr = DispHqr + 1
                        ChkCol = ChkCol + 1
                    End If
                Next cnt
            End If

            ' When no month is ticked, every month offered becomes a column, in the same way as
            ' above.
            If ChkCol = 0 Then
                For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1 Step 1
                    j1 = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(j1 + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, j1, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2))
                    .MSHFlexGrid1.set_ColWidth(j1, 1500)
                    .MSHFlexGrid1.set_ColAlignment(j1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(j1, 7)
                    DispMonth = DispMonth + 1
                    If RepNote3 = "" Then
                        RepNote3 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2), "'", "''") & "'"
                    Else
                        RepNote3 = RepNote3 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2), "'", "''") & "'"
                    End If
                    DispHqr = DispHqr + 1
                Next cnt
            End If

            ' TOTAL is always the last column. The fill loop finds it as Cols - 1, and the month
            ' search never matches it because its header is not a month text.
            j1 = .MSHFlexGrid1.get_Cols
            .MSHFlexGrid1.set_Cols(j1 + 1)
            .MSHFlexGrid1.set_TextMatrix(0, j1, "TOTAL")
            .MSHFlexGrid1.set_ColWidth(j1, 1500)
            .MSHFlexGrid1.set_ColAlignment(j1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(j1, 7)
            ' ReDim with upper bound DispMonth gives DispMonth + 1 slots, one per month column
            ' plus one for TOTAL, and grid column c uses slot c - 1. With 3 months, columns 1 to 3
            ' use slots 0 to 2 and TOTAL in column 4 uses slot 3. DADetail holds the current
            ' area's sums and DADetail1 the current section's.
            ReDim DADetail(DispMonth)
            ReDim DADetail1(DispMonth)

            ' PrevMonth is the month before cdt1 in 'MMM yy' form, and only the SEC SALE opening
            ' stock query uses it. For a start date of 15 Jan 24, DateAdd gives 15 Dec 23 and
            ' PrevMonth is 'Dec 23'.
            PrevDate = DateAdd("M", -1, cdt1)
            PrevMonth = Format(CDate(PrevDate), "MMM yy")

            ' Every query returns the same nine columns so that they can be joined by UNION. Type3
            ' is unique to each query, Type1 orders the sections, Type is the section title, and
            ' Type2 says how the amount is applied. sMonth matches a column header, Sdate (yyyyMM)
            ' sorts months in time order, then come Area, Hqr and Amount. RepNote2 starts with
            ' this query, whose rows are tagged 'M', and each chosen section is appended to it.
            RepNote2 = "SELECT '0' As Type3,'0' As Type1,'REPORT FOR TARGET' As Type,'M' As Type2,Format(target.targetmonth,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(target.targetmonth,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, " & "Sum(targetdetail.quantity*targetdetail.rate) AS Amount FROM (target LEFT " & vbCrLf & vbCrLf _
                    & "JOIN targetdetail ON target.targetno = targetdetail.targetno) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON target.districtno = " & vbCrLf & vbCrLf _
                    & "district.districtno Where Format(target.targetmonth,'MMM yy') In (" & RepNote3 & ") And val(district.districtno) = '0' GROUP BY target.targetmonth, area.areaname, " & vbCrLf & vbCrLf _
                    & "district.districtname"

            ' The target amount per HQtr and month is the sum of quantity times rate over the
            ' target lines, limited to the ticked months and HQtrs.
            RepNote11 = "SELECT '1' As Type3,'1' As Type1,'REPORT FOR TARGET' As Type,'A' As Type2,Format(target.targetmonth,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(target.targetmonth,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(targetdetail.quantity*targetdetail.rate) AS Amount FROM (target LEFT " & vbCrLf & vbCrLf _
                    & "JOIN targetdetail ON target.targetno = targetdetail.targetno) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON target.districtno = " & vbCrLf & vbCrLf _
                    & "district.districtno Where Format(target.targetmonth,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") GROUP BY target.targetmonth, " & vbCrLf & vbCrLf _
                    & "area.areaname, district.districtname"

            '= PRIMARY =
            RepNote5 = "SELECT '2' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As " & vbCrLf & vbCrLf _
                    & "Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON " & vbCrLf & vbCrLf _
                    & "Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict " & vbCrLf & vbCrLf _
                    & "= district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), area.areaname, " & vbCrLf & vbCrLf _
                    & "district.districtname"

            ' Primary amounts are quantity times rate less discount per invoice line. An invoice
            ' is placed on an HQtr through its party's Partydistrict. The Sale form of the query
            ' is in RepNote5 and the Transferout form is here in RepNote4.
            RepNote4 = "SELECT '3' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(Transferout.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCrLf & vbCrLf _
                    & "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCrLf & vbCrLf _
                    & "Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format" & vbCrLf & vbCrLf _
                    & "(Transferout.Invdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), area.areaname, district.districtname"

            ' RepNote5 and RepNote4 are overwritten by the next sections, so the primary choice
            ' must be copied into RepNote10 here, before that happens.
            If ChkI = 1 Then
                RepNote10 = RepNote5
            Else
                If ChkI = 2 Then
                    RepNote10 = RepNote4
                Else
                    If ChkI = 3 Then
                        RepNote10 = RepNote5 & " UNION " & RepNote4
                    End If
                End If
            End If

            '= CREDIT NOTE =
            RepNote9 = "SELECT '4' As Type3,'3' As Type1,'REPORT FOR CREDIT NOTE' As Type,'A' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(Credit.Creditdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT " & vbCrLf & vbCrLf _
                    & "JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = " & vbCrLf & vbCrLf _
                    & "area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") " & vbCrLf & vbCrLf _
                    & "GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), area.areaname, district.districtname"

            '= NET SALE =
            RepNote5 = "SELECT '5' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') " & vbCrLf & vbCrLf _
                    & "As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail " & vbCrLf & vbCrLf _
                    & "ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON " & vbCrLf & vbCrLf _
                    & "Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") GROUP BY " & vbCrLf & vbCrLf _
                    & "Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), area.areaname, district.districtname"

            ' NET SALE reuses the primary invoice queries under Type1 4 and gives each one its own
            ' Type3.
            RepNote4 = "SELECT '6' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(Transferout.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCrLf & vbCrLf _
                    & "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCrLf & vbCrLf _
                    & "Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format" & vbCrLf & vbCrLf _
                    & "(Transferout.Invdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), area.areaname, district.districtname"

            ' Credit note rows are tagged 'B' so that the fill loop subtracts them. Each NET SALE
            ' month therefore shows invoice amounts less credit amounts (Amount less discount).
            RepNote8 = "SELECT '7' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(Credit.Creditdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT " & vbCrLf & vbCrLf _
                    & "JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = " & vbCrLf & vbCrLf _
                    & "area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") " & vbCrLf & vbCrLf _
                    & "GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), area.areaname, district.districtname"

            ' The net sale choice is copied into RepNote7 before RepNote5, RepNote4 and RepNote8
            ' are reused for SEC SALE.
            If ChkI = 1 Then
                RepNote7 = RepNote5 & " UNION " & RepNote8
            Else
                If ChkI = 2 Then
                    RepNote7 = RepNote4 & " UNION " & RepNote8
                Else
                    If ChkI = 3 Then
                        RepNote7 = RepNote5 & " UNION " & RepNote4 & " UNION " & RepNote8
                    End If
                End If
            End If


            '= SEC SALE =

            RepNote5 = "SELECT '8' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') " & vbCrLf & vbCrLf _
                    & "As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail " & vbCrLf & vbCrLf _
                    & "ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON " & vbCrLf & vbCrLf _
                    & "Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") GROUP BY " & vbCrLf & vbCrLf _
                    & "Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), area.areaname, district.districtname"

            ' The Transferout form of the SEC SALE invoice rows, under Type3 9, tagged 'A'.
            RepNote4 = "SELECT '9' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(Transferout.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCrLf & vbCrLf _
                    & "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCrLf & vbCrLf _
                    & "Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format" & vbCrLf & vbCrLf _
                    & "(Transferout.Invdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), area.areaname, district.districtname"

            ' In SEC SALE the sale and transfer rows are tagged 'A' and added, the credit rows 'B'
            ' and subtracted. The current inventory is tagged 'D' and subtracted.
            RepNote8 = "SELECT '10' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(Credit.Creditdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT " & vbCrLf & vbCrLf _
                    & "JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = " & vbCrLf & vbCrLf _
                    & "area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") " & vbCrLf & vbCrLf _
                    & "GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), area.areaname, district.districtname"

            ' The 'C' rows are inventory counted in PrevMonth only. Their sMonth matches no
            ' column, and their Sdate sorts before every report month, so for each HQtr they come
            ' first and only build OpenStock.
            RepNote12 = "SELECT '11' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'C' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(inventory.dateofinventory,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCrLf & vbCrLf _
                    & "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district " & vbCrLf & vbCrLf _
                    & "LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') = '" & PrevMonth & "' And " & vbCrLf & vbCrLf _
                    & "district.districtname In (" & RepNote1 & ") GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), area.areaname, district.districtname"

            ' The 'D' rows are the inventory counted in each report month. They are taken off that
            ' month and carried as the next month's opening stock.
            RepNote6 = "SELECT '12' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'D' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(inventory.dateofinventory,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCrLf & vbCrLf _
                    & "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district " & vbCrLf & vbCrLf _
                    & "LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & RepNote3 & ") " & vbCrLf & vbCrLf _
                    & "And district.districtname In (" & RepNote1 & ") GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), area.areaname, district.districtname"

            'No counts will take place in this & query should use union
            If ChkI = 1 Then
                ' RepNote13 adds the credit, opening stock and closing stock queries to the
                ' invoice queries that ChkI picks. Because Type3 differs for each query, UNION,
                ' which drops duplicate rows, cannot merge two equal-looking rows that come from
                ' different queries.
                RepNote13 = RepNote5 & " UNION " & RepNote8 & " UNION " & RepNote12 & " UNION " & RepNote6
            Else
                If ChkI = 2 Then
                    RepNote13 = RepNote4 & " UNION " & RepNote8 & " UNION " & RepNote12 & " UNION " & RepNote6
                Else
                    If ChkI = 3 Then
                        RepNote13 = RepNote5 & " UNION " & RepNote4 & " UNION " & RepNote8 & " UNION " & RepNote12 & " UNION " & RepNote6
                    End If
                End If
            End If

            '= COLLECTION =
            RepNote14 = "SELECT '13' As Type3,'6' As Type1,'REPORT FOR COLLECTION' As Type,'A' As Type2,Format(Moneydetail.mdate,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(Moneydetail.mdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Moneydetail.Cramount) AS Amount FROM (Moneydetail LEFT JOIN Party On " & vbCrLf & vbCrLf _
                    & "Moneydetail.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format" & vbCrLf & vbCrLf _
                    & "(Moneydetail.mdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") GROUP BY Format(Moneydetail.mdate,'MMM yy'), Format(Moneydetail.mdate,'yyyyMM'), area.areaname, district.districtname"

            '= INVENTORY =
            RepNote15 = "SELECT '14' As Type3,'7' As Type1,'REPORT FOR INVENTORY' As Type,'A' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(inventory.dateofinventory,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCrLf & vbCrLf _
                    & "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district " & vbCrLf & vbCrLf _
                    & "LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & RepNote3 & ") " & vbCrLf & vbCrLf _
                    & "And district.districtname In (" & RepNote1 & ") GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), area.areaname, district.districtname"

            '= OUTSTANDING =
            RepNote5 = "SELECT '15' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(Sale.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Sale.gross - Sale.Paid) AS Amount FROM (Sale LEFT JOIN Party On Sale.Pcode = " & vbCrLf & vbCrLf _
                    & "Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In " & vbCrLf & vbCrLf _
                    & "(" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") And Sale.Gross > Sale.Paid GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), area.areaname, district.districtname"

            ' Outstandings sum Gross less Paid, only over invoices where Gross exceeds Paid,
            ' grouped by invoice month. The Transferout form is here and the Sale form is in
            ' RepNote5.
            RepNote4 = "SELECT '16' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format" & vbCrLf & vbCrLf _
                    & "(Transferout.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Transferout.Gross - Transferout.Paid) AS Amount FROM (Transferout " & vbCrLf & vbCrLf _
                    & "LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & vbCrLf & vbCrLf _
                    & "Where Format(Transferout.Invdate,'MMM yy') In (" & RepNote3 & ") And district.districtname In (" & RepNote1 & ") And Transferout.Gross > Transferout.Paid GROUP BY " & vbCrLf & vbCrLf _
                    & "Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), area.areaname, district.districtname"

            ' RepNote8 held the SEC SALE credit query, but RepNote13 already holds its own copy of
            ' that query, so reusing RepNote8 here for the outstandings choice is harmless.
            If ChkI = 1 Then
                RepNote8 = RepNote5
            Else
                If ChkI = 2 Then
                    RepNote8 = RepNote4
                Else
                    If ChkI = 3 Then
                        RepNote8 = RepNote5 & " UNION " & RepNote4
                    End If
                End If
            End If

            ' TypeSel becomes 5 when any section row is ticked. If it stays 0, the next loop takes
            ' every section, so an empty pick reports all eight.
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1 Step 1
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(cnt, 1) = 1 Then
                    TypeSel = 5
                    Exit For
                End If
            Next cnt

            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1 Step 1
                If TypeSel = 0 Or SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(cnt, 1) = 1 Then
                    ' The row number cnt picks the query: 1 target, 2 primary, 3 credit note, 4
                    ' net sale, 5 sec sale, 6 collection, 7 inventory, 8 outstandings. RepNote2
                    ' already holds the 'M' target query, so each pick is appended with UNION.
                    If cnt = 1 Then
                        If (RepNote2 = "") Then
                            RepNote2 = RepNote11
                        Else
                            RepNote2 = RepNote2 & " UNION " & RepNote11
                        End If
                    Else
                        If cnt = 2 Then
                            If (RepNote2 = "") Then
                                RepNote2 = RepNote10
                            Else
                                RepNote2 = RepNote2 & " UNION " & RepNote10
                            End If
                        Else
                            If cnt = 3 Then
                                If (RepNote2 = "") Then
                                    RepNote2 = RepNote9
                                Else
                                    RepNote2 = RepNote2 & " UNION " & RepNote9
                                End If
                            Else
                                If cnt = 4 Then
                                    If (RepNote2 = "") Then
                                        RepNote2 = RepNote7
                                    Else
                                        RepNote2 = RepNote2 & " UNION " & RepNote7
                                    End If
                                Else
                                    If cnt = 5 Then
                                        If (RepNote2 = "") Then
                                            RepNote2 = RepNote13
                                        Else
                                            RepNote2 = RepNote2 & " UNION " & RepNote13
                                        End If
                                    Else
                                        If cnt = 6 Then
                                            If (RepNote2 = "") Then
                                                RepNote2 = RepNote14
                                            Else
                                                RepNote2 = RepNote2 & " UNION " & RepNote14
                                            End If
                                        Else
                                            If cnt = 7 Then
                                                If (RepNote2 = "") Then
                                                    RepNote2 = RepNote15
                                                Else
                                                    RepNote2 = RepNote2 & " UNION " & RepNote15
                                                End If
                                            Else
                                                If cnt = 8 Then
                                                    If (RepNote2 = "") Then
                                                        RepNote2 = RepNote8
                                                    Else
                                                        RepNote2 = RepNote2 & " UNION " & RepNote8
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next cnt

            '**
            'Fetching Records...
            '**
            If SK_FrmCusparty.Check1.Checked = True Then
                ' StackFlag, taken from Check1, decides whether AREA TOTAL rows are written at
                ' area and section breaks.
                StackFlag = 1
            Else
                StackFlag = 0
            End If

            ' A fresh Recordset is created for the report query.
            rs = Nothing
            rs = New ADODB.Recordset

            ' The single pass below depends on this ORDER BY. Type1 keeps sections together, and
            ' Area and Hqr keep each HQtr's rows together. Sdate puts months in time order, with
            ' the 'C' rows of PrevMonth first, and Type2 runs A, B, C, D within a month. Any
            ' change to it breaks the break logic and the stock carry.
            rs.Open(RepNote2 & " Order By Type1,Area,Hqr,Sdate,Type2", mcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' With a static cursor, RecordCount gives the row count. With zero rows the loop is
            ' skipped, and the grid keeps only its headers.
            RecsCnt = rs.RecordCount
            If RecsCnt > 0 Then
                RecsAffected = rs.RecordCount
                Do While Not rs.EOF
                    ' AbsolutePosition is 1 for the first record, which is when the progress call
                    ' below starts.
                    RecPos = rs.AbsolutePosition
                    RetLng1 = RecPos
                    RetStr2 = "Master Monthly [AREA / HQtr] Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' On the first record pmsSetProcess is called with the wait message and title,
                    ' and its result is kept in mProcessNo. On each later record pmsProcessStatus
                    ' is asked, and True stops the report, closing the recordset and the
                    ' connection.
                    If Val(RetLng1) = 1 Then
                        mProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", RetStr2)
                    Else
                        If pmsProcessStatus(mProcessNo, "") = True Then
                            rs.Close()
                            mcn.Close()
                            Exit Function
                        End If
                    End If
                    RetStr = "Gathering Information....."
                    ' A section break happens when the Type title changes. The 'M' target rows and
                    ' the HQtr target rows share one title, so they fall into one section even
                    ' though their Type1 differs.
                    MonthName = rs.Fields("Type").Value
                    If MonthName <> pType Then
                        ' Before the new section opens, the last area of the old section gets an
                        ' AREA TOTAL row from DADetail. This happens only when that area had more
                        ' than one HQtr row and Check1 was ticked; an area with one HQtr gets
                        ' none.
                        If DispHqrName > 1 Then
                            If StackFlag = 1 Then
                                RetLng = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = RetLng + 1
                                .MSHFlexGrid1.set_TextMatrix(RetLng, 0, "AREA TOTAL : ")
                                For cnt = 1 To .MSHFlexGrid1.get_Cols - 1 Step 1
                                    .MSHFlexGrid1.set_TextMatrix(RetLng, cnt, Format(Val(DADetail(cnt - 1)), "########0.00"))
                                Next cnt
                            End If
                        End If
                        ' DispArea counts every section and area heading written so far and is
                        ' never reset. The old section's total from DADetail1 is therefore written
                        ' at every section change except the first, under the pTotalName set when
                        ' that section opened.
                        If DispArea > 1 Then
                            RetLng = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = RetLng + 1
                            .MSHFlexGrid1.set_TextMatrix(RetLng, 0, pTotalName)

                            For cnt = 1 To .MSHFlexGrid1.get_Cols - 1 Step 1
                                .MSHFlexGrid1.set_TextMatrix(RetLng, cnt, Format(Val(DADetail1(cnt - 1)), "########0.00"))
                            Next cnt

                        End If
                        ' A blank row separates sections, except before the first one.
                        If DispArea > 0 Then
                            RetLng = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = RetLng + 1
                        End If

                        RetLng = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = RetLng + 1
                        ' The section heading is the Type text, with its name cell painted yellow.
                        .MSHFlexGrid1.set_TextMatrix(RetLng, 0, rs.Fields("Type").Value)
                        .MSHFlexGrid1.Row = RetLng
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                        ' pTotalName keeps the label for this section's total row, which is
                        ' written only at the next section break or after the last record.
                        If rs.Fields("Type").Value = "REPORT FOR TARGET" Then
                            pTotalName = "TARGET TOTAL"
                        End If

                        If rs.Fields("Type").Value = "REPORT FOR PRIMARY" Then
                            pTotalName = "PRIMARY TOTAL"
                        End If

                        If rs.Fields("Type").Value = "REPORT FOR CREDIT NOTE" Then
                            pTotalName = "CREDIT NOTE TOTAL"
                        End If

                        If rs.Fields("Type").Value = "REPORT FOR NET SALE" Then
                            pTotalName = "NET SALE TOTAL"
                        End If

                        If rs.Fields("Type").Value = "REPORT FOR SEC SALE" Then
                            pTotalName = "SEC SALE TOTAL"
                        End If

                        If rs.Fields("Type").Value = "REPORT FOR COLLECTION" Then
                            pTotalName = "COLLECTION TOTAL"
                        End If

                        If rs.Fields("Type").Value = "REPORT FOR INVENTORY" Then
                            pTotalName = "INVENTORY TOTAL"
                        End If

                        If rs.Fields("Type").Value = "REPORT FOR OUTSTANDINGS" Then
                            pTotalName = "OUTSTANDINGS TOTAL"
                        End If

                        ' Clearing the previous names forces a new area row and a new HQtr row for
                        ' this record, even when its area and HQtr equal the last ones of the old
                        ' section.
                        cAreaName = ""
                        pAreaName = ""
                        cHqrName = ""
                        pHqrName = ""

                        DispHqrName = 0

                        DispArea = DispArea + 1

                        ' Both arrays restart at zero for the new section.
                        For cnt = LBound(DADetail) To UBound(DADetail) Step 1
                            DADetail(cnt) = 0
                            DADetail1(cnt) = 0
                        Next cnt

                    End If

                    pType = rs.Fields("Type").Value

                    ' An empty Area is compared as UNKNOWN AREA, but the area row written below
                    ' shows the raw field value.
                    If rs.Fields("Area").Value <> "" Then
                        cAreaName = rs.Fields("Area").Value
                    Else
                        cAreaName = "UNKNOWN AREA"
                    End If
                    If cAreaName <> pAreaName Then

                        ' The same AREA TOTAL rule as at a section break, here written in bold.
                        ' DADetail still holds the area that is being left.
                        If DispHqrName > 1 Then
                            If StackFlag = 1 Then
                                RetLng = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = RetLng + 1
                                .MSHFlexGrid1.row = RetLng
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(RetLng, 0, "AREA TOTAL : ")
                                For cnt = 1 To .MSHFlexGrid1.get_Cols - 1 Step 1
                                    .MSHFlexGrid1.row = RetLng
                                    .MSHFlexGrid1.col = cnt
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(RetLng, cnt, Format(Val(DADetail(cnt - 1)), "########0.00"))
                                Next cnt
                            End If
                        End If

                        RetLng = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = RetLng + 1
                        .MSHFlexGrid1.set_TextMatrix(RetLng, 0, rs.Fields("Area").Value)
                        .MSHFlexGrid1.Row = RetLng
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True

                        ' Clearing pHqrName forces a new HQtr row for the first record of the new
                        ' area.
                        cHqrName = ""
                        pHqrName = ""

                        DispHqrName = 0
                        DispArea = DispArea + 1

                        ' Only the area sums are cleared; DADetail1 keeps adding across areas
                        ' until the section ends.
                        For cnt = LBound(DADetail) To UBound(DADetail) Step 1
                            DADetail(cnt) = 0
                        Next cnt

                    End If
                    ' pAreaName keeps the substituted name, so the next record compares against
                    ' the same value.
                    If rs.Fields("Area").Value <> "" Then
                        pAreaName = rs.Fields("Area").Value
                    Else
                        pAreaName = "UNKNOWN AREA"
                    End If

                    ' An empty Hqr is compared as UNKNOWN HQR, while the HQtr row shows the raw
                    ' field value.
                    If rs.Fields("Hqr").Value <> "" Then
                        cHqrName = rs.Fields("Hqr").Value
                    Else
                        cHqrName = "UNKNOWN HQR"
                    End If

                    If cHqrName <> pHqrName Then

                        ' RetLng now points at this HQtr row and stays there until the next HQtr
                        ' row is made. Every fill below writes to RetLng, which is why area and
                        ' section breaks always force a new HQtr row before any amount is added.
                        RetLng = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = RetLng + 1
                        .MSHFlexGrid1.set_TextMatrix(RetLng, 0, rs.Fields("Hqr").Value)

                        MonthDispColumn = ""
                        pMonth = ""

                        ' MonthTotal 0 means that no column has been found yet for this HQtr.
                        ' OpenAdded and OpenStock restart so that one HQtr's stock never carries
                        ' into the next.
                        MonthTotal = 0
                        OpenAdded = 0
                        OpenStock = 0

                        ' Every month cell and the TOTAL cell start at 0.00, so HQtrs with no rows
                        ' for a month still show a number.
                        For cnt = 1 To .MSHFlexGrid1.get_Cols - 1 Step 1
                            .MSHFlexGrid1.set_TextMatrix(RetLng, cnt, "0.00")
                        Next cnt

                        ' DispHqrName counts the HQtr rows in the current area; the AREA TOTAL
                        ' checks need more than one.
                        DispHqrName = DispHqrName + 1

                    End If

                    If rs.Fields("Hqr").Value <> "" Then
                        pHqrName = rs.Fields("Hqr").Value
                    Else
                        pHqrName = "UNKNOWN HQR"
                    End If

                    MonthDispColumn = rs.Fields("sMonth").Value
                    ' The header search runs only when sMonth changes. If no header matches, as
                    ' for the 'C' rows of PrevMonth, MonthTotal keeps its last value, which is 0
                    ' right after a new HQtr row.
                    If MonthDispColumn <> pMonth Then
                        For cnt = 1 To .MSHFlexGrid1.get_Cols - 1 Step 1
                            ColHeader = .MSHFlexGrid1.get_TextMatrix(0, cnt)
                            ' The comparison is trimmed and case-blind. For sMonth 'Feb 24'
                            ' against headers 'Jan 24', 'Feb 24', 'Mar 24' and 'TOTAL', it stops
                            ' at column 2, so MonthTotal is 2 and the array slot is 1.
                            If LTrim(RTrim(UCase(MonthDispColumn))) = LTrim(RTrim(UCase(ColHeader))) Then
                                MonthTotal = cnt
                                Exit For
                            End If
                        Next cnt

                    End If
                    pMonth = rs.Fields("sMonth").Value

                    ' Every branch below uses mAmount through Val, so the cells, which are text,
                    ' and the arrays are summed as numbers.
                    mAmount = rs.Fields("Amount").Value

                    'Fill Data
                    If MonthTotal > 0 Then
                        ' Type1 5 is the SEC SALE section. The stock carried so far ('C' rows, then
                        ' the month before's 'D' rows) is added to each month column as its opening
                        ' by the first row of that month. OpenAdded holds the column that took it.
                        If rs.Fields("Type1").Value = 5 Then
                            ' Example for one HQtr: a C row of 500 sets OpenStock to 500. The
                            ' first Jan row finds OpenAdded 0, so 500 goes to the Jan and TOTAL
                            ' cells and OpenStock returns to 0. Jan A 1000, B 100 and D 300 then
                            ' leave Jan at 500 + 1000 - 100 - 300 = 1100 and OpenStock at 300,
                            ' which the first Feb row adds to Feb. If a month has no rows, the
                            ' stock waits for the next month that has one.
                            If OpenAdded <> MonthTotal Then
                                .MSHFlexGrid1.set_TextMatrix(RetLng, MonthTotal, Format(Val(.MSHFlexGrid1.get_TextMatrix(RetLng, MonthTotal)) + Val(OpenStock), "########0.00"))
                                DADetail(MonthTotal - 1) = Val(DADetail(MonthTotal - 1)) + Val(OpenStock)
                                DADetail1(MonthTotal - 1) = Val(DADetail1(MonthTotal - 1)) + Val(OpenStock)
                                ' ColDI is the TOTAL column, so the opening stock also counts in
                                ' the HQtr's row total and in both totals arrays.
                                ColDI = .MSHFlexGrid1.get_Cols - 1
                                .MSHFlexGrid1.set_TextMatrix(RetLng, ColDI, Format(Val(.MSHFlexGrid1.get_TextMatrix(RetLng, ColDI)) + Val(OpenStock), "########0.00"))
                                DADetail(ColDI - 1) = Val(DADetail(ColDI - 1)) + Val(OpenStock)
                                DADetail1(ColDI - 1) = Val(DADetail1(ColDI - 1)) + Val(OpenStock)
                                OpenAdded = MonthTotal
                                OpenStock = 0
                            End If
                        End If
                        ' 'A' rows add mAmount to the month cell and the TOTAL cell of the HQtr
                        ' row and to both arrays. Type2 values other than A, B, C and D, such as
                        ' the 'M' target rows, match no branch and add nothing.
                        If rs.Fields("Type2").Value = "A" Then

                            '******* Target Value *******
                            .MSHFlexGrid1.set_TextMatrix(RetLng, MonthTotal, Val(.MSHFlexGrid1.get_TextMatrix(RetLng, MonthTotal)) + Val(mAmount))
                            ' The cell is first written as a plain sum, then rewritten with
                            ' '########0.00', which always shows two decimals and at least one
                            ' integer digit, so 1500 becomes 1500.00.
                            .MSHFlexGrid1.set_TextMatrix(RetLng, MonthTotal, Format(Val(.MSHFlexGrid1.get_TextMatrix(RetLng, MonthTotal)), "########0.00"))
                            '1Area Total
                            DADetail(MonthTotal - 1) = Val(DADetail(MonthTotal - 1)) + Val(mAmount)
                            '2Area Total
                            DADetail1(MonthTotal - 1) = Val(DADetail1(MonthTotal - 1)) + Val(mAmount)
                            '******* TOTAL *******
                            ColDI = .MSHFlexGrid1.get_Cols - 1
                            ' The row's TOTAL cell gets the same amount, so it stays equal to the
                            ' sum of its month cells.
                            .MSHFlexGrid1.set_TextMatrix(RetLng, ColDI, Val(.MSHFlexGrid1.get_TextMatrix(RetLng, ColDI)) + Val(mAmount))
                            .MSHFlexGrid1.set_TextMatrix(RetLng, ColDI, Format(Val(.MSHFlexGrid1.get_TextMatrix(RetLng, ColDI)), "########0.00"))
                            DADetail(ColDI - 1) = Val(DADetail(ColDI - 1)) + Val(mAmount)
                            DADetail1(ColDI - 1) = Val(DADetail1(ColDI - 1)) + Val(mAmount)
                        Else
                            ' 'B' rows are the credit note rows; they take the amount off the same
                            ' cells and slots that an 'A' row would add to.
                            If rs.Fields("Type2").Value = "B" Then

                                .MSHFlexGrid1.set_TextMatrix(RetLng, MonthTotal, Val(.MSHFlexGrid1.get_TextMatrix(RetLng, MonthTotal)) - Val(mAmount))
                                .MSHFlexGrid1.set_TextMatrix(RetLng, MonthTotal, Format(Val(.MSHFlexGrid1.get_TextMatrix(RetLng, MonthTotal)), "########0.00"))
                                '1Area Total
                                DADetail(MonthTotal - 1) = Val(DADetail(MonthTotal - 1)) - Val(mAmount)
                                '2Area Total
                                DADetail1(MonthTotal - 1) = Val(DADetail1(MonthTotal - 1)) - Val(mAmount)
                                '******* TOTAL *******
                                ColDI = .MSHFlexGrid1.get_Cols - 1
                                .MSHFlexGrid1.set_TextMatrix(RetLng, ColDI, Val(.MSHFlexGrid1.get_TextMatrix(RetLng, ColDI)) - Val(mAmount))
                                .MSHFlexGrid1.set_TextMatrix(RetLng, ColDI, Format(Val(.MSHFlexGrid1.get_TextMatrix(RetLng, ColDI)), "########0.00"))
                                DADetail(ColDI - 1) = Val(DADetail(ColDI - 1)) - Val(mAmount)
                                DADetail1(ColDI - 1) = Val(DADetail1(ColDI - 1)) - Val(mAmount)
                            Else
                                ' A 'C' row that does find a column still changes no cell; it only
                                ' grows OpenStock for the next opening.
                                If rs.Fields("Type2").Value = "C" Then 'Inventory Start

                                    OpenStock = Val(OpenStock) + Val(mAmount)

                                Else
                                    ' 'D' rows take off the current inventory like a 'B' row, and
                                    ' they also add it to OpenStock.
                                    If rs.Fields("Type2").Value = "D" Then
                                        .MSHFlexGrid1.set_TextMatrix(RetLng, MonthTotal, Val(.MSHFlexGrid1.get_TextMatrix(RetLng, MonthTotal)) - Val(mAmount))
                                        .MSHFlexGrid1.set_TextMatrix(RetLng, MonthTotal, Format(Val(.MSHFlexGrid1.get_TextMatrix(RetLng, MonthTotal)), "########0.00"))
                                        '1Area Total
                                        DADetail(MonthTotal - 1) = Val(DADetail(MonthTotal - 1)) - Val(mAmount)

                                        '2Area Total
                                        DADetail1(MonthTotal - 1) = Val(DADetail1(MonthTotal - 1)) - Val(mAmount)

                                        OpenStock = Val(OpenStock) + Val(mAmount)

                                        '******* TOTAL *******
                                        ColDI = .MSHFlexGrid1.get_Cols - 1

                                        .MSHFlexGrid1.set_TextMatrix(RetLng, ColDI, Val(.MSHFlexGrid1.get_TextMatrix(RetLng, ColDI)) - Val(mAmount))
                                        .MSHFlexGrid1.set_TextMatrix(RetLng, ColDI, Format(Val(.MSHFlexGrid1.get_TextMatrix(RetLng, ColDI)), "########0.00"))
                                        DADetail(ColDI - 1) = Val(DADetail(ColDI - 1)) - Val(mAmount)
                                        DADetail1(ColDI - 1) = Val(DADetail1(ColDI - 1)) - Val(mAmount)

                                    End If
                                End If

                            End If
                        End If
                    Else
                        ' While no column has been found for this HQtr, only 'C' rows are kept, in
                        ' OpenStock; 'A', 'B' and 'D' rows in that state change nothing.
                        If rs.Fields("Type2").Value = "C" Then 'Inventory Start

                            OpenStock = Val(OpenStock) + Val(mAmount)

                        End If
                    End If

                    rs.MoveNext()
                Loop

                ' After the last record, the rows that the next break would have written are
                ' written here: the final AREA TOTAL under the same rule, then the final section
                ' total.
                If DispHqrName > 1 Then
                    If StackFlag = 1 Then
                        RetLng = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = RetLng + 1
                        .MSHFlexGrid1.row = RetLng
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(RetLng, 0, "AREA TOTAL : ")

                        For cnt = 1 To .MSHFlexGrid1.get_Cols - 1 Step 1
                            .MSHFlexGrid1.row = RetLng
                            .MSHFlexGrid1.col = cnt
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(RetLng, cnt, Format(Val(DADetail(cnt - 1)), "########0.00"))
                        Next cnt
                    End If
                End If

                If DispArea > 1 Then
                    RetLng = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = RetLng + 1
                    ' Two rows are added. The first stays blank as a separator, and the second
                    ' takes the last section's total from DADetail1, painted yellow across the
                    ' row.
                    RetLng = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = RetLng + 1
                    .MSHFlexGrid1.row = RetLng
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(RetLng, 0, pTotalName)

                    For cnt = 1 To .MSHFlexGrid1.get_Cols - 1 Step 1
                        .MSHFlexGrid1.row = RetLng
                        .MSHFlexGrid1.col = cnt
                        .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(RetLng, cnt, Format(Val(DADetail1(cnt - 1)), "########0.00"))
                    Next cnt

                End If

            End If

            ' The recordset is closed only when it is still open, since the cancel path inside the
            ' loop closes it itself.
            If Not IsNothing(rs) Then
                If (rs.State = ADODB.ObjectStateEnum.adStateOpen) Then
                    rs.Close()
                End If
                rs = Nothing
            End If

            ' One blank row is added at the bottom. FixedRows = 1 keeps only the header row fixed,
            ' and the current cell moves to row 1, column 1, the blank row below the headers.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' The title label turns bold with its current font name and size kept.
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, System.Drawing.FontStyle.Bold)
            .Label3.Text = "Master Monthly [AREA / HQtr] Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "|| Master Monthly HQtr Wise (Other Report) ||"
            ' pmsCloseProcess gets the number from pmsSetProcess. When there were no records,
            ' mProcessNo is still 0 here.
            pmsCloseProcess(mProcessNo)
            .Show()
            ' WriteUserlog gets the form caption and at most the first 200 characters of the title
            ' label.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), "", "")
        End With

        ' The connection is closed on the normal path too; rs was already closed and released
        ' above.
        mcn.Close()
        rs = Nothing
        GC.Collect()

    End Function
End Class
