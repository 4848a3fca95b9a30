' Collects a date range and a list of party codes, then passes them to
' ReplInReplOutRegister_g160318 to produce the register. Dates come from the arguments, the
' company year bounds or a date dialog, and are stored in the shared cdt1 and cdt2 fields. Parties
' of account type 1 or 2 are loaded into the SK_FrmCusparty grid for selection. The codes of the
' ticked rows, or of every row when none is ticked, are joined into a comma-separated list before
' the connection is closed and the report is called.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB

Partial Public Class EvneVex
    Public Sub ReplInReplOutRegister_MAIN_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing step is skipped silently, and execution goes on with whatever values are
        ' left.
        On Error Resume Next


        Dim CurrentYear1 As Object
        Dim CurrentYear2 As Object
        Dim SqlStr As Object
        Dim sqlStr1 As Object


        Dim bcFrmCusparty As New ADODB.Connection
        bcFrmCusparty.Open(constring)

        ' Empties the caller's grid before the report fills it.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_Cols(0)

        cdt1 = cddt1
        cdt2 = cddt2


        Dim rsh As ADODB.Recordset

        If UseReportDateUniv = False Then
            rsh = New ADODB.Recordset
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            rsh.Open(SqlStr, bcFrmCusparty, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date equal to "12:00:00 AM" has no date part and is treated as unset, so the first
            ' company row supplies the year bounds.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsh("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsh("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsh("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsh.Close()
            ' A dialog result of 5 closes the connection and abandons the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then bcFrmCusparty.Close() : Exit Sub
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then bcFrmCusparty.Close() : Exit Sub
            End If
        End If

        Dim DateFrom : Dim DateTo
        DateFrom = Format(cdt1, "MM/dd/yyyy") : DateTo = Format(cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = cdt1 : cddt2 = cdt2



        If IsDate(cdt1) = False Then Exit Sub
        If IsDate(cdt2) = False Then Exit Sub

        SqlStr = "select pname,pcode  from party where accounttype= 1 or accounttype= 2 order by pname"
        CurrentYear1 = "1"
        CurrentYear2 = "3000,1000"
        sqlStr1 = "SELECT PNAME,PCODE"
        ' The selection list is titled "Select The Range".
        Sk_LoadCusparty(SqlStr, 0, sqlStr1, CurrentYear2, CurrentYear1, 1, bcFrmCusparty, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Dim y
        If SK_FrmCusparty.cbCheckReject.Checked Then bcFrmCusparty.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then Exit Sub
        Dim psopencode : Dim pclosecode
        y = 0
        Dim i

        ' The loops start at row 1, so a grid with one row has nothing to select.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            bcFrmCusparty.Close()
            Exit Sub
        End If

        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' A 1 in column 1 marks a ticked row, and column 3 holds its code. For example, ticked
            ' codes A and C give "A,C".
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If psopencode = "" Then
                    psopencode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    psopencode = psopencode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)

                End If
                pclosecode = pclosecode + 1
                y = y + 1
            End If
        Next i


        ' When nothing is ticked, every code is joined, with ", " as the separator.
        If y = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If psopencode = "" Then
                    psopencode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    psopencode = psopencode & ", " & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)

                End If
                pclosecode = pclosecode + 1
            Next i
        End If


        ' State 1 is adStateOpen.
        If bcFrmCusparty.State = 1 Then bcFrmCusparty.Close()


        ReplInReplOutRegister_g160318(myform, constring, cdt1, cdt2, DateFrom, DateTo, psopencode, LoginOperator)


    End Sub
End Class
