' Builds the party-wise aged outstanding master report. It opens an ADODB connection, clears the
' calling form's grid and captions, and settles the date range from the passed dates, the company
' year or a date dialog. It then shows a party picker and joins the chosen party codes into a
' comma-separated list. A new entry on the caller's display stack records the report parameters.
' It then runs NK_AgeOutMASTERParty and returns retval11 holding the stack and the record table.
Imports System.Drawing.Color
Imports System.Drawing.SystemColors
Imports PrjGlobals.PrjGlobals
Imports PrjGlobals.SKGlobals

Imports System.Data.SqlClient
Imports AxInterop.MSHierarchicalFlexGridLib


Partial Public Class EvneVex

    Public Function NK_AgeOutMASTERParty_MAIN(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement, such as the connection, a query or grid access, is skipped
        ' silently, so later steps may run with empty or stale values.
        On Error Resume Next
        Dim es As New clsPmsErrorLog
        Dim mcon As New ADODB.Connection
        mcon.Open(constring)
        ' The form is cleared first so that an early exit leaves a blank grid.
        myForm.mshflexgrid1.rows = 0
        myForm.mshflexgrid1.set_cols(0)
        myForm.Label3.text = ""
        myForm.text = ""
        Dim MainQuery As String
        Dim PartyStr As String
        Dim PartyCodes As String
        Dim PartyRecs As Integer
        Dim FromDateC As String
        Dim ToDateC As String
        Dim FirstMainYear As Date

        cdt1 = cddt1
        cdt2 = cddt2

myskip1:
        If UseReportDateUniv = False Then
            Dim rsTmp As New ADODB.Recordset
            MainQuery = "SELECT yearfrom, yearto,prefix From company"
            rsTmp.Open(MainQuery, mcon, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date still at the default midnight value counts as unset, and the range is then
            ' taken from the company row's yearfrom and yearto. FirstMainYear is set only on this
            ' path and keeps its default otherwise.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(rsTmp.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rsTmp.Fields("yearto").Value)
                cdt1.AddDays(+1)
                FirstMainYear = CDate(rsTmp.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsTmp.Close()
            ' When the dialog returns 5, the connection is closed and the function returns
            ' Nothing.
            If (Sk_CallDateDialog(constring, 0) = 5) Then mcon.Close() : Exit Function
        Else
            ' With report dates in use, the dialog appears only when either date is unset.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If (Sk_CallDateDialog(constring, 0) = 5) Then mcon.Close() : Exit Function
            End If
        End If
        FromDateC = Format(CDate(cdt1), "MM/dd/yyyy")
        ToDateC = Format(CDate(cdt2), "MM/dd/yyyy")
        ' The values read back from Module1 replace the ByVal parameters, so the caller's own
        ' variables are unchanged.
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2
        If Not IsDate(Module1.cdt1) Then Exit Function
        If Not IsDate(Module1.cdt2) Then Exit Function

        ' The LEFT JOIN keeps ledger rows that have no matching party, and these appear with an
        ' empty name.
        MainQuery = "SELECT DISTINCT PARTY.PNAME, PARTY.PCODE, MLEDGER.SNO, PARTY.CITY FROM MLEDGER LEFT JOIN PARTY ON PARTY.PCODE=MLEDGER.PCODE ORDER BY PARTY.PNAME"
        PartyStr = "Select Party Wise Report"
        Call Sk_LoadCusparty(MainQuery, 0, "PARTY NAME,PARTY PCODE,SNO,CITY", "3000,2000", "1,1", 1, mcon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, PartyStr, "", "", False)
        ' A rejected picker or one with only its header row jumps to mskip1, which closes the
        ' picker and the connection.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then GoTo mskip1
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo mskip1
        Dim m As Integer
        Dim CK As Integer
        Dim k As Object
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
        CK = 0
        ' A 1 in column 1 marks a ticked row, and column 4 holds its code. For example, ticked
        ' codes A1 and B2 give "A1,B2".
        For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 1) = 1 Then
                If PartyCodes = "" Then
                    PartyCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 4)
                Else
                    PartyCodes = PartyCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 4)
                End If
                PartyRecs = PartyRecs + 1
                CK = CK + 1
            End If
        Next
        ' With nothing ticked, every row whose column 2 is not empty is included, so no selection
        ' means all listed parties.
        If CK = 0 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2) <> "" Then
                    If PartyCodes = "" Then
                        PartyCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 4)
                    Else
                        PartyCodes = PartyCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 4)
                    End If
                End If
                PartyRecs = PartyRecs + 1
            Next
        End If

        SK_FrmCusparty.Close()


        If PartyCodes = "" Then mcon.Close() : Exit Function
        ' The new stack slot stores the report title, form, connection string, formatted and raw
        ' dates, party codes and first year.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "AGE OUTSTANDING MASTER PARTY WISE|PMS|" & 5
        DispRecord(DispStack, 1) = myForm
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = FromDateC
        DispRecord(DispStack, 4) = ToDateC
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = PartyCodes
        DispRecord(DispStack, 8) = CStr(m)
        DispRecord(DispStack, 9) = CStr(FirstMainYear)
        If PartyCodes = "" Then Exit Function
        Call NK_AgeOutMASTERParty(myForm, constring, FromDateC, ToDateC, cdt1, cdt2, PartyCodes, m, FirstMainYear, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is refilled with key "1" for the stack index and key "2" for the record table.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        mcon.Close()
        Return retval11
' The cancel path returns Nothing.
mskip1:
        SK_FrmCusparty.Close()
        mcon.Close()
        Exit Function
    End Function
End Class
