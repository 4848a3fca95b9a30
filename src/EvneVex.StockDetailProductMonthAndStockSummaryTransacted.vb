' Two report launchers share one flow: open an ADODB connection, clear the caller's grid and
' captions, settle the report date range in the shared cdt1 and cdt2, then let the user pick
' options through Sk_LoadCusparty and read the ticks back from SK_FrmCusparty's grids. The first
' reads four transaction-type flags and an include-free flag, then runs
' RG_StockDetailProductDateWise. The second picks group or company mode, then specific groups or
' companies, and runs RG_StockSummaryTransactedRate. Before running, each pushes its inputs onto
' DispRecord at the next DispStack slot and hands both back through retval11. Each dialog's grid
' is read before SK_FrmCusparty is closed, and the connection is closed before each exit.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports BasicFiles.BasicFile

Partial Public Class EvneVex


    ''' <summary>
    ''' Builds the product-wise date-wise stock report. The date range comes from cddt1 and cddt2,
    ''' the company year or the date dialog, and the transaction filters come from the ticks in the
    ''' option dialog.
    ''' </summary>
    Public Function RG_StockDetailProductMonth_DateWise(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Under On Error Resume Next a failing statement, such as CDbl on a non-numeric grid cell,
        ' is skipped and the next one runs, so a failure does not stop the method.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim PmsCn As New ADODB.Connection
        Dim PmsRs As ADODB.Recordset
        PmsCn.Open(constring)
        ' The caller's form is reached late-bound through Object, so it must expose mshflexgrid1,
        ' label3 and text. Its grid is emptied before any data is loaded.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim sstr As String
        Dim fstr As String
        Dim headername As String
        Dim fcdt As Date
        If UseReportDateUniv = False Then
            PmsRs = New ADODB.Recordset
            sstr = "SELECT yearfrom, yearto,prefix From company"
            PmsRs.Open(sstr, PmsCn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Comparing a Date with "12:00:00 AM" is true for a Date holding only midnight of the
            ' default day, which catches dates the caller never set. Either unset date switches
            ' the whole range to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = PmsRs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = PmsRs.Fields("yearto").Value
                cdt1.AddDays(1)
                fcdt = PmsRs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            PmsRs.Close()
            ' In this branch the date dialog is always shown, even when both dates were given. A
            ' return of 5 closes the connection and leaves without a result.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                PmsCn.Close()
                Exit Function
            End If
        Else
            ' With the shared report dates in use, the dialog appears only when one of the two
            ' dates is unset.
            If (IsDate(cdt1) = False Or cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    PmsCn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Both ends are formatted month first, so the 5th of March shows as 03/05 followed by the
        ' four-digit year. These strings are passed on as headername and fstr.
        headername = Format(cdt1, "MM/dd/yyyy")
        fstr = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim CustTitle As String
        Dim AcYrCap As String
        Dim AcYrStr As String

        ' Rows 1 to 4 of MSHFlexGrid1 are read below in the order of these four captions, and the
        ' single INCLUDE FREE choice is read from row 1 of MSHFlexGrid2.
        CustTitle = "|SL|TRANSFEROUT,TRANSFERIN,CREDIT,DEBIT"
        AcYrStr = "|SL|INCLUDE FREE"
        AcYrCap = "Select Invoice Type Report"
        Sk_LoadCusparty(CustTitle, 1, "SELECT TYPE", "3000", "1", 1, PmsCn, 0, "", "", AcYrStr, 1, "SELECT TYPE", "3000", "1", 1, PmsCn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, AcYrCap, "", "", False)
        ' A rejected dialog only closes the connection, so no report runs and nothing is added to
        ' DispRecord.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            PmsCn.Close()
        Else
            Dim transout As Integer
            Dim transin As Integer
            Dim credit As Integer
            Dim debit As Integer
            Dim includefree As Integer
            ' A grid with only row 0 offers no choices, so the form and the connection are closed
            ' without running the report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                PmsCn.Close()
            Else
                transout = 0
                transin = 0
                credit = 0
                debit = 0
                includefree = 0
                ' Column 1 holds the tick value. Each flag becomes 1 only when its cell converts
                ' to exactly 1; any other value leaves it at 0.
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                    transout = 1
                End If
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                    transin = 1
                End If
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1)) = 1 Then
                    credit = 1
                End If
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1)) = 1 Then
                    debit = 1
                End If
                If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 1 Then
                    includefree = 1
                End If
                SK_FrmCusparty.Close()

                ' DispStack is passed by value, so the new count reaches the caller only through
                ' retval11. DispRecord is an array, so these writes land in the caller's array,
                ' and the index must stay within its first dimension.
                DispStack = DispStack + 1
                ' Slot 0 holds the title and tags and slot 1 the form. Slots 2 to 11 hold the
                ' arguments in the order RG_StockDetailProductDateWise takes them, with the dates
                ' stored both formatted and as CStr text.
                DispRecord(DispStack, 0) = "Stock Report Product Wise Date Wise|PMS|" + CStr(5)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = headername
                DispRecord(DispStack, 4) = fstr
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(transout)
                DispRecord(DispStack, 8) = CStr(transin)
                DispRecord(DispStack, 9) = CStr(credit)
                DispRecord(DispStack, 10) = CStr(debit)
                DispRecord(DispStack, 11) = CStr(includefree)

                RG_StockDetailProductDateWise(myform, constring, headername, fstr, cdt1, cdt2, transout, transin, credit, debit, includefree, LoginOperator)
                ' Key "1" carries the new stack depth and key "2" the record array.
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                PmsCn.Close()
                Return retval11
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds the transacted rate-wise stock summary over the settled date range, for either chosen
    ''' groups or chosen companies, using two dialogs in turn.
    ''' </summary>
    Public Function RG_StockSummaryTransactedRateWise(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim PmsCn As New ADODB.Connection
        Dim PmsRs As ADODB.Recordset
        PmsCn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim sstr As String
        Dim headername As String
        Dim fstr As String
        Dim fcdt As Date
        If UseReportDateUniv = False Then
            PmsRs = New ADODB.Recordset
            sstr = "SELECT yearfrom, yearto,prefix From company"
            PmsRs.Open(sstr, PmsCn, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = PmsRs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = PmsRs.Fields("yearto").Value
                cdt1.AddDays(1)
                fcdt = PmsRs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            PmsRs.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                PmsCn.Close()
                Exit Function
            End If
        Else
            If (IsDate(cdt1) = False Or cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    PmsCn.Close()
                    Exit Function
                End If
            End If
        End If
        headername = Format(cdt1, "MM/dd/yyyy")
        fstr = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim CustTitle As String
        Dim AcYrCap As String

        ' This first dialog only chooses the mode: tindex 1 for group, 2 for company.
        CustTitle = "|SL|GROUP WISE,COMPANY WISE"
        AcYrCap = "Select Group  Or Company Wise Report"
        Sk_LoadCusparty(CustTitle, 1, "", "3000", "1", 2, PmsCn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, AcYrCap, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            PmsCn.Close()
            Exit Function
        Else
            Dim tindex As Integer
            Dim str As String
            Dim i As Object
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                PmsCn.Close()
                Exit Function
            End If
            tindex = 0
            ' Group is tested first, so when both rows are ticked the group mode wins. With
            ' neither ticked, the method exits.
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                tindex = 1
                str = "GROUP,CODE"
                ' The query chosen here fills the second dialog, so group rows carry a group name
                ' and company rows a pcode.
                sstr = "SELECT groupname,gno FROM [group] order by groupname"
                AcYrCap = "Select Group Wise Report"
            ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                tindex = 2
                str = "COMPANY,CODE"
                sstr = "SELECT PNAME,pcode FROM party where accounttype=2 order by pname"
            Else
                SK_FrmCusparty.Close()
                PmsCn.Close()
                Exit Function
            End If
            SK_FrmCusparty.Close()

            AcYrCap = "Select Group / Company Wise Report"
            Sk_LoadCusparty(sstr, 0, str, "3000", "1", 1, PmsCn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, AcYrCap, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_FrmCusparty.Close()
                PmsCn.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                PmsCn.Close()
                Exit Function
            Else
                Dim transout As Integer
                Dim groupstring As String
                Dim companystring As String
                transout = 0
                groupstring = ""
                companystring = ""
                ' transout here counts ticked rows. Group names come from column 2, quoted, with
                ' inner apostrophes doubled, so A and B's become 'A','B''s'. Company codes come
                ' from column 3 unquoted, as in 12,40.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                        If tindex = 1 Then
                            If groupstring = "" Then
                                groupstring = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") + "'"
                            Else
                                groupstring = groupstring + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") + "'"
                            End If
                        Else
                            If companystring = "" Then
                                companystring = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                            Else
                                companystring = companystring + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                            End If
                        End If
                        transout = transout + 1
                    End If
                Next
                ' When nothing is ticked, every listed row is taken, so an empty choice means all
                ' groups or all companies.
                If transout = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If tindex = 1 Then
                            If groupstring = "" Then
                                groupstring = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") + "'"
                            Else
                                groupstring = groupstring + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") + "'"
                            End If
                        Else
                            If companystring = "" Then
                                companystring = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                            Else
                                companystring = companystring + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                            End If
                        End If
                    Next
                End If
                SK_FrmCusparty.Close()
                ' Slots 7 to 9 keep tindex and both lists. Only the list for the chosen mode is
                ' filled; the other stays empty.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Stock Summary Transacted Rate Wise|PMS|" + CStr(5)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = headername
                DispRecord(DispStack, 4) = fstr
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(tindex)
                DispRecord(DispStack, 8) = groupstring
                DispRecord(DispStack, 9) = companystring

                ' constring arrives as Object here, so it is converted to text for the report
                ' call.
                RG_StockSummaryTransactedRate(myform, CStr(constring), headername, fstr, cdt1, cdt2, tindex, groupstring, companystring, LoginOperator)
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                PmsCn.Close()
                Return retval11
            End If
        End If
    End Function
End Class
