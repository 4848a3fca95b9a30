' Builds a party-wise monthly report in the grid of the form passed as myform, with one column per
' chosen month and a TOTAL column, grouped by section, then by HQtr (district), then by party. It
' settles the date range and passes option lists to Sk_LoadCusparty. The sale types, months and
' sections ticked on SK_FrmCusparty then decide which Sale, Transferout, Credit, Moneydetail and
' inventory queries are joined with UNION. One pass over the sorted result writes party rows and
' keeps running per-column sums, which become HQtr and section total rows. The working dates are
' held in cdt1 and cdt2, which are not locals.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    ''' <summary>
    ''' Fills myform's grid with the report and shows the form. cddt1 and cddt2 are the requested
    ''' range. When UseReportDateUniv is False and either date is missing, the yearfrom/yearto row
    ''' of the company table is used instead. LoginOperator goes to WriteUserlog at the end, with
    ''' the form caption and the label text.
    ''' </summary>
    Public Sub SK_MasterMonthlyReportParty(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' Errors never stop this method: a failing statement is skipped and the next one runs.
        ' Later steps must therefore cope with an earlier step having done nothing, for example an
        ' unopened recordset or an empty grid.
        On Error Resume Next
        Dim ObjMRep As New clsPmsErrorLog
        Dim cn2 As ADODB.Connection
        Dim dt1 As Date
        Dim dt2 As Date

        Dim BillFound As Integer
        Dim COUNTER As Integer
        Dim RetRecordCount As Integer
        Dim CaseOpt As Integer
        Dim ccValue As Integer
        Dim Cnt As Integer
        Dim RetVal As Integer
        Dim RowCnt As Integer
        Dim CntRow As Integer
        Dim TotalColIndex As Integer
        Dim NewColIndex As Integer
        Dim RowIndex As Integer
        Dim ProcessId As Integer
        Dim pmsSuppressDisp As Integer
        Dim RecCount As Long

        Dim ChkBox_Cs As String
        Dim FromDate As String
        Dim ToDate As String
        Dim TpopRecVmms2 As String
        Dim SaloBill As String
        Dim TprInv As String
        Dim cQry As String
        Dim Tstrvar As String
        Dim TprInvty As String
        Dim cMonthValueSeries As String
        Dim cCustMonth As String
        Dim cPartyFields As String
        Dim cCustFields As String
        Dim RcdSetSL As String
        Dim RcdSetSL2 As String
        Dim chkdate As String
        Dim chkdate1 As String
        Dim cTitle As String
        Dim PrevTypeVal As String
        Dim TypeVal As String
        Dim pFilter As String
        Dim cRptDirect As String
        Dim cQry1 As String
        Dim cQry2 As String
        Dim TabName As String
        Dim Set1 As String
        Dim Set2 As String
        Dim Set3 As String
        Dim Set4 As String
        Dim Set5 As String
        Dim Set6 As String
        Dim Set7 As String
        Dim Set8 As String
        Dim GroupHead As String
        Dim AreaVal As String
        Dim PrevAreaVal As String
        Dim PartyVal As String
        Dim PrevPartyVal As String
        Dim MonthVal As String
        Dim PrevMonthVal As String
        Dim Partyless As String
        Dim OptSel As String
        Dim FieldValue As String
        Dim RowFlexVal As String

        Dim RetrieveRowIndex As Double
        Dim FltQty As Double
        Dim SumQty As Double
        Dim FltAmount As Double

        Dim cFromDate As Date

        ' cn2 is the one connection used for the company lookup, the picker and the report query.
        ' It is closed before most exits and at the end.
        cn2 = New ADODB.Connection
        cn2.Open(constring)
        ' The target grid and both titles are reset first. An exit before the grid is filled
        ' therefore leaves the form empty rather than showing an older report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim objRs As New ADODB.Recordset
        Dim Objrsadd As New ADODB.Recordset

        ' cdt1 and cdt2 are not declared in this method. They carry the range used for the month
        ' list, the previous-month inventory and both titles, and they start from the dates passed
        ' in.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            ChkBox_Cs = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(ChkBox_Cs, cn2, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date counts as missing when it is not a date or compares equal to "12:00:00 AM".
            ' Either date missing replaces the pair with the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                cFromDate = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs.Close()
            ' In this branch the date dialog runs even when both dates were supplied. A return
            ' value of 5 ends the method at once.
            If Sk_CallDateDialog(constring, 0) = 5 Then Exit Sub
        Else
            ' When UseReportDateUniv is not False, the dialog runs only if a date is missing, and
            ' a return value of 5 again ends the method.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Exit Sub
            End If
        End If
        FromDate = Format(cdt1, "MM/dd/yyyy")
        ToDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' These strings feed the Sk_LoadCusparty picker. The sale-type list names SALE before
        ' TRANSFEROUT, and the code below reads the first two rows of SK_FrmCusparty.MSHFlexGrid1
        ' in that order to choose the Sale queries, the Transferout queries or both.
        ChkBox_Cs = "|SL|SALE,TRANSFEROUT"
        TpopRecVmms2 = "1"
        SaloBill = "3000"
        TprInv = "SELECT SALE TYPE"
        cQry = "select pname, pcode from party  order by pname"
        Tstrvar = "3000,1000"
        TprInvty = "SELECT PARTY NAME,PCODE"

        ' Entries use "MMM yy", the same text the queries return as sMonth and that later becomes
        ' the column headers. Starting on the 1st keeps the last month even when cdt2's day is
        ' earlier than cdt1's. For example, the 20th of one month to the 5th of the month three
        ' later gives four entries.
        dt1 = DateSerial(Year(cdt1), Month(cdt1), 1)
        dt2 = cdt2
        ' This steps by whole months from the first day of the start month, so every month up to
        ' and including the end month is listed.
        While (dt1 <= dt2)
            If cMonthValueSeries = "" Then
                cMonthValueSeries = Format(dt1, "MMM yy")
            Else
                cMonthValueSeries = cMonthValueSeries & "," & Format(dt1, "MMM yy")
            End If
            dt1 = DateAdd("m", 1, dt1)

        End While
        ' cCustMonth and the other "SELECT ..." strings are captions passed with each list to
        ' Sk_LoadCusparty.
        cCustMonth = "SELECT MONTHS"

        ' The order of these section names gives the row numbers of SK_FrmCusparty.MSHFlexGrid4.
        ' Rows 1 to 7 are mapped to queries by position further down, so this order and that
        ' mapping must change together.
        cPartyFields = "|SL|PRIMARY,CREDIT NOTE,NET SALE,SEC,COLLECTION,INVENTORY,OUTSTANDINGS"
        cCustFields = "SELECT TYPE"
        TabName = "Select Invoice Type Monthly Party Wise"

        ' Hands the picker the sale types, the party query, the month series and the section list,
        ' with cn2 for each. Its result is not used. The choices are read afterwards from the
        ' grids and check boxes of SK_FrmCusparty.
        Sk_LoadCusparty(ChkBox_Cs, 1, TprInv, SaloBill, TpopRecVmms2, 1, cn2, 0, "", "Show HQtr Total", cQry, 0, TprInvty, SaloBill, TpopRecVmms2, 1, cn2, cMonthValueSeries, 1, cCustMonth, Partyless, OptSel, 1, cn2, cPartyFields, 1, cCustFields, "2000", "1", 1, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, TabName, "", "", False)
        ' A ticked cbCheckReject abandons the report after closing the connection.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn2.Close()
            Exit Sub
        End If
        ' Column 1 of rows 1 and 2 holds 1 for a ticked sale type. Both ticked or both clear give
        ' CaseOpt 3 (Sale and Transferout together). Only row 1 ticked gives 1 (Sale only), and
        ' only row 2 ticked gives 2 (Transferout only).
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            CaseOpt = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                CaseOpt = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    CaseOpt = 2
                End If
            End If
        End If

        BillFound = 0
        ' A party grid holding just its header row has nothing to choose from, so the report is
        ' abandoned.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn2.Close() : Exit Sub
        ' Builds RcdSetSL as a quoted, comma-separated list of the column 2 values of ticked rows,
        ' such as 'X','Y', and counts them in BillFound.
        For COUNTER = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 Step 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(COUNTER, 1) = 1 Then
                If RcdSetSL = "" Then
                    RcdSetSL = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(COUNTER, 2) & "'"
                Else
                    RcdSetSL = RcdSetSL & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(COUNTER, 2) & "'"
                End If
                RetRecordCount = RetRecordCount + 1
                BillFound = BillFound + 1
            End If
        Next
        ' With no party ticked, every party row is taken, so an empty choice means all parties.
        If BillFound = 0 Then
            For COUNTER = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 Step 1
                If RcdSetSL = "" Then
                    RcdSetSL = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(COUNTER, 2) & "'"
                Else
                    RcdSetSL = RcdSetSL & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(COUNTER, 2) & "'"
                End If
                RetRecordCount = RetRecordCount + 1
            Next
        End If

        BillFound = 0
        ' From here the report grid is rebuilt. Column 0 holds section, HQtr and party labels. One
        ' right-aligned column is added per chosen month, and TOTAL comes last.
        With myform
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)
            ccValue = 0

            .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            ' A month grid holding just its header row leaves no columns to lay out, so the report
            ' stops here.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then cn2.Close() : Exit Sub
            ' Each ticked month adds a column whose header is the month text itself, because
            ' records are later placed by matching sMonth against these headers. The same texts,
            ' quoted, form RcdSetSL2, the IN list used by every section query. ccValue counts the
            ' month columns.
            For COUNTER = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1 Step 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(COUNTER, 1) = 1 Then
                    NewColIndex = .MSHFlexGrid1.get_Cols()
                    .MSHFlexGrid1.set_Cols(NewColIndex + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, NewColIndex, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(COUNTER, 2))
                    .MSHFlexGrid1.set_ColWidth(NewColIndex, 1500)
                    .MSHFlexGrid1.set_ColAlignment(NewColIndex, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(NewColIndex, 7)
                    ccValue = ccValue + 1
                    If RcdSetSL2 = "" Then
                        RcdSetSL2 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(COUNTER, 2) & "'"
                    Else
                        RcdSetSL2 = RcdSetSL2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(COUNTER, 2) & "'"
                    End If
                    RetRecordCount = RetRecordCount + 1
                    BillFound = BillFound + 1
                End If
            Next
            ' With no month ticked, every row of the month grid becomes a column and joins the IN
            ' list.
            If BillFound = 0 Then
                For COUNTER = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1 Step 1
                    NewColIndex = .MSHFlexGrid1.get_Cols()
                    .MSHFlexGrid1.set_Cols(NewColIndex + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, NewColIndex, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(COUNTER, 2))
                    .MSHFlexGrid1.set_ColWidth(NewColIndex, 1500)
                    .MSHFlexGrid1.set_ColAlignment(NewColIndex, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(NewColIndex, 7)
                    ccValue = ccValue + 1
                    If RcdSetSL2 = "" Then
                        RcdSetSL2 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(COUNTER, 2) & "'"
                    Else
                        RcdSetSL2 = RcdSetSL2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(COUNTER, 2) & "'"
                    End If
                    RetRecordCount = RetRecordCount + 1
                Next
            End If

            ' TOTAL is the last column, so get_Cols() - 1 finds it while filling. With three
            ' months, the month columns are 1 to 3 and TOTAL is column 4.
            NewColIndex = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(NewColIndex + 1)
            .MSHFlexGrid1.set_TextMatrix(0, NewColIndex, "TOTAL")
            .MSHFlexGrid1.set_ColWidth(NewColIndex, 1500)
            .MSHFlexGrid1.set_ColAlignment(NewColIndex, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(NewColIndex, 7)

            'create the grid
            If SK_FrmCusparty.Check1.Checked = True Then
                ' Cnt = 1 turns on the "HQtr TOTAL" rows written when an HQtr block of two or more
                ' parties ends.
                Cnt = 1
            Else
                Cnt = 0
            End If
            Dim CntValue() As Object
            ' ReDim to ccValue gives indexes 0 to ccValue, one slot per month plus one for TOTAL,
            ' so grid column c maps to index c - 1. With three months there are four slots, and
            ' TOTAL is slot 3. CntValue sums the current HQtr, and CntQtyNew sums the whole
            ' section.
            ReDim CntValue(ccValue)
            Dim CntQtyNew() As Object
            ReDim CntQtyNew(ccValue)

            ' chkdate1 is the month before cdt1's month, in "MMM yy" form. It selects the
            ' inventory that opens the first month of the sec sale section (Set4).
            chkdate = DateAdd("M", -1, cdt1)
            chkdate1 = Format(Date.Parse(chkdate), "MMM yy")

            cTitle = "Master Monthly Report Party Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            ' ProcessId identifies the progress display. It is checked through pmsProcessStatus
            ' inside the record loop and closed through pmsCloseProcess at the end.
            If pmsSuppressDisp = 0 Then
                ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", cTitle)
            End If

            'primary sales
            cRptDirect = "SELECT '0' As Type3,'0' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & RcdSetSL2 & ") And Party.Pcode = (0) GROUP BY Sale.Invdate, district.districtname, Party.Pname"

            ' Every section query returns the same nine columns in the same order, as UNION
            ' requires. Type3 tags the source query, Type1 orders sections, Type is the section
            ' heading and Type2 sets how the amount counts. sMonth matches a column header, Sdate
            ' (yyyyMM) sorts months in time order, Area is the district name, Hqr is the party
            ' name and Amount is the sum. Each sale line counts quantity * rate - discount.
            cQry = "SELECT '2' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' Type3 differs for every query, so a Sale row and a Transferout row with equal month,
            ' HQtr, party and amount stay two rows; UNION would otherwise keep only one of them.
            ' Both queries share Type1 2, so they land in one PRIMARY section.
            cQry1 = "SELECT '3' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' CaseOpt picks Sale, Transferout or both. The same three-way choice repeats for net
            ' sale, sec sale and outstandings.
            If CaseOpt = 1 Then
                Set1 = cQry
            ElseIf CaseOpt = 2 Then
                Set1 = cQry1
            ElseIf CaseOpt = 3 Then
                Set1 = cQry & " UNION " & cQry1 & ""
            End If

            'credit note
            cQry2 = "SELECT '4' As Type3,'3' As Type1,'REPORT FOR CREDIT NOTE' As Type,'A' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"

            'net sale
            cQry = "SELECT '5' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' Net sale (Type1 4) reuses the sale and transfer sums and subtracts credit notes
            ' through Type2 'B'. For example, sales of 1000 and credits of 150 for one party and
            ' month leave 850 in that month's cell and add 850 to TOTAL.
            cQry1 = "SELECT '6' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' Credit notes are summed as Amount - discount per credit line. Type2 'B' makes the
            ' record loop subtract them.
            cPartyFields = "SELECT '7' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"

            If CaseOpt = 1 Then
                Set2 = cQry & " UNION " & cPartyFields & ""
            ElseIf CaseOpt = 2 Then
                Set2 = cQry1 & " UNION " & cPartyFields & ""
            ElseIf CaseOpt = 3 Then
                Set2 = cQry & " UNION " & cQry1 & " UNION " & cPartyFields & ""
            End If

            'sec sale
            cQry = "SELECT '8' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' Sec sale (Type1 5) combines sales and transfers (A), credits (B), the previous
            ' month's inventory (C) and each selected month's inventory (D). The record loop turns
            ' these into opening inventory + sales - credits - closing inventory for each month.
            cQry1 = "SELECT '9' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            cPartyFields = "SELECT '10' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"

            ' Set4 reads only chkdate1's month, which comes before every month offered in the
            ' picker. Its amount finds no column and is only gathered into SumQty as the opening
            ' value.
            Set4 = "SELECT '11' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'C' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') = '" & chkdate1 & "'  GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"

            ' Set5 gives each selected month's inventory as Type2 'D'. It is subtracted from that
            ' month and carried forward as the next month's opening amount.
            Set5 = "SELECT '12' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'D' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"

            ' Transferout and credit rows join the sec sale section in the same way as the sale
            ' rows, and Set4 and Set5 are appended for every CaseOpt.
            If CaseOpt = 1 Then
                Set3 = cQry & " UNION " & cPartyFields & " UNION " & Set4 & " UNION " & Set5 & ""
            ElseIf CaseOpt = 2 Then
                Set3 = cQry1 & " UNION " & cPartyFields & " UNION " & Set4 & " UNION " & Set5 & ""
            ElseIf CaseOpt = 3 Then
                Set3 = cQry & " UNION " & cQry1 & " UNION " & cPartyFields & " UNION " & Set4 & " UNION " & Set5 & ""
            End If

            'collection
            Set6 = "SELECT '13' As Type3,'6' As Type1,'REPORT FOR COLLECTION' As Type,'A' As Type2,Format(Moneydetail.mdate,'MMM yy') As sMonth,Format(Moneydetail.mdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Moneydetail.Cramount) AS Amount FROM (Moneydetail LEFT JOIN Party On Moneydetail.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Moneydetail.mdate,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(Moneydetail.mdate,'MMM yy'), Format(Moneydetail.mdate,'yyyyMM'), district.districtname, Party.Pname"

            'inventory
            Set7 = "SELECT '14' As Type3,'7' As Type1,'REPORT FOR INVENTORY' As Type,'A' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & RcdSetSL2 & ")  GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"

            'outstandings
            cQry = "SELECT '15' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Sale.gross - Sale.Paid) AS Amount FROM (Sale LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & RcdSetSL2 & ")  And Sale.Gross > Sale.Paid GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' Outstandings count only invoices whose Gross exceeds Paid, and sum the unpaid
            ' balance by invoice month. Fully paid invoices add nothing.
            cQry1 = "SELECT '16' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferout.Gross - Transferout.Paid) AS Amount FROM (Transferout LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM yy') In (" & RcdSetSL2 & ")  And Transferout.Gross > Transferout.Paid GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' Collection (Moneydetail.Cramount), inventory (quantity * rate, no discount) and
            ' credit notes take no CaseOpt choice. Only primary, net sale, sec sale and
            ' outstandings switch between Sale and Transferout.
            If CaseOpt = 1 Then
                Set8 = cQry
            ElseIf CaseOpt = 2 Then
                Set8 = cQry1
            ElseIf CaseOpt = 3 Then
                Set8 = cQry & " UNION " & cQry1 & ""
            End If

            ' The section grid must list at least one section beyond its header row, or the report
            ' stops.
            BillFound = 0
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then cn2.Close() : Exit Sub
            ' Row n of the section grid adds one query with UNION: 1 primary, 2 credit note, 3 net
            ' sale, 4 sec sale, 5 collection, 6 inventory and 7 outstandings. Rows past 7 add
            ' nothing. cRptDirect already holds a query limited to Party.Pcode = 0, so each ticked
            ' section is appended to it.
            For COUNTER = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1 Step 1
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(COUNTER, 1) = 1 Then
                    If COUNTER = 1 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set1
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set1 & ""
                        End If
                    ElseIf COUNTER = 2 Then
                        If cRptDirect = "" Then
                            cRptDirect = cQry2
                        Else
                            cRptDirect = cRptDirect & " UNION " & cQry2 & ""
                        End If
                    ElseIf COUNTER = 3 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set2
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set2 & ""
                        End If
                    ElseIf COUNTER = 4 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set3
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set3 & ""
                        End If
                    ElseIf COUNTER = 5 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set6
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set6 & ""
                        End If
                    ElseIf COUNTER = 6 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set7
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set7 & ""
                        End If
                    ElseIf COUNTER = 7 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set8
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set8 & ""
                        End If
                    End If
                    BillFound = BillFound + 1
                End If
            Next
            ' With no section ticked, every row is taken, giving all seven sections.
            If BillFound = 0 Then
                For COUNTER = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1 Step 1
                    If COUNTER = 1 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set1
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set1 & ""
                        End If
                    ElseIf COUNTER = 2 Then
                        If cRptDirect = "" Then
                            cRptDirect = cQry2
                        Else
                            cRptDirect = cRptDirect & " UNION " & cQry2 & ""
                        End If
                    ElseIf COUNTER = 3 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set2
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set2 & ""
                        End If
                    ElseIf COUNTER = 4 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set3
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set3 & ""
                        End If
                    ElseIf COUNTER = 5 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set6
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set6 & ""
                        End If
                    ElseIf COUNTER = 6 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set7
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set7 & ""
                        End If
                    ElseIf COUNTER = 7 Then
                        If cRptDirect = "" Then
                            cRptDirect = Set8
                        Else
                            cRptDirect = cRptDirect & " UNION " & Set8 & ""
                        End If
                    End If
                    RetRecordCount = RetRecordCount + 1
                Next
            End If

            objRs = Nothing
            objRs = New ADODB.Recordset
            ' The sort order drives the single pass below. Type1 keeps each section together, and
            ' Area and Hqr form the HQtr and party blocks. Sdate puts months in time order, where
            ' "MMM yy" text would sort alphabetically. Type2 puts A, B, C, D in that order within
            ' a month, which the sec sale carry depends on.
            objRs.Open(cRptDirect & " Order By Type1,Area,Hqr,Sdate,Type2", cn2, ADODB.CursorTypeEnum.adOpenStatic)
            ' pFilter, when not empty, narrows the rows with ADO's Filter before they are counted.
            If pFilter <> "" Then
                objRs.Filter = pFilter
            End If
            ' A static cursor gives a real RecordCount. If the query failed, this assignment fails
            ' too and RetVal keeps its starting 0, so the loop is skipped.
            RetVal = objRs.RecordCount
            If RetVal > 0 Then
                RecCount = objRs.RecordCount
                ' Each record is added into the row of its party at the column of its month. Rows
                ' for new sections, HQtrs and parties are inserted whenever the sorted keys
                ' change.
                Do While Not objRs.EOF
                    ' A true result from pmsProcessStatus stops the run with the recordset and
                    ' connection closed. The rows written so far stay in the grid, and the form is
                    ' not shown.
                    If pmsProcessStatus(ProcessId, "") Then objRs.Close() : cn2.Close() : Exit Sub
                    TypeVal = objRs.Fields("Type").Value
                    ' A new Type value starts a new section. The previous section's last HQtr
                    ' total and its section total are written first, so they sit above the new
                    ' heading.
                    If TypeVal <> PrevTypeVal Then
                        ' RowCnt counts the parties in the current HQtr. An HQtr TOTAL row
                        ' therefore appears only when that HQtr had two or more parties, and only
                        ' when Cnt is 1.
                        If RowCnt > 1 Then
                            If Cnt = 1 Then
                                RowIndex = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = RowIndex + 1
                                .MSHFlexGrid1.Row = RowIndex
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(RowIndex, 0, "HQtr TOTAL : ")
                                For COUNTER = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    .MSHFlexGrid1.Row = RowIndex
                                    .MSHFlexGrid1.Col = COUNTER
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(RowIndex, COUNTER, Format(Val(CntValue(COUNTER - 1)), "########0.00"))
                                Next
                            End If
                        End If
                        ' CntRow counts the section and HQtr headings written so far. It is 0
                        ' before the first section, so no section total precedes the first
                        ' heading. The figures come from CntQtyNew, which HQtr changes do not
                        ' reset.
                        If CntRow > 1 Then
                            RowIndex = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = RowIndex + 1
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, 0, GroupHead)
                            .MSHFlexGrid1.Row = RowIndex
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.CellFontBold = True
                            For COUNTER = 1 To .MSHFlexGrid1.get_Cols() - 1
                                .MSHFlexGrid1.Row = RowIndex
                                .MSHFlexGrid1.Col = COUNTER
                                .MSHFlexGrid1.CellBackColor = Color.Yellow
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(RowIndex, COUNTER, Format(Val(CntQtyNew(COUNTER - 1)), "########0.00"))
                            Next
                        End If
                        ' These steps leave one blank row before the heading: after a total row at
                        ' index r, the heading lands at r + 2. On the first section RowIndex is
                        ' still 0, so the heading goes to row 2 with row 1 blank.
                        .MSHFlexGrid1.Rows = RowIndex + 1
                        RowIndex = .MSHFlexGrid1.Rows
                        If CntRow > 0 Then
                            RowIndex = .MSHFlexGrid1.Rows
                        End If
                        .MSHFlexGrid1.Rows = RowIndex + 1
                        RowIndex = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = RowIndex + 1
                        .MSHFlexGrid1.set_TextMatrix(RowIndex, 0, objRs.Fields("Type").Value)
                        .MSHFlexGrid1.Row = RowIndex
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' GroupHead keeps the label for this section's total row. That row is
                        ' written when the next section starts or after the loop.
                        If objRs.Fields("Type").Value = "REPORT FOR TARGET" Then GroupHead = "TARGET TOTAL"
                        If objRs.Fields("Type").Value = "REPORT FOR PRIMARY" Then GroupHead = "PRIMARY TOTAL"
                        If objRs.Fields("Type").Value = "REPORT FOR CREDIT NOTE" Then GroupHead = "CREDIT NOTE TOTAL"
                        If objRs.Fields("Type").Value = "REPORT FOR NET SALE" Then GroupHead = "NET SALE TOTAL"
                        If objRs.Fields("Type").Value = "REPORT FOR SEC SALE" Then GroupHead = "SEC SALE TOTAL"
                        If objRs.Fields("Type").Value = "REPORT FOR COLLECTION" Then GroupHead = "COLLECTION TOTAL"
                        If objRs.Fields("Type").Value = "REPORT FOR INVENTORY" Then GroupHead = "INVENTORY TOTAL"
                        If objRs.Fields("Type").Value = "REPORT FOR OUTSTANDINGS" Then GroupHead = "OUTSTANDINGS TOTAL"
                        ' Clearing the HQtr and party values makes the section's first record open
                        ' a new HQtr block and party row, even when they match the last record of
                        ' the previous section.
                        AreaVal = ""
                        PrevAreaVal = ""
                        PartyVal = ""
                        PrevPartyVal = ""
                        RowCnt = 0
                        CntRow = CntRow + 1
                        ' Both accumulators restart, so the HQtr and section totals count only
                        ' this section.
                        For COUNTER = LBound(CntValue) To UBound(CntValue)
                            CntValue(COUNTER) = 0
                            CntQtyNew(COUNTER) = 0
                        Next
                    End If
                    PrevTypeVal = objRs.Fields("Type").Value
                    ' A missing district name is shown and compared as "UNKNOWN HQtr", so all such
                    ' parties fall into one block.
                    If Not IsDBNull(objRs.Fields("Area").Value) Then
                        AreaVal = objRs.Fields("Area").Value
                    Else
                        AreaVal = "UNKNOWN HQtr"
                    End If
                    ' A new HQtr closes the previous block with its optional total, then writes an
                    ' italic bold "HQtr : name" row.
                    If AreaVal <> PrevAreaVal Then
                        If RowCnt > 1 Then
                            If Cnt = 1 Then
                                RowIndex = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = RowIndex + 1
                                .MSHFlexGrid1.Row = RowIndex
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(RowIndex, 0, "HQtr TOTAL : ")
                                For COUNTER = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    .MSHFlexGrid1.Row = RowIndex
                                    .MSHFlexGrid1.Col = COUNTER
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(RowIndex, COUNTER, Format(Val(CntValue(COUNTER - 1)), "########0.00"))
                                Next
                            End If
                        End If
                        RowIndex = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = RowIndex + 1
                        .MSHFlexGrid1.set_TextMatrix(RowIndex, 0, "HQtr : " & AreaVal)
                        .MSHFlexGrid1.Row = RowIndex
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontitalic = True
                        .MSHFlexGrid1.CellFontBold = True
                        PartyVal = ""
                        PrevPartyVal = ""
                        RowCnt = 0
                        CntRow = CntRow + 1
                        ' Only CntValue restarts here. CntQtyNew keeps adding across HQtrs, so it
                        ' holds the totals for the whole section.
                        For COUNTER = LBound(CntValue) To UBound(CntValue)
                            CntValue(COUNTER) = 0
                        Next
                    End If
                    If Not IsDBNull(objRs.Fields("Area").Value) Then
                        PrevAreaVal = objRs.Fields("Area").Value
                    Else
                        PrevAreaVal = "UNKNOWN HQtr"
                    End If
                    ' A party without a name is shown and compared as "UNKNOWN PARTY".
                    If Not IsDBNull(objRs.Fields("Hqr").Value) Then
                        PartyVal = objRs.Fields("Hqr").Value
                    Else
                        PartyVal = "UNKNOWN PARTY"
                    End If
                    ' A new party gets its own row with "0.00" in every numeric column, so later
                    ' amounts add to a known starting value. RowIndex stays on this row for the
                    ' party's remaining records.
                    If PartyVal <> PrevPartyVal Then
                        RowIndex = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = RowIndex + 1
                        .MSHFlexGrid1.set_TextMatrix(RowIndex, 0, PartyVal)
                        MonthVal = ""
                        PrevMonthVal = ""
                        ' The month lookup and the sec sale carry (FltQty, SumQty) restart for
                        ' each party, so inventory never carries from one party to the next.
                        RetrieveRowIndex = 0
                        FltQty = 0
                        SumQty = 0
                        For COUNTER = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, COUNTER, "0.00")
                        Next
                        RowCnt = RowCnt + 1
                    End If
                    If Not IsDBNull(objRs.Fields("Hqr").Value) Then
                        PrevPartyVal = objRs.Fields("Hqr").Value
                    Else
                        PrevPartyVal = "UNKNOWN PARTY"
                    End If
                    ' The column is looked up only when the month changes. The match ignores case
                    ' and outer spaces and takes the first header equal to sMonth. With no match,
                    ' RetrieveRowIndex keeps its previous value, which is 0 for a party's first
                    ' month.
                    MonthVal = objRs.Fields("sMonth").Value
                    If MonthVal <> PrevMonthVal Then
                        For COUNTER = 1 To .MSHFlexGrid1.get_Cols() - 1
                            FieldValue = .MSHFlexGrid1.get_TextMatrix(0, COUNTER)
                            If LTrim(RTrim(UCase(MonthVal))) = LTrim(RTrim(UCase(FieldValue))) Then
                                RetrieveRowIndex = COUNTER
                                Exit For
                            End If
                        Next
                    End If
                    PrevMonthVal = objRs.Fields("sMonth").Value
                    ' A null sum, such as a header row with no detail lines through the LEFT JOIN,
                    ' counts as 0.
                    If Not IsDBNull(objRs.Fields("Amount").Value) Then
                        FltAmount = objRs.Fields("Amount").Value
                    Else
                        FltAmount = 0
                    End If
                    If RetrieveRowIndex > 0 Then
                        ' Sec sale only: on the first record of a month column not yet credited
                        ' (FltQty holds the last credited column), SumQty is added to that month
                        ' and to TOTAL, then cleared. Example for one party: a previous-month
                        ' inventory of 100 (C) is gathered, and the month then brings sales of 500
                        ' (A), credits of 50 (B) and a closing inventory of 120 (D). The cell
                        ' shows 100 + 500 - 50 - 120 = 430, and 120 opens the next month.
                        If objRs.Fields("Type1").Value = 5 Then
                            If FltQty <> RetrieveRowIndex Then
                                .MSHFlexGrid1.set_TextMatrix(RowIndex, RetrieveRowIndex, Format(Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, RetrieveRowIndex)) + Val(SumQty), "########0.00"))
                                CntValue(RetrieveRowIndex - 1) = Val(CntValue(RetrieveRowIndex - 1)) + Val(SumQty)
                                CntQtyNew(RetrieveRowIndex - 1) = Val(CntQtyNew(RetrieveRowIndex - 1)) + Val(SumQty)
                                TotalColIndex = .MSHFlexGrid1.get_Cols() - 1
                                .MSHFlexGrid1.set_TextMatrix(RowIndex, TotalColIndex, Format(Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, TotalColIndex)) + Val(SumQty), "########0.00"))
                                CntValue(TotalColIndex - 1) = Val(CntValue(TotalColIndex - 1)) + Val(SumQty)
                                CntQtyNew(TotalColIndex - 1) = Val(CntQtyNew(TotalColIndex - 1)) + Val(SumQty)
                                FltQty = RetrieveRowIndex
                                SumQty = 0
                            End If
                        End If
                        ' Type2 decides how a row counts. 'A' adds to the month cell, 'B'
                        ' subtracts, 'C' is only gathered into SumQty, and 'D' subtracts and is also
                        ' gathered. Each write updates four things: the month cell, the TOTAL
                        ' cell, and the HQtr and section accumulators at index column - 1.
                        If objRs.Fields("Type2").Value = "A" Then
                            ' The sum is written, then rewritten with "########0.00", which gives
                            ' two decimals and no thousands separator. Val can then read the text
                            ' back on the next addition: 1234.5 becomes "1234.50", whereas
                            ' "1,234.50" would read back as 1.
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, RetrieveRowIndex, Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, RetrieveRowIndex)) + Val(FltAmount))
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, RetrieveRowIndex, Format(Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, RetrieveRowIndex)), "########0.00"))
                            CntValue(RetrieveRowIndex - 1) = Val(CntValue(RetrieveRowIndex - 1)) + Val(FltAmount)
                            CntQtyNew(RetrieveRowIndex - 1) = Val(CntQtyNew(RetrieveRowIndex - 1)) + Val(FltAmount)
                            TotalColIndex = .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, TotalColIndex, Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, TotalColIndex)) + Val(FltAmount))
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, TotalColIndex, Format(Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, TotalColIndex)), "########0.00"))
                            CntValue(TotalColIndex - 1) = Val(CntValue(TotalColIndex - 1)) + Val(FltAmount)
                            CntQtyNew(TotalColIndex - 1) = Val(CntQtyNew(TotalColIndex - 1)) + Val(FltAmount)
                        ElseIf objRs.Fields("Type2").Value = "B" Then
                            ' Subtraction mirrors the 'A' branch: the month cell, TOTAL and both
                            ' accumulators all go down by the amount. Credit rows in net sale and
                            ' sec sale take this path.
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, RetrieveRowIndex, Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, RetrieveRowIndex)) - Val(FltAmount))
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, RetrieveRowIndex, Format(Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, RetrieveRowIndex)), "########0.00"))
                            CntValue(RetrieveRowIndex - 1) = Val(CntValue(RetrieveRowIndex - 1)) - Val(FltAmount)
                            CntQtyNew(RetrieveRowIndex - 1) = Val(CntQtyNew(RetrieveRowIndex - 1)) - Val(FltAmount)
                            TotalColIndex = .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, TotalColIndex, Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, TotalColIndex)) - Val(FltAmount))
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, TotalColIndex, Format(Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, TotalColIndex)), "########0.00"))
                            CntValue(TotalColIndex - 1) = Val(CntValue(TotalColIndex - 1)) - Val(FltAmount)
                            CntQtyNew(TotalColIndex - 1) = Val(CntQtyNew(TotalColIndex - 1)) - Val(FltAmount)
                        ElseIf objRs.Fields("Type2").Value = "C" Then
                            ' C amounts only gather. They reach the grid when the next month
                            ' column is first hit, at the carry step above.
                            SumQty = Val(SumQty) + Val(FltAmount)
                        ElseIf objRs.Fields("Type2").Value = "D" Then
                            ' A D row lowers the month by its closing inventory and gathers the
                            ' same amount, so the next month starts from it.
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, RetrieveRowIndex, Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, RetrieveRowIndex)) - Val(FltAmount))
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, RetrieveRowIndex, Format(Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, RetrieveRowIndex)), "########0.00"))
                            CntValue(RetrieveRowIndex - 1) = Val(CntValue(RetrieveRowIndex - 1)) - Val(FltAmount)
                            CntQtyNew(RetrieveRowIndex - 1) = Val(CntQtyNew(RetrieveRowIndex - 1)) - Val(FltAmount)
                            SumQty = Val(SumQty) + Val(FltAmount)
                            TotalColIndex = .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, TotalColIndex, Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, TotalColIndex)) - Val(FltAmount))
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, TotalColIndex, Format(Val(.MSHFlexGrid1.get_TextMatrix(RowIndex, TotalColIndex)), "########0.00"))
                            CntValue(TotalColIndex - 1) = Val(CntValue(TotalColIndex - 1)) - Val(FltAmount)
                            CntQtyNew(TotalColIndex - 1) = Val(CntQtyNew(TotalColIndex - 1)) - Val(FltAmount)
                        End If
                    Else
                        ' With no matching column (RetrieveRowIndex 0), only a C amount is kept.
                        ' Other amounts for that month do not appear in the grid.
                        If objRs.Fields("Type2").Value = "C" Then
                            SumQty = Val(SumQty) + Val(FltAmount)
                        End If
                    End If
                    RowFlexVal = AreaVal & "-" & PartyVal
                    objRs.MoveNext()
                Loop
                ' After the last record, the final HQtr total and section total are written, since
                ' no later Type change remains to trigger them.
                If RowCnt > 1 Then
                    If Cnt = 1 Then
                        RowIndex = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = RowIndex + 1
                        .MSHFlexGrid1.Row = RowIndex
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(RowIndex, 0, "HQtr TOTAL : ")
                        For COUNTER = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.Row = RowIndex
                            .MSHFlexGrid1.Col = COUNTER
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(RowIndex, COUNTER, Format(Val(CntValue(COUNTER - 1)), "########0.00"))
                        Next
                    End If
                End If
                If CntRow > 1 Then
                    ' Two rows are added, so one blank row separates the last block from the
                    ' section total.
                    RowIndex = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = RowIndex + 1
                    RowIndex = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = RowIndex + 1
                    .MSHFlexGrid1.set_TextMatrix(RowIndex, 0, GroupHead)
                    .MSHFlexGrid1.Row = RowIndex
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                    For COUNTER = 1 To .MSHFlexGrid1.get_Cols() - 1
                        .MSHFlexGrid1.Row = RowIndex
                        .MSHFlexGrid1.Col = COUNTER
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(RowIndex, COUNTER, Format(Val(CntQtyNew(COUNTER - 1)), "########0.00"))
                    Next
                End If
            End If

            ' objRs is closed only while still open (State 1), then released.
            If Not IsNothing(objRs) Then
                If objRs.State = 1 Then objRs.Close()
                objRs = Nothing
            End If

            ' A trailing empty row is added. FixedRows = 1 keeps the month headers in place, and
            ' Row and Col select the first data cell.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' Label3 keeps its font face and size but turns bold. Its text states the range as
            ' months, not days.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)

            .Label3.Text = "HQtr Party Wise Master Monthly Report From : " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")

            .Text = "|| HQtr Party Wise Master Monthly Report ||"

            ' The progress display is closed before the form is shown.
            pmsCloseProcess(ProcessId)
            .Show()

            ' The log receives the form caption, at most the first 200 characters of the label
            ' text, and the operator name.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With

        ' The connection is closed after the recordset has been released, and System.GC.Collect
        ' then asks for a full garbage collection.
        cn2.Close()
        objRs = Nothing
        System.GC.Collect()

    End Sub

End Class
