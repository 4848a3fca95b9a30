' Builds a supplier-wise bill detail report covering purchase and/or transfer-in entries over a
' date range, using an ADODB connection opened from the given connection string. Dates come from
' the caller, from the company year bounds, or from a date dialog. The user then picks invoice
' types in SK_FrmCusparty, and those ticks become GroupType, the form caption and the label. The
' request is pushed onto DispRecord before SK_PartyPurchTranSferInReport fills the form, and the
' new stack depth and array are returned through retval11.
Imports ADODB
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Public Class EvneVex

    Public Function SK_PartyPurchTranSferInReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Errors never stop the method: a failed open or query just skips that statement and
        ' execution continues with the next.
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)
        ' Empties the grid first so the report always starts from zero rows and columns.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        Dim TmpStr1 As String
        Dim GroupType As String
        myform.Label3.Text = ""
        myform.text = ""
        With myform

            ' The working dates live in cdt1 and cdt2 rather than locals, so the code below and
            ' the report call share them.
            cdt1 = cddt1
            cdt2 = cddt2

            If UseReportDateUniv = False Then
                Dim rs As New Recordset
                TmpStr1 = "SELECT yearfrom, yearto,prefix From company"
                rs.Open(TmpStr1, cn, CursorTypeEnum.adOpenStatic)
                ' An unassigned Date equals "12:00:00 AM", so a missing or default date on either
                ' end falls back to the company yearfrom and yearto values.
                If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                    cdt1 = rs.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = rs.Fields("yearto").Value
                    cdt1.AddDays(1)
                    Dim tmpdate As Date
                    tmpdate = rs.Fields("yearfrom").Value
                    cdt1.AddDays(-1)

                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                rs.Close()
                ' A dialog return of 5 closes the connection and leaves without a result.
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            Else
                If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
                End If
            End If

            Dim ffdt1 As String
            Dim ffdt2 As String
            ' Month-first text forms of the dates are passed on and stored alongside the Date
            ' values.
            ffdt1 = Format(cdt1, "MM/dd/yyyy")
            ffdt2 = Format(cdt2, "MM/dd/yyyy")

            ' These parameters are ByVal, so overwriting them changes only this method's copies.
            cddt1 = cdt1
            cddt2 = cdt2

            If Not IsDate(cdt1) Then
                Exit Function
            End If

            If Not IsDate(cdt2) Then
                Exit Function
            End If
            Call SK_LoadCusparty("|SL|Purchase,TransferIn", 1, "", "3600", "1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Else

                ' A grid with only its header row offers nothing to choose, so the method stops.
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function

                Dim cp As Integer
                Dim acsCountStr As String
                acsCountStr = "0"
                ' Counts rows whose column 1 reads 1, meaning ticked.
                For cp = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cp, 1)) = 1 Then
                        acsCountStr = Val(acsCountStr) + 1
                    End If
                Next cp
                If acsCountStr > 0 Then
                    .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
                    ' Row 1 is Purchase and row 2 is TransferIn. For example, ticks 1 and 0 give
                    ' "Purchase", 0 and 1 give "TransferIn", and 1 and 1 give "Both".
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                        If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                            GroupType = "Both"
                            .Text = "|| Supplier Wise Bill Detail Accounts Special ||"
                            .Label3.Text = "Purchase And TransferIn Detail From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
                        Else
                            GroupType = "Purchase"
                            .Text = "|| Supplier Wise Bill Detail Accounts Special ||"
                            .Label3.Text = "Purchase Detail From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
                        End If
                    Else
                        If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                                GroupType = "Both"
                                .Label3.Text = "Purchase And TransferIn Detail From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
                            Else
                                .Text = "|| Supplier Wise Bill Detail Accounts Special ||"
                                GroupType = "TransferIn"
                                .Label3.Text = "TransferIn Detail From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
                            End If
                        End If
                    End If
                Else
                    ' With nothing ticked, the report falls back to both types.
                    GroupType = "Both"
                    .Text = "|| Supplier Wise Bill Detail Accounts Special ||"
                    .Label3.Text = "Purchase And TransferIn Detail From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")

                End If
                myform.Show()
                SK_FrmCusparty.Close()

                ' DispStack is ByVal, so the new depth reaches the caller only through retval11
                ' key "1". The array elements written below are shared with the caller, because
                ' arrays are reference objects.
                DispStack = DispStack + 1
                ' Each stack row holds a tag, the form, the connection string, both dates as text,
                ' both month-first strings and GroupType, which are the values handed to
                ' SK_PartyPurchTranSferInReport.
                DispRecord(DispStack, 0) = "SUPPLIER WISE BILL DETAIL|PMS|" & 3
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(cdt1)
                DispRecord(DispStack, 4) = CStr(cdt2)
                DispRecord(DispStack, 5) = ffdt1
                DispRecord(DispStack, 6) = ffdt2
                DispRecord(DispStack, 7) = GroupType

                SK_PartyPurchTranSferInReport(myform, constring, cdt1, cdt2, ffdt1, ffdt2, GroupType, LoginOperator)
                ' retval11 is cleared before reuse, so its keys "1" and "2" are added fresh on
                ' every call.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)

                cn.Close()
                Return retval11
            End If
        End With

    End Function
End Class
