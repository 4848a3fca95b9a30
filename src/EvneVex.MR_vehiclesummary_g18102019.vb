' Builds a vehicle summary report for a date range and a set of transports the user picks. It
' opens an ADODB connection from the given string and settles the date range from the caller, the
' company's year bounds or a date dialog. It then lists the distinct transports sold in that range
' for the user to tick, and joins the ticked names into a quoted SQL list. The range and list are
' pushed as a new DispRecord entry, the companion sub fills myform, and the stack depth and array
' come back in retval11. A cancel, an empty selection or a failed open exits early and returns
' Nothing.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' DispRecord is an array, so writes to it reach the caller even though it is passed ByVal,
    ''' while the incremented DispStack does not.
    ''' </summary>
    Public Function MR_vehiclesummary_g18102019(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        Dim sql0 As String
        Dim i As Object, J, K As Integer
        Dim rsdate As ADODB.Recordset
        Dim cnstr22 As ADODB.Connection
        Dim tCustCodesel As String
        Dim tSelField As String
        Dim sselcnt As String
        Dim fdate As String
        Dim tdate As String
        Dim titlecol As String
        Dim titlestr As String
        Dim axfdate As String
        ' Any failing statement from here on is skipped and execution continues, so a failed open
        ' or query is detected from the object's state instead.
        On Error Resume Next
        cnstr22 = New ADODB.Connection
        cnstr22.Open(constring)
        If cnstr22.State <> ADODB.ObjectStateEnum.adStateOpen Then
            Exit Function
        End If
        ' Clears the target form's grid and captions first, so any later early exit leaves the
        ' form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rsdate = New ADODB.Recordset
            sql0 = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(sql0, cnstr22, ADODB.CursorTypeEnum.adOpenStatic)
            If rsdate.State <> ADODB.ObjectStateEnum.adStateOpen Then
                cnstr22.Close()
                Exit Function
            End If
            ' A passed date that is not a date, or is only the bare midnight value, counts as
            ' unset, and the range falls back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsdate.Fields("yearto").Value
                cdt1.AddDays(1)
                axfdate = rsdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsdate.Close()

            ' A dialog result of 5 ends the report, and the connection is closed before leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnstr22.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the dialog appears only when a passed date is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnstr22.Close()
                    Exit Function

                End If
            End If
        End If
        ' The month-first format suits the #...# date literals in the query below, so 1 April 2019
        ' becomes 04/01/2019.
        fdate = Format$(cdt1, "MM/dd/yyyy")
        tdate = Format$(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' A blank transport is returned as a single space so that it still shows as a row that can
        ' be picked.
        sql0 = " select distinct iif(sale.transport = '',' ',sale.transport) as transport from sale where sale.invdate between # " & fdate & "# and # " & tdate & " # "
        tSelField = "TRANSPORT"
        titlecol = "2500"
        sselcnt = "1"
        titlestr = "Select Transport Wise Report"
        Sk_LoadCusparty(sql0, 0, tSelField, titlecol, sselcnt, 1, cnstr22, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, titlestr, "", "", False)
        ' Stops if the user rejected the picker or if the grid holds only its header row, meaning
        ' no sales fell in the range.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnstr22.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cnstr22.Close()
            Exit Function
        End If
        K = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Column 1 holds the tick flag and column 2 the transport name, and each name is
            ' quoted with its own quotes doubled, so ticked A'B and C give 'A''B','C'.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If tCustCodesel = "" Then
                    tCustCodesel = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                Else
                    tCustCodesel = tCustCodesel & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                End If
                J = J + 1 'check entries at least one is selected
                K = K + 1
            End If
        Next i
        ' When nothing is ticked, every unticked row is taken instead, so an empty pick means all
        ' transports.
        If K = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 0 Then
                    If tCustCodesel = "" Then
                        tCustCodesel = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        tCustCodesel = tCustCodesel & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If
                End If
            Next i
        End If
        If tCustCodesel = "" Then
            MsgBox("No Selection....!!!")
            cnstr22.Close()
            Exit Function
        End If
        cnstr22.Close()

        ' The new stack entry keeps everything needed to rebuild the report later: a label, the
        ' form, the connection string, the formatted and raw dates, and the transport list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Vehicle Report Vehicle Summary|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fdate
        DispRecord(DispStack, 4) = tdate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = tCustCodesel
        MR_vehiclesummarySub_g18102019(myform, constring, fdate, tdate, cdt1, cdt2, tCustCodesel, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' The new depth reaches the caller only through key "1", because DispStack is passed
        ' ByVal.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class
