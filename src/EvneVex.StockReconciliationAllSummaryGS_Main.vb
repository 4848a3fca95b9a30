' Builds the all-godown sales and stock summary report. The entry routine clears the caller's grid
' and settles the report period from the passed dates or the company's financial year. It then
' opens a selection dialog for one godown and one of six rate types. The period, godown and rate
' index are pushed onto the caller's display stack and passed to StockReconciliationAllSummaryGS.
' A separate helper totals one size column of sizedata for a given record, number, item and batch.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' Sums the column named by SizeNo over matching sizedata rows; the name is trimmed and any ]
    ''' doubled so it stays inside the bracketed identifier, and the text filters have single quotes
    ''' doubled.
    ''' </summary>
    Public Function ShowCalSizeQty_g170318(ByVal constring As Object, ByVal Recordof As Object, ByVal RNo As Object, ByVal Pno1 As Object, ByVal BatNo As Object, ByVal SizeNo As Object) As Object
        On Error Resume Next
        Dim retval As Object
        Dim rsTrans As New ADODB.Recordset
        Dim cn As New ADODB.Connection
        Dim c As Object
        cn.Open(constring)

        c = SizeNo

        ' Str gives non-negative numbers a leading space, which LTrim strips, so Pno1 = 12 becomes
        ' pno1 =12.
        rsTrans.Open("select sum([" & VB.Replace(VB.LTrim(VB.RTrim(c)), "]", "]]") & "]) as stot  from sizedata where recordof ='" & VB.Replace(VB.LTrim(Recordof), "'", "''") & "' and rno ='" & VB.Replace(VB.LTrim(RNo), "'", "''") & "' and pno1 =" & VB.LTrim(Str(Pno1)) & " and batchno ='" & VB.Replace(VB.LTrim(BatNo), "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' SUM yields NULL when no row matches, so that case returns 0 instead of DBNull.
        If IsDBNull(rsTrans.Fields("stot").Value) Then
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
            retval = 0
        Else
            retval = rsTrans.Fields("stot").Value
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
        End If
        Return retval
    End Function

    Public Function StockReconciliationAllSummaryGS_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0) As Object
        On Error Resume Next

        Dim cdeleg As New clsPmsErrorLog
        Dim tcn As New ADODB.Connection
        Dim rfd3 As ADODB.Recordset
        Dim seli1 As String
        Dim val1, val2, val3, val4, val5, val6, val8, implicateString As String
        Dim aliasstring As String
        Dim retval As Object
        Dim opers As Integer
        Dim Cnt As Object

        tcn.Open(constring)

        ' The grid and captions are reset before any dialog runs, so a cancelled run still leaves
        ' the form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        ' From here on the shared fields cdt1 and cdt2 carry the period, not the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim refyear As Date
        If UseReportDateUniv = False Then
            '''RefYear

            rfd3 = New ADODB.Recordset
            seli1 = "SELECT yearfrom, yearto,prefix From company"
            rfd3.Open(seli1, tcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing with "12:00:00 AM" catches a Date left at its default value, because that
            ' string converts to midnight of the minimum date.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                ' With no usable dates, the period falls back to the company's yearfrom and
                ' yearto.
                cdt1 = rfd3.Fields("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = rfd3.Fields("yearto").Value
                cdt1.AddDays(1)
                refyear = rfd3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else

                cdt1 = cddt1
                cdt2 = cddt2

            End If

            rfd3.Close()
            ' A result of 5 from the date dialog abandons the report and returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then tcn.Close() : Return retval
        Else
            ' In this branch the company year is not read; the dialog appears only when either
            ' date is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then tcn.Close() : Return retval
            End If

        End If

        val1 = Format(cdt1, "MM/dd/yyyy")
        val2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then tcn.Close() : Return retval
        If IsDate(cdt2) = False Then tcn.Close() : Return retval


        val3 = "select GodownName from Godown"
        val4 = "Select Godown"
        val6 = "3000"
        val5 = "1" '''Single Select

        ' The six rate names listed here line up with the six rows of the dialog's second grid
        ' that set opers below.
        implicateString = "|SL|PURCHASE RATE, SALE RETE, TRADE RATE, INST RATE, NET RATE, MRP RATE"
        aliasstring = "Select Godown / Rate Type"
        Sk_ModCusparty.Sk_LoadCusparty(val3, 0, val4, val6, val5, 2, tcn, 0, "", "", implicateString, 1, "", "4000", "1", 2, tcn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, aliasstring, "", "", False)

        ' With the reject box checked, no report runs and Nothing is returned.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then


        Else
            ' Column 1 holds the selection mark; if several rows are marked, the last one's column
            ' 2 becomes the godown.
            For Cnt = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Cnt, 1) = 1 Then
                    val8 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Cnt, 2)
                End If
            Next Cnt


            ' The first marked rate row sets opers; with none marked it defaults to 1.
            If (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1) Then
                opers = 1
            ElseIf (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1) Then
                opers = 2
            ElseIf (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1) Then
                opers = 3
            ElseIf (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1) Then
                opers = 4
            ElseIf (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(5, 1) = 1) Then
                opers = 5
            ElseIf (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(6, 1) = 1) Then
                opers = 6
            Else
                opers = 1
            End If
            Sk_ModCusparty.SK_FrmCusparty.Close()

            ' The title, form, connection string, dates, rate index and godown are stored at the
            ' new stack level.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sales & Stock Statement ALL Summary|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = CStr(opers)
            DispRecord(DispStack, 6) = val8

            StockReconciliationAllSummaryGS(myform, constring, cdt1, cdt2, opers, val8)

            ' DispStack is passed ByVal, so the incremented count reaches the caller only through
            ' retval11, under key 1, with the record table under key 2.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            tcn.Close()
            Return retval11
        End If
        tcn.Close()
        Return retval
    End Function

End Class
