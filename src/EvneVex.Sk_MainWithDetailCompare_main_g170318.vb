' Prepares and launches a data-difference comparison report. It opens an ADO connection and
' settles the report date range, either from the company financial year or through a date dialog.
' It then asks the user to pick one comparison type on a selection form, records the choices in
' the display stack and hands them to Sk_MainWithDetailCompare. The shared fields cdt1, cdt2 and
' h_cdt1 carry the dates between steps, and each early exit closes the connection first.
Partial Public Class EvneVex
    Public Sub Sk_MainWithDetailCompare_main_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object _
          , ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' Any runtime error is skipped and execution continues, so a failed open or query leaves
        ' later steps working with stale or empty values.
        On Error Resume Next

        Dim hy1 As String, hy2 As String, hy3 As String, hy4 As String, eCol As Integer
        Dim zcdt1 As String, zcdt2 As String
        Dim adoconx As New ADODB.Connection
        Dim rs3 As ADODB.Recordset

        ADOStrcnn = constring

        adoconx.Open(constring)

        ' Clears the caller's grid and both selection-form grids so nothing from an earlier run
        ' remains.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0


        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        cdt1 = cddt1
        cdt2 = cddt2

        ' The company table's yearfrom and yearto replace the passed dates only when either one is
        ' not a date or equals midnight, as a default date value does.
        If UseReportDateUniv = False Then

            rs3 = New ADODB.Recordset
            hy1 = "SELECT yearfrom, yearto,prefix From company"
            rs3.Open(hy1, adoconx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or
              IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs3.Fields("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = rs3.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rs3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs3.Close()
            ' On this branch the date dialog always appears, and a return of 5 ends the run.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                adoconx.Close()
                Exit Sub
            End If
        Else
            ' With the universal report date on, the dialog appears only when a passed date is
            ' missing or at midnight.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or
               IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    adoconx.Close()
                    Exit Sub
                End If
            End If
        End If
        ' For example, 31 March 2018 becomes "03/31/2018".
        zcdt1 = Format(cdt1, "MM/dd/yyyy")
        zcdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        hy1 = ""

        hy1 = "|SL|PUR RATE DIFF(BATCH), MISMATCH NO,MISMATCH NO-ITEM,MISSED USED TAXPLAN,MISSED BATCH IN STOCK"

        hy2 = "Select type"
        hy3 = "3000"
        hy4 = "1"
        Sk_LoadCusparty(hy1, 1, hy2, hy3, hy4, 2, adoconx, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A rejected selection ends the run before any report work.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            adoconx.Close()
            Exit Sub
        End If

        ' eCol takes the first of rows 1 to 5 whose column 1 holds 1. With rows 2 and 4 both
        ' marked it is 2, and with none marked it stays 0.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            eCol = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            eCol = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            eCol = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
            eCol = 4
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
            eCol = 5
        End If

        adoconx.Close()

        ' Pushes a "DATA DIFF" entry into the next DispRecord slot, holding the form, the
        ' connection string, both dates in raw and formatted text, and the chosen type.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "DATA DIFF"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = zcdt1
        DispRecord(DispStack, 6) = zcdt2
        DispRecord(DispStack, 7) = CStr(eCol)

        Sk_MainWithDetailCompare(myform, constring, zcdt1, zcdt2, cdt1, cdt2, eCol, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

    End Sub
End Class
