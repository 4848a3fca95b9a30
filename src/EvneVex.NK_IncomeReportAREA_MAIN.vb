' Builds an income report filtered by area. It opens a database connection, settles the report
' date range (from the caller, the company's year bounds or a date dialog), and shows the area
' list in a selection form. It joins the chosen area numbers into a comma-separated list, or uses
' every listed area if none is ticked. It records the call on the DispStack/DispRecord stack, runs
' NK_IncomeReportAREA and returns retval11.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Partial Public Class EvneVex

    Function NK_IncomeReportAREA_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Any runtime error is skipped and execution moves on, so a failed query or grid access
        ' does not stop the function.
        On Error Resume Next
        Dim SQLstring, fgdt1, fgdt2, frm_no, frm_date, RetunValue, ISSUEDATE As Object
        Dim LineID, SortID As Object
        Dim AreaWise As Object

        Dim LastySalesDate As Object
        Dim ssdt1 As Object
        Dim ssdt2 As Object
        Dim sbno As Object
        Dim s_no As Object
        Dim amount As Object
        Dim amount1 As Object

        Dim f As Object
        Dim rcrdst As ADODB.Recordset
        Dim SQLstring1 As Object
        Dim SelectClause As Object
        Dim ColAlign As Object
        Dim ColWidth As Object
        Dim CferArea As String = ""
        Dim RecCount As Object
        Dim ctr1 As Object
        Dim ctr2 As Object
        Dim clsPmsErrorLogObj As New clsPmsErrorLog
        Dim PmsCnn As New ADODB.Connection
        PmsCnn.Open(constring)
        ' Clears the caller's result grid before the new report fills it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        ' cdt1 and cdt2 are shared with Sk_CallDateDialog and the later formatting. They start as
        ' the caller's dates.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rcrdst = New ADODB.Recordset
            SQLstring = "SELECT yearfrom, yearto,prefix From company"
            rcrdst.Open(SQLstring, PmsCnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that compares equal to midnight with no day part counts as missing, as does
            ' one that is not a date. In that case the company's yearfrom/yearto bounds are used.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rcrdst.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rcrdst.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rcrdst.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rcrdst.Close()
            ' A dialog result of 5 cancels the report and closes the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                PmsCnn.Close()
                Exit Function
            End If
        Else
            ' Here the dialog appears only when the passed dates are missing or invalid.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    PmsCnn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The month/day/year strings are what the report call and the stored record receive.
        fgdt1 = Format(cdt1, "MM/dd/yyyy")
        fgdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        SQLstring = "SELECT area.areaname,area.areano FROM area ORDER BY areaname"
        SelectClause = "SELECT AREA NAME, AREA NO"
        ColAlign = "1,1"
        ColWidth = "3500,2000"

        ' Fills SK_FrmCusparty with areaname/areano rows for the user to tick.
        Call Sk_LoadCusparty(SQLstring, 0, SelectClause, ColWidth, ColAlign, 1, PmsCnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        With SK_FrmCusparty
            If .cbCheckReject.Checked = True Then
                PmsCnn.Close()
                Exit Function
            Else
                RecCount = 0
                AreaWise = ""
                ' A grid with only its header row has no areas, so nothing is reported.
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    PmsCnn.Close()
                    Exit Function
                End If
                ' A row counts as chosen when column 1 holds 1. Column 3 supplies its area number.
                ' For example, ticking rows with numbers 3 and 7 gives CferArea "3,7".
                For ctr1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    'check whether the area is selected
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 1) = 1 Then
                        If CferArea = "" Then
                            CferArea = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 3)
                        Else
                            CferArea = CferArea & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 3)
                        End If
                        AreaWise = AreaWise + 1
                        RecCount = RecCount + 1
                    End If
                Next

                ' If no row is ticked, every listed area is included instead.
                If RecCount = 0 Then
                    For ctr2 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If CferArea = "" Then
                            CferArea = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr2, 3)
                        Else
                            CferArea = CferArea & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr2, 3)
                        End If
                        AreaWise = AreaWise + 1
                    Next
                End If
                If CferArea = "" Then
                    PmsCnn.Close()
                    Exit Function
                Else
                    ' The connection and selection form are closed before the report runs, because
                    ' the report receives only constring and opens its own access.
                    PmsCnn.Close()
                    SK_FrmCusparty.Close()
                    ' Pushes an entry holding the form, connection string, both date forms and the
                    ' area list. DispRecord is an array, so the caller sees these writes, but the
                    ' DispStack increment stays local.
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = "Income Report Area Wise|PMS|" & 5
                    DispRecord(DispStack, 1) = myform
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = CStr(fgdt1)
                    DispRecord(DispStack, 4) = CStr(fgdt2)
                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)
                    DispRecord(DispStack, 7) = CferArea

                    Call NK_IncomeReportAREA(myform, constring, CStr(fgdt1), CStr(fgdt2), cdt1, cdt2, CferArea, LoginOperator, RptMenuPath, RptLegend, letterformat)
                    ' The stack position and the array are returned together through retval11.
                    retval11.Add("1", DispStack)
                    retval11.Add("2", DispRecord)
                    Return retval11
                End If
            End If
        End With
    End Function

End Class
