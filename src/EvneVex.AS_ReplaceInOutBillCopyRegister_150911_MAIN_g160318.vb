' Collects the date range and party selection for the replace-in/replace-out bill copy register,
' then hands them to the routine that builds the report. The main method settles the report dates
' from its arguments, the company year or a date dialog. It then lists the parties that have
' replace-in or replace-out entries in that range and shows them in a selection dialog. From the
' dialog's grids it builds a comma-separated party list and an in/out mode. It closes its own
' connection before passing these values on with the connection string.
#Region "Import"
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Text.RegularExpressions
#End Region 'Imports

Partial Public Class EvneVex

#Region "Replacement"


    Public Sub AS_ReplaceInOutBillCopyRegister_150911_MAIN_g160318(ByVal myform As Object, ByVal constring As String, _
                                                         ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                                         ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, _
                                                         Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
    
        ' Any runtime error from here on is skipped silently, so a failed query or grid read
        ' leaves variables at their defaults and execution goes on.
        On Error Resume Next
        Dim rs As Recordset = New Recordset
        Dim rs1 As Recordset = New Recordset
        Dim cnn As Connection = New Connection
        Dim Sm1 As String, l_sqlflg As String, l_sqlflg1 As String
        Dim prefix As String, l_ryear As String, pcodestr As String
        Dim cdt1g As Object, cdt2g As Object, e As Object
        Dim cdtf As Object, cdtt As Object
        Dim sql1 As Object, head As Object, rstr As Object, qty As Object, rate As Object, disc As Object, entitlement As Object, remarks As Object
        Dim color As Object, alignment As Object, filter As Object, sort As Object, width As Object, showtotal As Object
        Dim name As Object
        Dim i As Object
        Dim myform1 As New Object
        Dim t As Object
        Dim L As Object
        Dim j As Object
        Dim X As Object, k As Object, m As Object, n As Object, o As Object, P As Object
        Dim concat As Object
        Dim reportwithlegend As Object
        Dim reportlegend As Object
        Dim excelBody As Object
        Dim xlWorkSheet2 As Object
        Dim xlWorkSheet0 As Object
        Dim j1, k1, l1, m1, GT As Integer
        Dim rsnt3 As String
        Dim decpoint As Integer
        Dim sheetname As String
        Dim tmpdesripsplit
        Dim campoint As Integer, tmpdespoint As Integer, tmpdespoint1 As Integer, tmpdesri As String, bsamt As Double
        Dim disrate As Double, tmpdesri11 As String
        Dim reasoncode As String
        'Date format settings
        Dim recdateformat As Integer
        Dim dateformat As String
        Dim branchcodestate As Integer
        Dim branchcode As String
        Dim selection As Integer
        Dim simpleview As Boolean
        Dim ssql As String
        Dim ssql1 As String
        Dim pcodeg As Object

        cnn.Open(constring)
        ' Clears the caller's grid before anything else, so an early exit leaves it empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        On Error Resume Next
        Dim partynames As String
        Dim fn As Integer
        Dim pt As Boolean

        Dim myform_ As Object = myform
      
        cdt1 = cddt1
        cdt2 = cddt2

        ' When the shared report date is not used, a missing date or one equal to the midnight
        ' default is replaced by the company's yearfrom and yearto; h_cdt1 keeps yearfrom.
        If UseReportDateUniv = False Then
            rs = New Recordset
            Sm1 = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(Sm1, cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 cancels the report, and the connection is closed before
            ' leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Sub
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Sub
            End If
        End If
        ' Month-first strings of the settled dates, passed on to the register routine.
        cdt1g = Format(cdt1, "MM/dd/yyyy")
        cdt2g = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        'Settle UDate
        If Not IsDate(cdt1) Then Exit Sub
        If Not IsDate(cdt2) Then Exit Sub

        Dim t_table As String

        ' Party name and code from replace-in rows by creditdate and from replace-out rows by
        ' invdate, both within the range, using #MM/dd/yyyy# literals. The left join keeps entries
        ' with no matching party, so those rows carry null names.
        t_table="SELECT  party.pname, party.pcode FROM replacein " & _
                        "LEFT JOIN party ON replacein.pcode = party.pcode where replacein.creditdate between #" & _
                        Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# Union All " & _
                        "SELECT  party.pname, party.pcode FROM replaceout " & _
                        "LEFT JOIN party ON replaceout.pcode = party.pcode  where replaceout.invdate between #" & _
                        Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
        ' Collapses parties found on both sides into one row each, ordered by name, for the
        ' picker.
        Dim filter_table as string = "Select distinct pname,pcode from (" & t_table & ") order by pname"

        Call Sk_LoadCusparty(filter_table, 0, _
                            "PARTY NAME,CODE", "3600", "0", 1, cnn, 1, "", "Group By Party", _
                            "REPLACE IN,REPLACE OUT", 1, "", "3600", "0", 1, cnn, _
                            "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", _
                            0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A checked reject box ends the report without output.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then ' display reject parties
            If cnn.State = 1 Then cnn.Close()
            Exit Sub
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            Exit Sub
        End If

        j1 = 3
        Dim all As Boolean = False
        k = 0
        ' Joins column 3 of every row whose column 1 reads 1. If rows 1 and 3 are ticked with
        ' values A and C, the result is "A,C".
        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                If partynames = "" Then
                    partynames = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    partynames = partynames & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If
                k = 1
            End If
        Next
        ' If no row is ticked, every listed party is included.
        If (k = 0) Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If partynames = "" Then
                    partynames = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    partynames = partynames & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If
            Next
        End If

        ' The in/out mode comes from the second grid: both ticked gives 3, replace-in only gives
        ' 1, replace-out only gives 2. With neither ticked, the 3 set earlier stays.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            j1 = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 0 Then
            j1 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            j1 = 2
        End If
        ' Passed on as the all flag when Check1 is ticked.
        If SK_FrmCusparty.Check1.Checked = True Then
            all = True
        End If
        ' An empty list, for example from a picker with no rows, ends here and closes the
        ' connection.
        If partynames = "" Then
            If cnn.State = 1 Then cnn.Close()
            Exit Sub

        End If
        SK_FrmCusparty.Close()

        myform_ = Nothing
        ' The connection is closed before the hand-off, which receives only the connection string.
        If cnn.State = 1 Then cnn.Close()

        Call AS_ReplaceInOutBillCopyRegister_150911_g160318(myform, constring, cdt1, cdt2, CStr(cdt1g), CStr(cdt2g), partynames, j1, all, LoginOperator)
    End Sub

#End Region 'Replacement

End Class
