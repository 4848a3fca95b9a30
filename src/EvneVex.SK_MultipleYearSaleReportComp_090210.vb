' Builds a multi-year comparative sales report in the form's MSHFlexGrid, with one query run per
' accounting-period connection in M_Con. It first lays out the grid headers: either one
' quantity/AMT column pair per calendar month label (when P_Rt2 > 0) or one pair per period, then
' optional TOTAL columns and two narrow key columns at the far right. Each period's Jet SQL union
' of sales and/or transfer-out rows is then added into grid rows keyed by company, group,
' salesperson or product. The grid is sorted on the hidden key, and duplicate rows are merged
' bottom-up. A grand TOTAL, yellow group headings, blank separator rows and per-group subtotals
' are then inserted before the hidden columns are dropped.
Imports ADODB
Imports System.Drawing
Partial Public Class EvneVex

    ''' <summary>
    ''' myform must expose MSHFlexGrid1 and Label3 and is used late-bound. M_Con, M_ConCdt1 and
    ''' M_ConCdt2 are parallel arrays: connection j holds the data for the period M_ConCdt1(j) to
    ''' M_ConCdt2(j). cdt1 and cdt2 give the day/month window that is compared across periods. The
    ''' incoming p_Dt1 and p_Dt2 values are overwritten for each period. P_Rt1, P_Rt44 and P_Rt55
    ''' choose company, group or salesperson grouping. P_Rt3 puts that name in column 0 instead of
    ''' the product, and P_RTYPE chooses which sources are unioned.
    ''' </summary>
    Public Sub SK_MultipleYearSaleReportComp_090210(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal groupnme As Object, ByVal spnme As Object, ByVal M_Con() As ADODB.Connection, ByVal M_ConCdt1() As Date, ByVal M_ConCdt2() As Date, ByVal P_TCOMP As Object, ByVal P_RTYPE As Object, ByVal P_Rt1 As Object, ByVal P_Rt2 As Object, ByVal P_Rt3 As Object, ByVal P_Rt44 As Object, ByVal P_Rt55 As Object, ByVal P_NarrationP1 As Object, ByVal P_NarrationP As Object, ByVal loginoperator As String)
        ' With Resume Next, every runtime error is skipped and the next statement runs. A failing
        ' query or grid call therefore leaves a partly filled grid without any error message.
        On Error Resume Next
        Dim AmpraRow As Object, j As Object, M_ConStrYear As Object, IMth As Object, AcctmonthYear As Date, sMth As Object
        Dim AcctmonthYearStr As Object, AcctmonthYearStr1 As String, AcctmonthYearStrSec As Date, sMthSec As Object
        Dim Wild As Object, Wildrstt As Object
        Dim arrwild As Object, arrwildsplit As Object, strarrwildsplit As Object, MCols As Object, GetMonthValue As Object
        Dim StrMonthVal As Object, sMthstr As Object
        Dim p As Object, q As Object, GTrow As Object, GtCol As Object, GtrowAmt As Object, FCol As Object
        Dim rowcnt As Object, arr1() As Object, arrsplit() As Object, strarrsplit As Object, arr2() As Object, arrsplit2() As Object, strarrsplit2 As Object
        Dim tmpdate As Date, tmpdate1 As Date, tmpdatesec As Date
        Dim IDay As Object, CYr As Object, IMthSec As Object, IDaySec As Object, CYrSec As Object
        Dim TotalPcode As Object, TotalRecordCount As Object, TotalRecord As Object
        Dim strSearchP1 As Object, ComparByFlt As Object, cComparByFlt As Object
        Dim Field_ComparByStr As Object, PcodeCmbyFlt As Object, cPcodeCmbyFlt As Object
        Dim strsql As Object, MNTHSTR As Object, StrTwo As Object, strthree As Object, totrecord As Object
        Dim CompProName As Object, CompProName1 As Object, CompProNameAll As Object, PreCompProName As Object
        Dim m_row As Object, m_tmpdate As Object, disptype As Integer
        Dim m_l As Object, m_tmpdate1 As Object, i As Object, searchyear As Object, M_Conyear As Object, ffl As Object, CtotQty As Object, CtotStr As Object
        Dim M_Date_Str As Object, M_Date_Str1 As Object
        Dim Recamt As String, recsno As String, RECPNO As Object
        Dim RECTableName As String, strone As String
        Dim ord As Object
        Dim Msg_Rec As Object, MsgRecd As Object, Field_MsgRec As Object
        Dim tbstr As String
        Dim upperrows As Object
        Dim lowercols As Object
        Dim ki, kj As Object
        Dim rs1 As Object
        Dim ERptMsg As Object, M_Qty As Object, m_Amt As Object, ttyp As Object
        Dim MGrp As Object
        Dim m_AccMonthstr As Object, m_AccMonthstr1 As Object
        Dim ULimit As Object, BLimit As Object, DispRow As Object, ISrNo As Object
        Dim arr As Object
        Dim objerrorlog As New clsPmsErrorLog
        Dim conn1 As New ADODB.Connection
        ' conn1 is opened on constring and only closed at the end of the routine; the report
        ' queries run on the M_Con connections instead.
        conn1.Open(constring)
        Dim rstSum As New ADODB.Recordset
        If AmpraRow = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Every grid call below is late-bound through myform, so the member names must exist on
        ' the runtime form object.
        With myform
            ' Month mode: one column pair per calendar month label for each period, for example
            ' "APR 08" and "APR 09" side by side.
            If Val(P_Rt2) > 0 Then
                tmpdate = Format(cdt1, "dd/MM/yyyy")
                tmpdate1 = Format(cdt2, "dd/MM/yyyy")

                ' Walks cdt1 to cdt2 one month at a time and collects, for each period, the label
                ' of that period's month with the same month number. For example, an Apr–May
                ' window over periods Apr 08–Mar 09 and Apr 09–Mar 10 yields "Apr 08$Apr 09$May
                ' 08$May 09". The result is month-major, so the same month from different years
                ' ends up adjacent.
                Do Until tmpdate > tmpdate1
                    IMth = Format(tmpdate, "MM")
                    For j = LBound(M_Con) To UBound(M_Con)
                        AcctmonthYearStr = ""
                        AcctmonthYear = M_ConCdt1(j)
                        AcctmonthYearStrSec = M_ConCdt2(j)
                        ' The scan stops before M_ConCdt2(j) is reached. A period with no matching
                        ' month number adds nothing, so a period can contribute fewer labels than
                        ' the window has months.
                        Do While AcctmonthYear < AcctmonthYearStrSec
                            IMthSec = Format(AcctmonthYear, "MM")
                            If Val(IMth) = Val(IMthSec) Then
                                AcctmonthYearStr = Format(AcctmonthYear, "MMM yy")
                                Exit Do
                            End If
                            AcctmonthYear = DateAdd("m", 1, AcctmonthYear)
                        Loop
                        If AcctmonthYearStr <> "" Then
                            ' Wild starts unset, which compares equal to "", so the first label is
                            ' taken without a leading "$" separator.
                            If Wild = "" Then
                                Wild = AcctmonthYearStr
                            Else
                                Wild = Wild & "$" & AcctmonthYearStr
                            End If

                            ' Wildrstt is the same labels as a quoted, comma-separated list, ready
                            ' to drop into the SQL In (...) filters on Format(Invdate,'MMM YY')
                            ' below.
                            If Wildrstt = "" Then
                                Wildrstt = "'" & AcctmonthYearStr & "'"
                            Else
                                Wildrstt = Wildrstt & ",'" & AcctmonthYearStr & "'"
                            End If
                        End If
                    Next

                    tmpdate = DateAdd("m", 1, tmpdate)
                Loop
                arrwild = Split(Wild, "$")
                ' Rows = 2 creates header row 0 and an empty row 1. Data rows are appended from
                ' row 2, which is why the later loops stop at row 2.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(1)

                ' With P_Rt3 set, column 0 carries the company/group/salesperson name rather than
                ' the product name.
                If Val(P_Rt3) > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY NAME")
                Else
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
                End If
                .MSHFlexGrid1.set_ColWidth(0, 3000)
                ' Alignment 1 is flexAlignLeftCenter, and the numeric columns below use 7,
                ' flexAlignRightCenter.
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

                ' arrwildsplit indexes into each label's comma-split pieces; it starts at 0, the
                ' only piece a label can have.
                arrwildsplit = 0
                For j = LBound(arrwild) To UBound(arrwild)
                    ' The labels contain no commas, so each split gives a single element, and
                    ' StrMonthVal is just the label itself.
                    strarrwildsplit = Split(arrwild(j), ",")
                    StrMonthVal = strarrwildsplit(arrwildsplit)

                    MCols = .MSHFlexGrid1.get_Cols


                    ' Each label gets two columns: the label column holds the quantity, and the
                    ' following "AMT" column holds the amount. Row filling relies on this pairing
                    ' when it writes to ki and ki + 1.
                    .MSHFlexGrid1.set_Cols(MCols + 2)
                    .MSHFlexGrid1.set_TextMatrix(0, MCols, UCase(StrMonthVal))
                    .MSHFlexGrid1.set_ColWidth(MCols, 1800)
                    .MSHFlexGrid1.set_ColAlignment(MCols, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(MCols, 1)
                    .MSHFlexGrid1.set_TextMatrix(0, MCols + 1, "AMT")
                    .MSHFlexGrid1.set_ColWidth(MCols + 1, 1500)
                    .MSHFlexGrid1.set_ColAlignment(MCols + 1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(MCols + 1, 1)

                    ' At the last label, j is set to -1 and the piece index advances to 1. Because
                    ' index 1 exceeds UBound 0, the check below exits, so the headers are written
                    ' in a single pass over arrwild.
                    If j = UBound(arrwild) Then
                        j = 0 - 1
                        arrwildsplit = arrwildsplit + 1
                    End If
                    If arrwildsplit > UBound(strarrwildsplit) Then
                        Exit For
                    End If
                Next

                ' A TOTAL pair is only worth adding when more than one connection or more than one
                ' month label exists; GetMonthValue also gates the total updates while rows are
                ' filled.
                If UBound(M_Con) > 0 Or UBound(arrwild) > 0 Then
                    GetMonthValue = 1
                Else
                    GetMonthValue = 0
                End If

                If Val(GetMonthValue) > 0 Then
                    MCols = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(MCols + 2)
                    .MSHFlexGrid1.set_TextMatrix(0, MCols, "TOTAL")
                    .MSHFlexGrid1.set_ColWidth(MCols, 1500)
                    .MSHFlexGrid1.set_ColAlignment(MCols, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(MCols, 1)
                End If


                ' When no TOTAL pair was added, MCols still points at the last month pair, so
                ' these lines only rewrite that pair's existing AMT header and settings.
                .MSHFlexGrid1.set_TextMatrix(0, MCols + 1, "AMT")
                .MSHFlexGrid1.set_ColWidth(MCols + 1, 1500)
                .MSHFlexGrid1.set_ColAlignment(MCols + 1, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(MCols + 1, 1)
            Else
                ' Period mode: one column pair per connection, headed by the period range.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(1)
                If Val(P_Rt3) > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY NAME")
                Else
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
                End If
                .MSHFlexGrid1.set_ColWidth(0, 3000)
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                For j = LBound(M_Con) To UBound(M_Con)
                    AcctmonthYearStr1 = Format(M_ConCdt1(j), "MMM yy") & "-" & Format(M_ConCdt2(j), "MMM yy")
                    MCols = .MSHFlexGrid1.get_Cols

                    .MSHFlexGrid1.set_Cols(MCols + 2)
                    .MSHFlexGrid1.set_TextMatrix(0, MCols, UCase(AcctmonthYearStr1))
                    .MSHFlexGrid1.set_ColWidth(MCols, 2000)
                    .MSHFlexGrid1.set_ColAlignment(MCols, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(MCols, 1)
                    .MSHFlexGrid1.ColData(MCols, j + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, MCols + 1, "AMT")
                    .MSHFlexGrid1.set_ColWidth(MCols + 1, 1800)
                    .MSHFlexGrid1.set_ColAlignment(MCols + 1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(MCols + 1, 1)
                    .MSHFlexGrid1.ColData(MCols + 1, j + 1)
                Next j

                ' In period mode, TOTAL columns are added only when there is more than one
                ' connection.
                If UBound(M_Con) > 0 Then
                    GetMonthValue = 1
                Else
                    GetMonthValue = 0
                End If

                If Val(GetMonthValue) > 0 Then
                    MCols = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(MCols + 2)
                    .MSHFlexGrid1.set_TextMatrix(0, MCols, "TOTAL")
                    .MSHFlexGrid1.set_ColWidth(MCols, 1500)
                    .MSHFlexGrid1.set_ColAlignment(MCols, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(MCols, 1)

                    .MSHFlexGrid1.set_TextMatrix(0, MCols + 1, "AMT")
                    .MSHFlexGrid1.set_ColWidth(MCols + 1, 1500)
                    .MSHFlexGrid1.set_ColAlignment(MCols + 1, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(MCols + 1, 1)


                End If
            End If
            ' Two near-invisible columns end every row. Cols-2 holds the grouping name
            ' (CompProName), which drives headings and subtotals. Cols-1 holds grouping name plus
            ' row label, which is the sort key. Both are removed again before display.
            MCols = .MSHFlexGrid1.get_Cols
            .MSHFlexGrid1.set_Cols(MCols + 2)

            .MSHFlexGrid1.set_ColWidth(MCols, 1)
            .MSHFlexGrid1.set_ColWidth(MCols + 1, 1)

            ' Each period is queried on its own connection, and its rows are added into the shared
            ' grid; PreCompProName and m_row carry over from one period to the next.
            For j = LBound(M_Con) To UBound(M_Con)


                ' The day and month come from cdt1/cdt2, and the years from the period bounds, so
                ' each period is filtered on the same calendar window.
                IMth = Format(cdt1, "MM")
                IDay = Format(cdt1, "dd")
                CYr = Format(M_ConCdt1(j), "yyyy")
                IMthSec = Format(cdt2, "MM")
                IDaySec = Format(cdt2, "dd")
                CYrSec = Format(M_ConCdt2(j), "yyyy")
                tmpdate = DateSerial(CYr, IMth, IDay)
                ' If the start falls before the period begins, it is moved a year later. For
                ' example, with period 1 Apr 2008–31 Mar 2009 and cdt1 = 15 Jan, 15 Jan 2008
                ' becomes 15 Jan 2009. With cdt2 = 20 Feb, the end stays 20 Feb 2009.
                If tmpdate < M_ConCdt1(j) Then tmpdate = DateAdd("yyyy", 1, tmpdate)
                ' The MM/dd/yyyy form is what Jet expects inside the #...# date literals used in
                ' the Between filters.
                p_Dt1 = Format(tmpdate, "MM/dd/yyyy")
                tmpdatesec = DateSerial(CYrSec, IMthSec, IDaySec)
                p_Dt2 = Format(tmpdatesec, "MM/dd/yyyy")
                ' The period label is used in period mode both as the Smonth value of every row
                ' and, through the header match, to find the target column.
                AcctmonthYearStr = Format(M_ConCdt1(j), "MMM yy") & "-" & Format(M_ConCdt2(j), "MMM yy")
                ' Type '1' query is restricted to sale.pcode 0 and product Pno1 0 and returns an
                ' empty Smonth. It is the first half of the union when P_RTYPE is 1 or 2.
                StrOne = "Select '1' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product,"
                StrOne = StrOne & "Sale.Invdate As Sdate,'' As Smonth, "
                StrOne = StrOne & "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount "
                StrOne = StrOne & "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On "
                StrOne = StrOne & "Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) "
                StrOne = StrOne & "LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode "
                StrOne = StrOne & "Where sale.pcode = (0) And Product.Pno1 = (0) "
                StrOne = StrOne & "Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"

                ' The filter is chosen in this order: group filter (P_Rt44 = 1), salesperson
                ' filter (P_Rt55 = 1), company only, then none. The group and salesperson filters
                ' apply only when the company list is also non-empty; otherwise that branch runs
                ' unfiltered by name.
                If Val(P_Rt44) = 1 Then
                    ' groupnme, spnme and P_TCOMP are inserted verbatim into In (...), so callers
                    ' must pass them as ready-made quoted, comma-separated lists.
                    If LTrim(RTrim(groupnme)) <> "" And LTrim(RTrim(P_TCOMP)) <> "" Then
                        ' Month mode filters on the month labels across all periods and returns
                        ' each row's own "MMM YY" as Smonth; period mode uses the Between window
                        ' and returns the fixed period label.
                        If Val(P_Rt2) > 0 Then
                            ' Type '2' rows are sales; each groups by product group, salesperson,
                            ' company, product and invoice date, summing quantity and quantity ×
                            ' rate − discount.
                            StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                            "Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, " & _
                             "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                              "From (((sale LEFT JOIN Saledetail ON sale.invno = Saledetail.invno)  LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) " & _
                               "LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode" & _
                                " Where Party.Pname In (" & P_TCOMP & ") and product.groupname In (" & groupnme & ") And Format(Sale.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                                 " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"
                            ' Type '3' rows are the same summary taken from Transferout and
                            ' Transferoutdetail.
                            strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                             "Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, " & _
                              "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                               "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                               " LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode" & _
                                " Where Party.Pname In (" & P_TCOMP & ") and product.groupname In (" & groupnme & ") And Format(Transferout.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                                  " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"


                        Else
                            StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                          "Sale.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                             "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                              "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1)" & _
                               " LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                                " LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode" & _
                                 " Where Party.Pname In (" & P_TCOMP & ") and product.groupname In (" & groupnme & ")" & _
                                 " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"

                            strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                              "Transferout.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                                 "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                                  "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On " & _
                                  "Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS " & _
                                  "SM ON Transferout.salespersonno = SM.pcode Where Party.Pname In (" & P_TCOMP & ") and product.groupname In (" & groupnme & ") " & _
                                 "And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"
                        End If
                    Else
                        If Val(P_Rt2) > 0 Then
                            StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                             "Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, " & _
                             "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                              "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode Where Format(Sale.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                               " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"

                            strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                              "Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, " & _
                                 "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                                  "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On " & _
                                   "Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode Where Format(Transferout.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                                  " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"
                        Else
                            StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                            "Sale.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                             "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                              "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1)" & _
                               " LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                                " LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode" & _
                                 " Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"
                            strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                              "Transferout.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                                 "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                                  "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On " & _
                                  "Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode" & _
                                  " Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"
                        End If
                    End If
                Else
                    ' Salesperson filtering matches SM.pname, the party looked up through
                    ' sale.salespersonno or Transferout.salespersonno.
                    If Val(P_Rt55) = 1 Then
                        If LTrim(RTrim(spnme)) <> "" And LTrim(RTrim(P_TCOMP)) <> "" Then
                            If Val(P_Rt2) > 0 Then
                                StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                           "Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, " & _
                            "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                             "From (((sale LEFT JOIN Saledetail ON sale.invno = Saledetail.invno)  LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) " & _
                              "LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode Where Party.Pname In (" & P_TCOMP & ") and SM.pname In (" & spnme & ") And Format(Sale.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                               " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"
                                strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                             "Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, " & _
                              "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                               "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                               " LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode" & _
                                " Where Party.Pname In (" & P_TCOMP & ") and SM.pname In (" & spnme & ") And Format(Transferout.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                                  " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"

                            Else
                                StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                             "Sale.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                              "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                               "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1)" & _
                                " LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                                 " LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode" & _
                                  " Where Party.Pname In (" & P_TCOMP & ") and SM.pname In (" & spnme & ")" & _
                                 " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"

                                strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                                  "Transferout.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                                     "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                                      "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On " & _
                                      "Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS " & _
                                      "SM ON Transferout.salespersonno = SM.pcode Where Party.Pname In (" & P_TCOMP & ") and SM.pname In (" & spnme & ") " & _
                                    "And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"


                            End If
                        Else
                            If Val(P_Rt2) > 0 Then
                                StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                           "Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, " & _
                            "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                             "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode Where Format(Sale.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                              " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"
                                strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                             "Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, " & _
                              "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                               "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On " & _
                                "Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode Where Format(Transferout.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                               " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"
                            Else
                                StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                          "Sale.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                           "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                            "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1)" & _
                             " LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                              " LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode" & _
                               " Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"
                                strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                              "Transferout.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                                 "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                                  "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On " & _
                                  "Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode" & _
                                  " Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"
                            End If
                        End If
                    Else
                        ' Neither group nor salesperson mode: the company list alone filters, when
                        ' one is given.
                        If LTrim(RTrim(P_TCOMP)) <> "" Then
                            If Val(P_Rt2) > 0 Then
                                StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                           "Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, " & _
                            "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                             "From (((sale LEFT JOIN Saledetail ON sale.invno = Saledetail.invno)  LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) " & _
                              "LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode" & _
                               " Where Party.Pname In (" & P_TCOMP & ") And Format(Sale.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                                " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"
                                strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                             "Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, " & _
                              "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                               "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                               " LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode Where Party.Pname In (" & P_TCOMP & ")" & _
                               " And Format(Transferout.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                                  " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"


                            Else
                                StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                             "Sale.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                              "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                               "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1)" & _
                                " LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                                 " LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode" & _
                                  " Where Party.Pname In (" & P_TCOMP & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"
                                strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                                  "Transferout.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                                     "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                                      "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On " & _
                                      "Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS " & _
                                      "SM ON Transferout.salespersonno = SM.pcode Where Party.Pname In (" & P_TCOMP & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"

                            End If

                        Else
                            ' With no company list, the only restriction is the month labels or
                            ' the date window.
                            If Val(P_Rt2) > 0 Then
                                StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                                 "Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, " & _
                                  "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                                   "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1)" & _
                                    " LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                                     " LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode" & _
                                      " Where Format(Sale.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                                       " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"
                                strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                                  "Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, " & _
                                     "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                                      "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On " & _
                                       "Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode" & _
                                        " Where Format(Transferout.Invdate,'MMM YY') In (" & Wildrstt & ")" & _
                                        " Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"

                            Else
                                StrTwo = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                                "Sale.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                                 "Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount " & _
                                  "From (((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1)" & _
                                   " LEFT JOIN Party On Product.Company = Party.Pcode)" & _
                                    " LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode" & _
                                     " Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Sale.Invdate"
                                strthree = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,Party.Pname As Hqr,Product.Pname As Product," & _
                                  "Transferout.Invdate As Sdate,'" & AcctmonthYearStr & "' As Smonth, " & _
                                     "Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount " & _
                                      "From (((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On " & _
                                      "Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode" & _
                                      " Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,Party.Pname,Product.Pname,Transferout.Invdate"

                            End If
                        End If
                    End If
                End If
                ' P_RTYPE 1 unions the type '1' query with sales, 2 unions it with transfers, and
                ' 3 unions sales with transfers. UNION also removes fully identical rows across
                ' the two halves.
                If P_RTYPE = 1 Then
                    strsql = "" & StrOne & " UNION " & StrTwo & ""
                ElseIf P_RTYPE = 2 Then
                    strsql = "" & StrOne & " UNION " & strthree & ""
                ElseIf P_RTYPE = 3 Then
                    strsql = "" & StrTwo & " UNION " & strthree & ""
                End If
                ' The first branch takes every P_Rt3 > 0 case, so later branches are reached only
                ' with P_Rt3 = 0. The ordering keeps rows of one key together, so the change test
                ' below starts a new grid row once per run.
                If Val(P_Rt1) > 0 Or Val(P_Rt3) > 0 Then
                    rstSum.Open(strsql & " Order By Hqr,Product", M_Con(j), CursorTypeEnum.adOpenStatic)
                ElseIf Val(P_Rt44) > 0 Or Val(P_Rt3) > 0 Then
                    rstSum.Open(strsql & " Order By Product,Hqr", M_Con(j), CursorTypeEnum.adOpenStatic)
                ElseIf Val(P_Rt55) > 0 Or Val(P_Rt3) > 0 Then
                    rstSum.Open(strsql & " Order By partyname,Product", M_Con(j), CursorTypeEnum.adOpenStatic)
                Else
                    rstSum.Open(strsql & " Order By Product", M_Con(j), CursorTypeEnum.adOpenStatic)
                End If

                ' The static cursor gives a usable RecordCount, so an empty result skips the loop.
                totrecord = rstSum.RecordCount
                If totrecord > 0 Then
                    Do While Not rstSum.EOF
                        ' CompProName is the outer grouping name used for headings and subtotals.
                        ' It is filled only when P_Rt3 = 0 and one of P_Rt1, P_Rt44 or P_Rt55
                        ' applies; otherwise it is empty and no headings are produced later.
                        If Val(P_Rt1) > 0 And Val(P_Rt3) = 0 Then
                            If Not IsDBNull(rstSum.Fields("Hqr").Value) Then
                                CompProName = rstSum.Fields("Hqr").Value
                            Else
                                CompProName = "BLANK COMPANY"
                            End If
                        ElseIf Val(P_Rt44) = 1 And Val(P_Rt3) = 0 Then
                            If Not IsDBNull(rstSum.Fields("grpname").Value) Then
                                CompProName = rstSum.Fields("grpname").Value
                            Else
                                CompProName = "BLANK GROUP"
                            End If
                        ElseIf Val(P_Rt55) = 1 And Val(P_Rt3) = 0 Then
                            If Not IsDBNull(rstSum.Fields("partyname").Value) Then
                                CompProName = rstSum.Fields("partyname").Value
                            Else
                                CompProName = "BLANK SALESPERSON"
                            End If

                        Else
                            CompProName = ""
                        End If
                        ' CompProName1 becomes the text in column 0. With P_Rt3 set it is the
                        ' company, group or salesperson name; otherwise it is the product name.
                        If Val(P_Rt3) > 0 Then
                            If Val(P_Rt1) > 0 Then
                                If Not IsDBNull(rstSum.Fields("Hqr").Value) Then
                                    CompProName1 = rstSum.Fields("Hqr").Value
                                Else
                                    CompProName1 = "BLANK COMPANY"
                                End If
                            Else
                                If Val(P_Rt44) > 0 Then
                                    If Not IsDBNull(rstSum.Fields("grpname").Value) Then
                                        CompProName1 = rstSum.Fields("grpname").Value
                                    Else
                                        CompProName1 = "BLANK GROUP"
                                    End If
                                Else
                                    If Val(P_Rt55) > 0 Then
                                        If Not IsDBNull(rstSum.Fields("partyname").Value) Then
                                            CompProName1 = rstSum.Fields("partyname").Value
                                        Else
                                            CompProName1 = "BLANK SALESPERSON"
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If Not IsDBNull(rstSum.Fields("Product").Value) Then
                                CompProName1 = rstSum.Fields("Product").Value
                            Else
                                CompProName1 = ""
                            End If
                        End If
                        ' A new grid row starts whenever the combined key differs from the
                        ' previous record's. Rows for the same key coming from different periods
                        ' can still land on separate rows, and these are combined by the merge
                        ' loop after sorting.
                        CompProNameAll = CompProName & CompProName1

                        If CompProNameAll <> PreCompProName Then
                            m_row = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = m_row + 1
                            .MSHFlexGrid1.set_TextMatrix(m_row, 0, CompProName1)
                            ' The new row is pre-filled so later additions start from 0: AMT
                            ' columns get "0.00", and the others, including TOTAL and the hidden
                            ' columns, get "0".
                            For kj = 1 To .MSHFlexGrid1.get_Cols - 1
                                If .MSHFlexGrid1.get_TextMatrix(0, kj) = "AMT" Then
                                    .MSHFlexGrid1.set_TextMatrix(m_row, kj, "0.00")
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(m_row, kj, "0")
                                End If
                            Next
                        End If

                        ' PreCompProName persists across records and periods, so the first record
                        ' of the next period is compared with the last one of the previous period.
                        PreCompProName = CompProNameAll


                        sMth = rstSum.Fields("Smonth").Value
                        If Not IsDBNull(rstSum.Fields("Qty").Value) Then
                            M_Qty = rstSum.Fields("Qty").Value
                        Else
                            M_Qty = 0
                        End If
                        If Not IsDBNull(rstSum.Fields("Amount").Value) Then
                            ' The amount is rounded to two decimals as text and turned back into a
                            ' number by Val when it is added.
                            m_Amt = Format(rstSum.Fields("Amount").Value, "########0.00")
                        Else
                            m_Amt = 0
                        End If

                        ' Finds the first header equal to Smonth, case-insensitively. In month
                        ' mode the SQL "MMM YY" text matches the upper-cased month headers; in
                        ' period mode the period label matches. If no header matches, ki stays 0
                        ' and the message box is shown.
                        ki = 0
                        For kj = 1 To .MSHFlexGrid1.get_Cols - 1
                            If UCase(sMth) = UCase(.MSHFlexGrid1.get_TextMatrix(0, kj)) Then
                                ki = kj
                                Exit For
                            End If
                        Next
                        If ki = 0 Then
                            MsgBox(ki = 0)
                        End If
                        ' Quantity is added to the matched label column and amount to the AMT
                        ' column next to it, so several records for the same row and month
                        ' accumulate.
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki, Val(.MSHFlexGrid1.get_TextMatrix(m_row, ki)) + Val(M_Qty))
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki + 1, Val(.MSHFlexGrid1.get_TextMatrix(m_row, ki + 1)) + Val(m_Amt))
                        ' Cols-4 is the TOTAL quantity column, because the TOTAL pair sits just
                        ' before the two hidden columns.
                        CtotQty = .MSHFlexGrid1.get_Cols - 4
                        If Val(GetMonthValue) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(m_row, CtotQty, Val(.MSHFlexGrid1.get_TextMatrix(m_row, CtotQty)) + Val(M_Qty))
                            .MSHFlexGrid1.set_TextMatrix(m_row, CtotQty + 1, Val(.MSHFlexGrid1.get_TextMatrix(m_row, CtotQty + 1)) + Val(m_Amt))
                        End If
                        ' The hidden columns receive the grouping name and the sort key; every
                        ' record rewrites them, but they stay constant within a row.
                        .MSHFlexGrid1.set_TextMatrix(m_row, CtotQty + 2, CompProName)
                        .MSHFlexGrid1.set_TextMatrix(m_row, CtotQty + 3, CompProName & CompProName1)

                        rstSum.MoveNext()
                    Loop
                End If
                rstSum.Close()
            Next


            ' Sorting on the last column (grouping name + label) with Sort = 1, a generic
            ' ascending sort, puts each group's rows together. Row 1's empty key sorts ahead of
            ' all data rows.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Col = .MSHFlexGrid1.get_Cols - 1
            .MSHFlexGrid1.Sort = 1

            ' Walks from the bottom row up to row 2 and merges consecutive rows with the same
            ' label within a group into one row. Going upward means deleting a row never shifts
            ' the rows still to be visited.
            ULimit = .MSHFlexGrid1.Rows - 1
            BLimit = .MSHFlexGrid1.get_Cols - 1
            ReDim arr(BLimit)
            For j = ULimit To 2 Step -1
                For ki = 1 To .MSHFlexGrid1.get_Cols - 1
                    ' Grand totals are collected here from every row before any merging, so each
                    ' value is counted exactly once.
                    arr(ki) = Val(arr(ki)) + Val(.MSHFlexGrid1.get_TextMatrix(j, ki))
                Next
                DispRow = .MSHFlexGrid1.get_TextMatrix(j, 0)
                CtotQty = .MSHFlexGrid1.get_Cols - 2
                CompProName = .MSHFlexGrid1.get_TextMatrix(j, CtotQty)

                ' On each change of grouping name, TotalRecordCount is raised by one to three. The
                ' count is used later to add spare rows for the headings, blank rows and subtotals
                ' that the subtotal pass inserts.
                If CompProName <> TotalPcode Then

                    ' The comparison key is reset so that identical labels in different groups are
                    ' never merged.
                    If TotalRecord > 1 Then
                        TotalRecordCount = TotalRecordCount + 1
                    End If
                    If TotalRecord > 0 Then
                        TotalRecordCount = TotalRecordCount + 1
                    End If
                    TotalRecordCount = TotalRecordCount + 1
                    strSearchP1 = ""
                End If
                ' A new label makes row j the merge target (ISrNo) and clears the flag; rowcnt and
                ' TotalRecord count the distinct labels.
                If DispRow <> strSearchP1 Then
                    ISrNo = j
                    ComparByFlt = 0
                    rowcnt = rowcnt + 1
                    TotalRecord = TotalRecord + 1
                End If
                strSearchP1 = .MSHFlexGrid1.get_TextMatrix(j, 0)
                CtotQty = .MSHFlexGrid1.get_Cols - 2
                TotalPcode = .MSHFlexGrid1.get_TextMatrix(j, CtotQty)
                ' The flag is set only after the first row of a label, so merging starts with the
                ' label's second row. For example, with rows 2 "A", 3 "A", 4 "B", row 2 is added
                ' into row 3, then moved to the end and dropped, and ISrNo becomes 2.
                If ComparByFlt > 0 Then
                    For ki = 1 To .MSHFlexGrid1.get_Cols - 3
                        .MSHFlexGrid1.set_TextMatrix(ISrNo, ki, Val(.MSHFlexGrid1.get_TextMatrix(ISrNo, ki)) + Val(.MSHFlexGrid1.get_TextMatrix(j, ki)))
                        If .MSHFlexGrid1.get_TextMatrix(0, ki) = "AMT" Then
                            .MSHFlexGrid1.set_TextMatrix(ISrNo, ki, Format(Val(.MSHFlexGrid1.get_TextMatrix(ISrNo, ki)), "########0.00"))
                        End If
                    Next
                    ' Moving row j to the last position and cutting Rows by one deletes it. The
                    ' target below it moves up one place, hence ISrNo - 1.
                    .MSHFlexGrid1.set_RowPosition(j, .MSHFlexGrid1.Rows - 1)
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 1
                    ISrNo = ISrNo - 1
                End If
                ComparByFlt = 5
            Next

            ' When more than one label exists, a blank row and then a TOTAL row with the pre-merge
            ' grand totals are added at the bottom. Only columns 1 to Cols-3 are written, so the
            ' hidden columns are left out.
            If rowcnt > 1 Then
                m_row = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = m_row + 1
                m_row = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = m_row + 1
                .MSHFlexGrid1.set_TextMatrix(m_row, 0, "TOTAL")
                For ki = 1 To .MSHFlexGrid1.get_Cols - 3
                    If .MSHFlexGrid1.get_TextMatrix(0, ki) = "AMT" Then
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki, Format(Val(arr(ki)), "########0.00"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki, Val(arr(ki)))
                    End If
                Next
            End If

            ' arr is reused as the running subtotal for each group.
            For ki = 1 To .MSHFlexGrid1.get_Cols - 3
                arr(ki) = 0
            Next
            If TotalRecord > 1 Then
                TotalRecordCount = TotalRecordCount + 1
            End If
            ' The spare rows extend the range of the next loop, whose bound is fixed when it
            ' starts. Data rows pushed down by inserted headings, blank rows and subtotals are
            ' therefore still reached.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + TotalRecordCount
            searchyear = .MSHFlexGrid1.Rows - 1
            CompProName = ""
            TotalPcode = ""
            rowcnt = 0
            TotalRecordCount = 0
            ' Inserts, at each change of grouping name: a subtotal for the previous group (if it
            ' had more than one row), a blank row, then a yellow heading with the new name. Each
            ' inserted row is appended and then moved up to position ISrNo.
            For j = 2 To searchyear - 1
                CtotQty = .MSHFlexGrid1.get_Cols - 2
                ' Rows with an empty grouping name are skipped: the blank row 1, the TOTAL rows,
                ' the spare rows, and every row when no grouping applies.
                If LTrim(RTrim(.MSHFlexGrid1.get_TextMatrix(j, CtotQty))) <> "" Then
                    CompProName = .MSHFlexGrid1.get_TextMatrix(j, CtotQty)
                    ISrNo = j
                    If CompProName <> TotalPcode Then
                        ' The subtotal is written from arr, which holds the sum of the previous
                        ' group's rows, and the label follows whichever of P_Rt1, P_Rt44 or P_Rt55
                        ' is set.
                        If rowcnt > 1 Then
                            If Val(P_Rt1) > 0 Then
                                m_row = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = m_row + 1
                                .MSHFlexGrid1.set_TextMatrix(m_row, 0, "COMPANY TOTAL")
                            ElseIf Val(P_Rt44) > 0 Then
                                m_row = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = m_row + 1
                                .MSHFlexGrid1.set_TextMatrix(m_row, 0, "GROUP TOTAL")
                            ElseIf Val(P_Rt55) > 0 Then
                                m_row = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = m_row + 1
                                .MSHFlexGrid1.set_TextMatrix(m_row, 0, "SALESPERSON TOTAL")
                            End If

                            For ki = 1 To .MSHFlexGrid1.get_Cols - 3
                                If .MSHFlexGrid1.get_TextMatrix(0, ki) = "AMT" Then
                                    .MSHFlexGrid1.set_TextMatrix(m_row, ki, Format(Val(arr(ki)), "########0.00"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(m_row, ki, Val(arr(ki)))
                                End If
                            Next
                            .MSHFlexGrid1.set_RowPosition(m_row, ISrNo)
                            ISrNo = ISrNo + 1
                        End If
                        ' A blank separator row is inserted only when a group has already been
                        ' emitted, so the first heading is not preceded by one.
                        If rowcnt > 0 Then
                            m_row = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = m_row + 1
                            .MSHFlexGrid1.set_RowPosition(m_row, ISrNo)
                            ISrNo = ISrNo + 1
                        End If
                        ' The heading row's column 0 is painted yellow through the current Row/Col
                        ' cell. Moving the heading to ISrNo pushes the group's first data row down
                        ' to ISrNo + 1.
                        m_row = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = m_row + 1
                        .MSHFlexGrid1.set_TextMatrix(m_row, 0, CompProName)
                        .MSHFlexGrid1.Row = m_row
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_RowPosition(m_row, ISrNo)
                        ISrNo = ISrNo + 1
                        rowcnt = 0
                        ' From here on, TotalRecordCount counts groups, which decides below
                        ' whether a final subtotal is needed.
                        TotalRecordCount = TotalRecordCount + 1

                        For ki = 1 To .MSHFlexGrid1.get_Cols - 1
                            arr(ki) = 0
                        Next
                    End If
                    CtotQty = .MSHFlexGrid1.get_Cols - 2
                    ' After the insertions, ISrNo points at the data row itself, so its key and
                    ' values are read from there rather than from j.
                    TotalPcode = .MSHFlexGrid1.get_TextMatrix(ISrNo, CtotQty)
                    For ki = 1 To .MSHFlexGrid1.get_Cols - 3
                        arr(ki) = Val(arr(ki)) + Val(.MSHFlexGrid1.get_TextMatrix(ISrNo, ki))
                    Next
                    rowcnt = rowcnt + 1
                    ' j jumps to the data row, so the next iteration continues just past the rows
                    ' inserted above it.
                    j = ISrNo
                End If
            Next

            ' The last group gets its subtotal here, since no later group change triggers one. It
            ' is added only when the group has more than one row and more than one group exists,
            ' and it is placed two rows above the previous end of the grid.
            If rowcnt > 1 And Val(P_Rt1) > 0 And Val(TotalRecordCount) > 1 Then
                ISrNo = .MSHFlexGrid1.Rows - 2
                m_row = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = m_row + 1

                .MSHFlexGrid1.set_TextMatrix(m_row, 0, "COMPANY TOTAL")

                For ki = 1 To .MSHFlexGrid1.get_Cols - 3
                    If .MSHFlexGrid1.get_TextMatrix(0, ki) = "AMT" Then
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki, Format(Val(arr(ki)), "########0.00"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki, Val(arr(ki)))
                    End If
                Next ki

                .MSHFlexGrid1.set_RowPosition(m_row, ISrNo)
                ISrNo = ISrNo + 1
            End If

            If rowcnt > 1 And Val(P_Rt44) > 0 And Val(TotalRecordCount) > 1 Then
                ISrNo = .MSHFlexGrid1.Rows - 2
                m_row = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = m_row + 1

                .MSHFlexGrid1.set_TextMatrix(m_row, 0, "GROUP TOTAL")

                For ki = 1 To .MSHFlexGrid1.get_Cols - 3
                    If .MSHFlexGrid1.get_TextMatrix(0, ki) = "AMT" Then
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki, Format(Val(arr(ki)), "########0.00"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki, Val(arr(ki)))
                    End If
                Next ki

                .MSHFlexGrid1.set_RowPosition(m_row, ISrNo)
                ISrNo = ISrNo + 1
            End If

            If rowcnt > 1 And Val(P_Rt55) > 0 And Val(TotalRecordCount) > 1 Then
                ISrNo = .MSHFlexGrid1.Rows - 2
                m_row = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = m_row + 1

                .MSHFlexGrid1.set_TextMatrix(m_row, 0, "SALESPERSON TOTAL")

                For ki = 1 To .MSHFlexGrid1.get_Cols - 3
                    If .MSHFlexGrid1.get_TextMatrix(0, ki) = "AMT" Then
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki, Format(Val(arr(ki)), "########0.00"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(m_row, ki, Val(arr(ki)))
                    End If
                Next ki

                .MSHFlexGrid1.set_RowPosition(m_row, ISrNo)
                ISrNo = ISrNo + 1
            End If

            ' "(Q)" marks the quantity headers, including TOTAL, so they can be told apart from
            ' the AMT columns.
            For ki = 1 To .MSHFlexGrid1.get_Cols - 3
                If .MSHFlexGrid1.get_TextMatrix(0, ki) <> "AMT" Then
                    .MSHFlexGrid1.set_TextMatrix(0, ki, .MSHFlexGrid1.get_TextMatrix(0, ki) & "(Q)")
                End If
            Next ki

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            ' Removing the last two columns drops the hidden grouping and sort-key columns after
            ' they are no longer needed.
            .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols - 2)
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' Label3 gets a bold copy of its own font face and size before showing P_NarrationP,
            ' and the form caption becomes P_NarrationP1.
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.text = P_NarrationP
            .text = P_NarrationP1
            .mshflexgrid1.fixedrows = 1
            ' State 1 is adStateOpen; conn1 is closed only when it actually opened.
            If conn1.State = 1 Then

                conn1.Close()
            End If
        End With
    End Sub

End Class
