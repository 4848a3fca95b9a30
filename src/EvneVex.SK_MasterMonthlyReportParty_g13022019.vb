' Builds a party-wise monthly report. It settles a date range, asks the user through
' SK_FrmCusparty which sales kind, months and report sections to include, lays out the month
' columns of myform.MSHFlexGrid1, and assembles one UNION query that sums amounts per section,
' month, district and party. The range comes from cddt1 and cddt2, from the company's financial
' year, or from Sk_CallDateDialog, and is held in cdt1 and cdt2. Sk_LoadCusparty must fill the
' selection form before its four grids are read, and each grid falls back to all of its rows when
' none is ticked. The finished query goes to MasterMonthlyReportPartySub, and a new DispRecord
' entry is returned with the raised DispStack in retval11.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' With no As clause the function returns Object, and it returns Nothing on every early exit
    ''' and on the reject path. DispStack, cddt1 and cddt2 are ByVal, so changing them never reaches
    ''' the caller. DispRecord is an array, a reference type, so the element writes near the end
    ''' land in the caller's array.
    ''' </summary>
    Function SK_MasterMonthlyReportParty_g13022019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' Any failing statement is skipped and the next one runs. A failed Open, a missing field
        ' or a bad index therefore never reaches the caller as an error, and later steps simply
        ' work with whatever values were left.
        On Error Resume Next

        Dim Prt_Path As String, Prt_Name As String

        ' The connection is used for the company lookup and is handed to Sk_LoadCusparty. Each
        ' exit path below closes it before leaving.
        Dim MyCn1 As New ADODB.Connection

        MyCn1.Open(constring)

        Dim cstr5 As String
        Dim Total As Double, DNET As Double

        Dim icnt As Integer


        Dim sSqlOtherName As String
        Dim sSqlOtherValue As String
        Dim sSqlString As String
        Dim sHeading As String
        '~~> Used to store the qurey conditions selected from the query screen
        Dim SqlStatusString As String


        Dim Frm As Object
        Dim Jfrm As Object
        Dim cFromDate As String
        Dim cToDate As String
        Dim cFYFrom As String
        Dim cFYTo As String



        Dim Str1 As String
        Dim retstr As String
        Dim pos As Integer
        Dim Title As String
        Dim iAns As Boolean
        Dim Indx As Integer
        Dim jndx As Integer
        Dim xIndx As Integer
        Dim cdt2tmp As Date
        Dim i As Integer
        Dim j As Integer
        Dim j2 As Integer
        Dim k As Integer
        Dim s As String
        Dim s2 As String

        Dim skchkcount As Integer    '~~> for checking number of records exist in the skipped grid
        Dim Fnd As Boolean

        Dim NTitle As String

        Dim mTyGr6_RowId_Val As Integer
        Dim mTyGr6_Total_Val As Double
        Dim mTyGr6_Period_Val As String
        Dim Fl_Pr As Boolean
        Dim Clmn As Integer
        Dim mnotbl7pi7qs1163x As Integer '~~> Rows value of Table7.Cell(1, 0)
        Dim HQtrStr As String
        Dim MonthsStr As String, TypeCnt As Integer, TotalColCnt As Integer
        Dim mTyGr6_Columns As Integer
        Dim cpName As String
        Dim IsUseAble As Integer

        Dim cPrinterName As String
        Dim cColWidth As String
        Dim cbopartyqueryname As String
        Dim CallMaketempcusParty As String
        Dim CallMaketemp2cusParty As String
        Dim CallMaketemp3cusParty As String
        Dim CallMaketemp4cusParty As String
        Dim CallMaketemp5cusParty As String
        Dim CallMaketemp6cusParty As String

        Dim cColumn3 As String
        Dim cColumn4 As String
        Dim TypeRw6Cnt As Integer
        Dim Type6Val As Integer
        Dim cMonth As String
        Dim cAllQuery As String
        Dim cAllColQuery As String
        Dim cSaleQry As String
        Dim cTransferOutQry As String
        Dim cCreditQry As String
        Dim cNetSaleQry As String
        Dim cSecondaryQry As String
        Dim cSecondarySaleQry As String
        Dim cSecondaryTransfer As String
        Dim cSecondaryCn As String
        Dim cSecondaryInvGr As String
        Dim cSecondaryInvNa As String
        Dim cCollectionQry As String
        Dim cInvetoryQry As String
        Dim cOutStandingQry As String
        Dim cSaleOutStanding As String
        Dim cTransferOutStanding As String
        Dim TempcdtFrom As String
        Dim cMonthVal As String
        Dim cReportTitle As String
        Dim cMonthFrom As String
        Dim DateMonthName As String
        Dim cMonthFromOne As Date
        Dim cPartyName As String

        ' cdt1 and cdt2 are not declared in this function, so their values outlive this call. It
        ' is they, not cddt1 and cddt2, that the later steps test, format and store.
        cdt1 = cddt1
        cdt2 = cddt2

        '~~> Display The Form For Party Date Selection. 
        '~~> UseReportDateUniv:-     It is Used For To Check Whether the Use Report Date Option is Enable.


        If UseReportDateUniv = False Then
            Dim RtrvSet As New ADODB.Recordset
            sSqlOtherName = "SELECT yearfrom, yearto,prefix From company" '~~> 'Ping Dt Of P1 Company Database .


            ' After Open, a static recordset sits on its first row, so yearfrom and yearto come
            ' from the first company row.
            RtrvSet.Open(sSqlOtherName, MyCn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' #12:00:00 AM# is the default Date value, so it marks an unset date. If either date
            ' is unset, both cdt1 and cdt2 are replaced by the financial-year bounds, even when
            ' only one was missing.
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then
                cdt1 = (RtrvSet.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = (RtrvSet.Fields("yearto").Value)
                cdt1.AddDays(+1)
                TempcdtFrom = (RtrvSet.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            RtrvSet.Close()
            ' A return of 5 from Sk_CallDateDialog ends the report with the connection closed and
            ' Nothing returned. Any other value continues with cdt1 and cdt2 as they stand after
            ' the call.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                MyCn1.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    MyCn1.Close()
                    Exit Function
                End If
            End If
        End If

        ' These two strings are used only to fill slots 3 and 4 of the DispRecord entry pushed at
        ' the end.
        cFromDate = Format(cdt1, "MM/dd/yyyy")
        cToDate = Format(cdt2, "MM/dd/yyyy")


        ' Because these parameters are ByVal, copying the settled range back only changes what is
        ' passed to MasterMonthlyReportPartySub.
        cddt1 = cdt1
        cddt2 = cdt2

        ' sSqlOtherName is reused here as the first list for Sk_LoadCusparty. Rows 1 and 2 of
        ' MSHFlexGrid1 are read back below as the sale choice and the transfer-out choice, in that
        ' order.
        sSqlOtherName = "|SL|SALE,TRANSFEROUT"

        cPrinterName = "1"
        cColWidth = "3000"
        cbopartyqueryname = "SELECT SALE TYPE"
        CallMaketempcusParty = "select pname, pcode from party  order by pname"
        CallMaketemp2cusParty = "3000,1000"
        CallMaketemp3cusParty = "SELECT PARTY NAME,PCODE"
        Dim Months2 As String
        Dim TempMonth As Date
        TempMonth = DateSerial(Year(cdt1), Month(cdt1), 1)
        ' This steps one month at a time from the first of cdt1's month while not past cdt2, so
        ' the month of cdt2 is always listed. Example: 1 Apr 2018 to 31 Mar 2019 gives "Apr 18,May
        ' 18,...,Mar 19", twelve entries, which are passed to Sk_LoadCusparty.
        While TempMonth <= cdt2
            If Months2 = "" Then
                Months2 = Format(TempMonth, "MMM yy")
            Else
                Months2 = Months2 & "," & Format(TempMonth, "MMM yy")
            End If
            TempMonth = DateAdd("m", 1, TempMonth)
        End While
        CallMaketemp4cusParty = "SELECT MONTHS"
        ' These seven section names match the order in which rows 1 to 7 of MSHFlexGrid4 are
        ' mapped to queries further down.
        CallMaketemp5cusParty = "|SL|PRIMARY,CREDIT NOTE,NET SALE,SEC,COLLECTION,INVENTORY,OUTSTANDINGS"
        CallMaketemp6cusParty = "SELECT TYPE"
        ' Sk_LoadCusparty receives the sale-kind list, the party query, Months2 and the section
        ' list along with the shared connection. After it returns, the choices are read from
        ' SK_FrmCusparty's check boxes and grids, not from a return value.
        Call Sk_LoadCusparty(sSqlOtherName, 1, cbopartyqueryname, cColWidth, cPrinterName, 1, MyCn1, 0, "", "Show Head Qtr Total", CallMaketempcusParty, 0, CallMaketemp3cusParty, cColWidth, cPrinterName, 1, MyCn1, Months2, 1, CallMaketemp4cusParty, cFYFrom, cFYTo, 1, MyCn1, CallMaketemp5cusParty, 1, CallMaketemp6cusParty, "2000", "1", 1, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ' A ticked reject box closes the connection and falls through to End Function, so Nothing
        ' is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            MyCn1.Close()
        Else
            ' SelectedReportTypeId decides which source tables feed the primary, net sale,
            ' secondary and outstanding sections. It is also passed on with the query.
            Dim SelectedReportTypeId As Integer
            ' Grid text is compared with 1 through Option Strict Off conversion. If both rows are
            ' ticked or neither is, the id is 3, meaning sales and transfers together. Otherwise
            ' exactly one row is ticked: for example, row 1 "1" and row 2 "0" gives 1 (sale),
            ' while row 2 alone gives 2 (transfer out).
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                SelectedReportTypeId = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    SelectedReportTypeId = 1
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    SelectedReportTypeId = 2
                End If
            End If

            Dim MonthCount As Integer
            MonthCount = 0
            ' A grid with Rows = 1 holds only its fixed header row, so no months were offered. The
            ' function exits with Nothing.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                MyCn1.Close()
                Exit Function
            Else

                ' Column 2 of each ticked row is quoted and comma-joined, giving for example "'Apr
                ' 18','May 18'". icnt and MonthCount both count the ticks.
                For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1    'It is used For To Check Whether Check Available Or Not In cReportTypeMonth.
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1) = 1 Then
                        If cMonthFrom = "" Then
                            cMonthFrom = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"
                        Else

                            cMonthFrom = cMonthFrom & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"
                        End If
                        icnt = icnt + 1
                        MonthCount = MonthCount + 1
                    End If
                Next k

            End If

            ' With no tick at all, every listed month is taken, in grid order.
            If MonthCount = 0 Then
                For Indx = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If cMonthFrom = "" Then
                        cMonthFrom = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Indx, 2) & "'"
                    Else

                        cMonthFrom = cMonthFrom & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Indx, 2) & "'"
                    End If
                    icnt = icnt + 1
                Next
            End If
            ' MonthCount is reset so that it counts only the MSHFlexGrid3 ticks that follow.
            MonthCount = 0

            ' The output grid is cut back to a header row, one data row and a single left-aligned
            ' party column (alignment 1). The month columns and TOTAL are added to its right
            ' below.
            myform.MSHFlexGrid1.Clear()
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(1)
            Clmn = 0
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY NAME")
            myform.MSHFlexGrid1.set_ColWidth(0, 3500)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            ' If MSHFlexGrid3 offers no months, the function leaves with Nothing, and myform's
            ' grid is left cleared with only its party column.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                MyCn1.Close()
                Exit Function
            Else
                ' Each ticked month adds a column at the right, 1500 wide and right-aligned (7).
                ' Its header text is the same value quoted into cMonth, so the report columns and
                ' the SQL month filter come from one list in one order. Example: with Apr 18 and
                ' May 18 ticked, they become columns 1 and 2, cMonth becomes "'Apr 18','May 18'",
                ' and TOTAL goes into column 3.
                For j = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 1) = 1 Then
                        Clmn = myform.MSHFlexGrid1.get_Cols()
                        myform.MSHFlexGrid1.set_Cols(Clmn + 1)
                        myform.MSHFlexGrid1.set_TextMatrix(0, Clmn, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 2))
                        myform.MSHFlexGrid1.set_ColWidth(Clmn, 1500)
                        myform.MSHFlexGrid1.set_ColAlignment(Clmn, 7)
                        myform.MSHFlexGrid1.set_ColAlignmentFixed(Clmn, 7)
                        ' TypeRw6Cnt counts the month columns added, across both this loop and the
                        ' fallback below.
                        TypeRw6Cnt = TypeRw6Cnt + 1
                        If cMonth = "" Then
                            cMonth = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 2) & "'"
                        Else

                            cMonth = cMonth & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 2) & "'" 'It is Used To Add Month Name in Constant Variable 'cMonth'.
                        End If
                        icnt = icnt + 1
                        MonthCount = MonthCount + 1
                    End If
                Next
            End If


            ' With no month ticked, every grid row becomes a column and joins cMonth, with the
            ' same steps as above.
            If MonthCount = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    Clmn = myform.MSHFlexGrid1.get_Cols()
                    myform.MSHFlexGrid1.set_Cols(Clmn + 1)
                    myform.MSHFlexGrid1.set_TextMatrix(0, Clmn, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2))
                    myform.MSHFlexGrid1.set_ColWidth(Clmn, 1500)
                    myform.MSHFlexGrid1.set_ColAlignment(Clmn, 7)
                    myform.MSHFlexGrid1.set_ColAlignmentFixed(Clmn, 7)
                    TypeRw6Cnt = TypeRw6Cnt + 1
                    If cMonth = "" Then
                        cMonth = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                    Else

                        cMonth = cMonth & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'" 'It is Used To Add Month Name in Constant Variable 'cMonth'.
                    End If
                    icnt = icnt + 1
                Next
            End If

            '20150327
            Clmn = myform.MSHFlexGrid1.get_Cols()
            ' TOTAL is always the last column, at index number of month columns + 1.
            myform.MSHFlexGrid1.set_Cols(Clmn + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, Clmn, "TOTAL")
            myform.MSHFlexGrid1.set_ColWidth(Clmn, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Clmn, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Clmn, 7)


            If SK_FrmCusparty.Check1.Checked Then
                IsUseAble = 1
            Else
                IsUseAble = 0
            End If

            ' cColumn3 is one month before cdt1, kept as text and parsed back to be formatted. For
            ' example, cdt1 of 10 Apr 2018 gives cColumn4 "Mar 18", which is used only by the
            ' previous-month inventory part.
            cColumn3 = DateAdd("M", -1, cdt1)
            cColumn4 = Format(Date.Parse(cColumn3), "MMM yy")
            cReportTitle = "Daily A/C Report" & cdt1 & " To " & cdt2

            ' Every query here has the same nine columns in the same order, as UNION requires:
            ' Type3 numbers the subquery, Type1 the section, Type labels it, Type2 is a letter,
            ' sMonth is "MMM yy", Sdate is "yyyyMM", Area is the district and Hqr the party name.
            ' This seed is non-empty, so each section below is added through the UNION branch. The
            ' seed itself matches only sales of a party whose Pcode is 0, grouped by the full
            ' invoice date.
            cAllColQuery = "SELECT '0' As Type3,'0' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & cMonth & ") And Party.Pcode = (" & 0 & ") GROUP BY Sale.Invdate, district.districtname, Party.Pname"

            ' Each detail line contributes quantity*rate-discount, summed per month, district and
            ' party. For example, 10×50 with 20 discount plus 5×40 gives 480+200 = 680. The filter
            ' compares Format(date,'MMM yy') with cMonth, so a ticked month counts every day in
            ' it, whatever the day parts of cdt1 and cdt2.
            cSaleQry = "SELECT '2' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"
            ' Transfer-outs use the same shape and share section '2' with sales, but carry their
            ' own Type3 '3'. Because of that, UNION, which drops rows that are equal in every
            ' column, cannot merge a sale row and a transfer row with the same party, month and
            ' amount.
            cTransferOutQry = "SELECT '3' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"
            ' Only ids 1 to 3 are set above, and each one picks the primary body: sales,
            ' transfer-outs, or both joined.
            If SelectedReportTypeId = 1 Then
                cAllQuery = cSaleQry
            ElseIf SelectedReportTypeId = 2 Then
                cAllQuery = cTransferOutQry
            ElseIf SelectedReportTypeId = 3 Then
                cAllQuery = cSaleQry & " UNION " & cTransferOutQry & ""
            End If

            '~~> CreditQry
            cCreditQry = "SELECT '4' As Type3,'3' As Type1,'REPORT FOR CREDIT NOTE' As Type,'A' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"

            '~~> SecondaryQry
            cSecondarySaleQry = "SELECT '5' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"
            ' GROUP BY uses the month, so each subquery gives one row per month per party, and
            ' UNION cannot drop one of two equal days' rows.
            cSecondaryTransfer = "SELECT '6' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"
            ' Credit-note amounts are detail Amount-discount. In the net sale and secondary
            ' sections these rows carry Type2 'B', which sets them apart from the 'A' sale and
            ' transfer rows of the same section.
            cSecondaryCn = "SELECT '7' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"
            If SelectedReportTypeId = 1 Then
                ' Net sale (section '4') always includes credit notes, with sales, transfer-outs
                ' or both chosen by the id.
                cNetSaleQry = cSecondarySaleQry & " UNION " & cSecondaryCn & ""
            ElseIf SelectedReportTypeId = 2 Then
                cNetSaleQry = cSecondaryTransfer & " UNION " & cSecondaryCn & ""
            ElseIf SelectedReportTypeId = 3 Then
                cNetSaleQry = cSecondarySaleQry & " UNION " & cSecondaryTransfer & " UNION " & cSecondaryCn & ""
            End If
            '20150327
            '~~> Monthly Partynm
            cSecondarySaleQry = "SELECT '8' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"
            ' cSecondarySaleQry, cSecondaryTransfer and cSecondaryCn are reassigned around here
            ' with Type3 8 to 10 and section '5'. cNetSaleQry already holds the earlier text, so
            ' it must be built before these assignments or it would carry section 5 rows.
            cSecondaryTransfer = "SELECT '9' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"
            cSecondaryCn = "SELECT '10' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"
            ' Type2 'C' values stock as quantity*rate for the single month in cColumn4, the month
            ' before the start date. Type2 'D' on the next line covers the ticked months.
            cSecondaryInvGr = "SELECT '11' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'C' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') = '" & cColumn4 & "' " & " GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"
            cSecondaryInvNa = "SELECT '12' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'D' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"
            ' The secondary section joins sales and/or transfers, chosen by the id, with credit
            ' notes and both inventory parts.
            If SelectedReportTypeId = 1 Then
                cSecondaryQry = cSecondarySaleQry & " UNION " & cSecondaryCn & " UNION " & cSecondaryInvGr & " UNION " & cSecondaryInvNa & ""
            ElseIf SelectedReportTypeId = 2 Then
                cSecondaryQry = cSecondaryTransfer & " UNION " & cSecondaryCn & " UNION " & cSecondaryInvGr & " UNION " & cSecondaryInvNa & ""
            ElseIf SelectedReportTypeId = 3 Then
                cSecondaryQry = cSecondarySaleQry & " UNION " & cSecondaryTransfer & " UNION " & cSecondaryCn & " UNION " & cSecondaryInvGr & " UNION " & cSecondaryInvNa & ""
            End If

            '~~> Collection  13032015
            cCollectionQry = "SELECT '13' As Type3,'6' As Type1,'REPORT FOR COLLECTION' As Type,'A' As Type2,Format(Moneydetail.mdate,'MMM yy') As sMonth,Format(Moneydetail.mdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Moneydetail.Cramount) AS Amount FROM (Moneydetail LEFT JOIN Party On Moneydetail.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Moneydetail.mdate,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(Moneydetail.mdate,'MMM yy'), Format(Moneydetail.mdate,'yyyyMM'), district.districtname, Party.Pname"

            ' Collection (section '6', just above) sums Moneydetail.Cramount with no detail table.
            ' Inventory (section '7') sums quantity*rate for the ticked months, like the 'D' part
            ' of the secondary section.
            cInvetoryQry = "SELECT '14' As Type3,'7' As Type1,'REPORT FOR INVENTORY' As Type,'A' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & cMonth & ") " & " GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"

            ' Outstanding uses invoice headers only: gross minus paid, counted only where gross
            ' exceeds paid. For example, invoices of 1000 paid 600 and 500 paid 500 in one month
            ' give 400, because the second is left out.
            cSaleOutStanding = "SELECT '15' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Sale.gross - Sale.Paid) AS Amount FROM (Sale LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & cMonth & ") " & " And Sale.Gross > Sale.Paid GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"
            cTransferOutStanding = "SELECT '16' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferout.Gross - Transferout.Paid) AS Amount FROM (Transferout LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM yy') In (" & cMonth & ") " & " And Transferout.Gross > Transferout.Paid GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"
            ' The outstanding section is chosen by the id the same way as the primary one.
            If SelectedReportTypeId = 1 Then
                cOutStandingQry = cSaleOutStanding
            ElseIf SelectedReportTypeId = 2 Then
                cOutStandingQry = cTransferOutStanding
            ElseIf SelectedReportTypeId = 3 Then
                cOutStandingQry = cSaleOutStanding & " UNION " & cTransferOutStanding & ""
            End If

            '~~> Total Value monthly
            MonthCount = 0

            ' If MSHFlexGrid4 offers no sections, the function leaves with Nothing, even though
            ' myform's grid already has its month headings.
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                MyCn1.Close()
                Exit Function
            Else
                ' A ticked row xIndx adds its section: 1 primary, 2 credit note, 3 net sale, 4
                ' secondary, 5 collection, 6 inventory, 7 outstanding. A ticked row past 7 adds
                ' nothing but is still counted. The `= ""` branches are not taken here because of
                ' the seed at the top.
                For xIndx = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1    '~~> this loop is used for adding the query of each selected type.
                    If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(xIndx, 1) = 1 Then
                        If xIndx = 1 Then
                            If cAllColQuery = "" Then
                                cAllColQuery = cAllQuery
                            Else

                                cAllColQuery = cAllColQuery & " UNION " & cAllQuery & ""
                            End If
                        ElseIf xIndx = 2 Then
                            If cAllColQuery = "" Then
                                cAllColQuery = cCreditQry
                            Else

                                cAllColQuery = cAllColQuery & " UNION " & cCreditQry & ""
                            End If
                        ElseIf xIndx = 3 Then
                            If cAllColQuery = "" Then
                                cAllColQuery = cNetSaleQry
                            Else

                                cAllColQuery = cAllColQuery & " UNION " & cNetSaleQry & ""
                            End If
                        ElseIf xIndx = 4 Then
                            If cAllColQuery = "" Then
                                cAllColQuery = cSecondaryQry
                            Else

                                cAllColQuery = cAllColQuery & " UNION " & cSecondaryQry & ""
                            End If
                        ElseIf xIndx = 5 Then 'cCollectionQry

                            If cAllColQuery = "" Then
                                cAllColQuery = cCollectionQry
                            Else

                                cAllColQuery = cAllColQuery & " UNION " & cCollectionQry & ""
                            End If
                        ElseIf xIndx = 6 Then

                            If cAllColQuery = "" Then
                                cAllColQuery = cInvetoryQry
                            Else

                                cAllColQuery = cAllColQuery & " UNION " & cInvetoryQry & ""
                            End If
                        ElseIf xIndx = 7 Then

                            If cAllColQuery = "" Then
                                cAllColQuery = cOutStandingQry
                            Else

                                cAllColQuery = cAllColQuery & " UNION " & cOutStandingQry & ""
                            End If
                        End If
                        ' MonthCount here counts ticked sections, so the fallback below runs only
                        ' when none is ticked.
                        MonthCount = MonthCount + 1
                    End If
                Next
            End If

            ' With no section ticked, every grid row is added with the same row-to-section
            ' mapping.
            If MonthCount = 0 Then
                For Indx = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If Indx = 1 Then
                        If cAllColQuery = "" Then
                            cAllColQuery = cAllQuery
                        Else

                            cAllColQuery = cAllColQuery & " UNION " & cAllQuery & ""
                        End If
                    ElseIf Indx = 2 Then
                        If cAllColQuery = "" Then
                            cAllColQuery = cCreditQry
                        Else

                            cAllColQuery = cAllColQuery & " UNION " & cCreditQry & ""
                        End If
                    ElseIf Indx = 3 Then
                        If cAllColQuery = "" Then
                            cAllColQuery = cNetSaleQry
                        Else

                            cAllColQuery = cAllColQuery & " UNION " & cNetSaleQry & ""
                        End If
                    ElseIf Indx = 4 Then
                        If cAllColQuery = "" Then
                            cAllColQuery = cSecondaryQry
                        Else

                            cAllColQuery = cAllColQuery & " UNION " & cSecondaryQry & ""
                        End If
                    ElseIf Indx = 5 Then
                        If cAllColQuery = "" Then
                            cAllColQuery = cCollectionQry
                        Else

                            cAllColQuery = cAllColQuery & " UNION " & cCollectionQry & ""
                        End If
                    ElseIf Indx = 6 Then
                        If cAllColQuery = "" Then
                            cAllColQuery = cInvetoryQry
                        Else

                            cAllColQuery = cAllColQuery & " UNION " & cInvetoryQry & ""
                        End If
                    ElseIf Indx = 7 Then
                        If cAllColQuery = "" Then
                            cAllColQuery = cOutStandingQry
                        Else

                            cAllColQuery = cAllColQuery & " UNION " & cOutStandingQry & ""
                        End If
                    End If
                    icnt = icnt + 1
                Next
            End If

            ' The selection form is closed only after the last read of its grids.
            Call SK_FrmCusparty.Close()
            ' The raised DispStack is local, because the parameter is ByVal, and reaches the
            ' caller only through retval11. The writes below go into the caller's DispRecord at
            ' that row.
            DispStack = DispStack + 1
            ' Slot 0 holds the label "Master Monthly Report Party|PMS|5". Slots 1 to 6 hold the
            ' form, the connection string, both MM/dd/yyyy strings and both dates as CStr text.
            DispRecord(DispStack, 0) = "Master Monthly Report Party|PMS|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cFromDate
            DispRecord(DispStack, 4) = cToDate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            ' This call receives the settled dates, the sale-kind id and the whole UNION text. At
            ' this point myform's grid already holds the heading row with one column per chosen
            ' month and TOTAL last.
            Call MasterMonthlyReportPartySub(myform, constring, cddt1, cddt2, SelectedReportTypeId, cAllColQuery, LoginOperator, "", "")
            ' retval11 is not declared in this function. It is cleared and filled with "1" paired
            ' with DispStack and "2" with DispRecord. It is the only value other than Nothing that
            ' the function returns.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            MyCn1.Close()
            Return retval11
        End If

    End Function

End Class
