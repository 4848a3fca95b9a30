' Two entry routines collect the parameters for a report and then hand off to the routine that
' builds it. Each one opens an ADODB connection and settles the date range in the shared cdt1 and
' cdt2, using the company year when the range is unset. It then shows the date dialog and fills
' the shared SK_FrmCusparty picker through Sk_LoadCusparty. It reads the rows checked there,
' pushes a record onto the DispRecord stack and calls the report routine. Each picker result is
' read only after Sk_LoadCusparty returns, and the form is closed before the report runs.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.ApplicationServices

Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports ADODB
Imports VB6 = Microsoft.VisualBasic.Compatibility

Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound because Option Strict is off, so mshflexgrid1 and its members are
    ''' resolved at run time on whatever form is passed in.
    ''' </summary>
    Sub Sk_GodownTransactionProductWise_MAIN_g300418(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing line is skipped and the next one still runs, so a failed open or query
        ' leaves later steps working with whatever state is already there.
        On Error Resume Next

        Dim ss As String, ss1 As String, ss2 As String, yearfrom As Date
        Dim ssdate1 As String, ssdate2 As String, ssdate3 As String, ssdate4 As String
        Dim ssdate5 As String, ssdate6 As String, list As String, i As Integer, c As Integer, co As Integer
        Dim cnn As New ADODB.Connection
        Dim rs As ADODB.Recordset

        ADOStrcnn = constring
        cnn.Open(constring)

        ' Clears the caller's grid and both picker grids so that no rows from an earlier run mix
        ' with the new pick.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        ' From here on the range lives in the shared cdt1 and cdt2, and later steps format and
        ' pass these fields rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, the company row fills an unset range and the date
        ' dialog is always shown. When it is True, the dialog appears only if the range is unset.
        If UseReportDateUniv = False Then

            Dim rs1 As New ADODB.Recordset

            ss = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(ss, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A value that is not a date, or that equals the string "12:00:00 AM", counts as
            ' unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfrom = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()

            ' A dialog result of 5 ends the routine, and the connection is closed first because
            ' nothing else closes it on this path.
            If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Sub

        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Sub
            End If

        End If

        ssdate1 = Format(cdt1, "MM/dd/yyyy")
        ssdate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' Passes the godown query sorted by name with mode 0, so the picker is filled from the
        ' database under the caption "Select The Range".
        ss1 = "SELECT GODOWN.GODOWNNAME, GODOWN.GODOWNNO FROM GODOWN ORDER BY GODOWNNAME"
        ss2 = "SELECT GODOWN"
        ssdate5 = "3000"
        ssdate6 = "1"
        Sk_LoadCusparty(ss1, 0, ss2, ssdate5, ssdate6, 2, cnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A checked cbCheckReject ends the run with only the connection closed, and no report is
        ' pushed or started.
        If (SK_FrmCusparty.cbCheckReject.Checked = True) Then
            cnn.Close()
        Else

            c = 0
            ' Rows = 1 means the grid holds only its header row, so there is nothing to pick.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cnn.Close() : Exit Sub

            ' Row 0 is the header. A 1 in column 1 marks a checked row, whose column 3 text is
            ' appended to a comma list. For example, checked rows holding "4" and "9" give list
            ' "4,9" with c = 2.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If list = "" Then
                        list = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        list = list & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    co = co + 1
                    c = c + 1
                End If
            Next
            ' If nothing was checked, every row goes into the list, so no selection means all
            ' godowns.
            If c = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If list = "" Then
                        list = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        list = list & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    co = co + 1
                Next
            End If
            cddt1 = cdt1
            cddt2 = cdt2
            SK_FrmCusparty.Close()

            cnn.Close()

            If list = "" Then
                SK_FrmCusparty.Close()
                Exit Sub
            Else
                ' DispStack is passed ByVal, so only the write to Module1 lets the caller see the
                ' new top.
                DispStack = DispStack + 1
                ' DispStack is ByVal, so the new top goes back to the caller through Module1.DispStack.
                Module1.DispStack = DispStack
                ' DispRecord is an array, so these writes reach the caller even though it is
                ' passed ByVal. Slots 0 to 7 hold the title, form, connection string, both
                ' formatted dates, both dates as text and the list.
                DispRecord(DispStack, 0) = "DAILY SALES TRACKER"
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = ssdate1
                DispRecord(DispStack, 4) = ssdate2
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = list

                ' Both the MM/dd/yyyy strings and the Date values are passed, along with the comma
                ' list built above.
                Sk_GodownTransactionProductWise(myform, constring, ssdate1, ssdate2, cdt1, cdt2, list, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Only the accepted path reaches Return. If the pick is rejected, no value is assigned and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function Sk_MainWithDetailCompare_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim ss As String, ss1 As String

        Dim ssdate1 As String, ssdate2 As String, ssdat4 As String, ssdate6 As String, list As String, yearfrom As Date, yearto As Date
        Dim ent As New clsPmsErrorLog

        Dim cnn As New ADODB.Connection
        cnn.Open(constring)
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2


        If UseReportDateUniv = False Then

            Dim rs1 As New ADODB.Recordset

            ss = "SELECT yearfrom, yearto,prefix From company"

            rs1.Open(ss, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfrom = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()

            If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Function

        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Function
            End If

        End If

        ssdate1 = Format(cdt1, "MM/dd/yyyy")
        ssdate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ss = ""

        ' Instead of a query, this passes a fixed option list, a leading "|SL|" followed by five
        ' comma-separated labels, with mode 1 in the call below.
        ss = "|SL|PUR RATE DIFF(BATCH), MISMATCH NO,MISMATCH NO-ITEM,MISSED USED TAXPLAN,MISSED BATCH IN STOCK"

        ss1 = "Select type"
        ssdat4 = "5000"
        ssdate6 = "1"
        Dim Msg1 As String = "Select Invoice Type Report"
        Sk_LoadCusparty(ss, 1, ss1, ssdat4, ssdate6, 2, cnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Msg1, "", "", False)

        Dim number As Integer
        If (SK_FrmCusparty.cbCheckReject.Checked = True) Then

        Else
            ' The first checked row among rows 1 to 5 sets number. Later rows are ignored, and
            ' number stays 0 when none is checked.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                number = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    number = 2
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                        number = 3
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                            number = 4
                        Else
                            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
                                number = 5
                            End If
                        End If
                    End If
                End If
            End If

            SK_FrmCusparty.Close()

            cnn.Close()

            ' Here the new top is not written to Module1. It goes back to the caller in retval11
            ' under key "1", with the array under key "2".
            DispStack = DispStack + 1
            ' The tag always ends in the fixed 5, whatever number was picked. The picked value is
            ' stored separately in slot 7.
            DispRecord(DispStack, 0) = "DATA DIFF|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = ssdate1
            DispRecord(DispStack, 4) = ssdate2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(number)
            ' Sk_MainWithDetailCompare runs before retval11 is filled, so the caller receives the
            ' stack state only after the report routine has returned.
            Sk_MainWithDetailCompare(myform, constring, ssdate1, ssdate2, cdt1, cdt2, number, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function

End Class
