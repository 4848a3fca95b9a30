' Prepares and launches the state-wise age-wise outstanding report. It settles the report period,
' from the passed dates or the company year range, and lets the user pick states from a selection
' grid. It records the run in a display stack and then hands off to AgeOutState. Errors are
' ignored under On Error Resume Next. Every early exit closes the connection, and those exits
' return Nothing instead of the result collection.
Imports ADODB
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Specialized
Imports AxMSHierarchicalFlexGridLib
Partial Public Class EvneVex
#Region "Area Wise Age Wise Outstanding"
    Function AgeOutState_main(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn1 As Connection, rs1 As Recordset
        Dim bfdt As Date
        Dim bdt1 As String, bdt2 As String
        Dim i As Object
        Dim stateCode As String


        cn1 = New Connection
        cn1.Open(constring)

        ' Bug ID:56
        myForm.mshflexgrid1.rows = 0
        ' Empties the caller's grid and, below, its captions so nothing from a previous report
        ' shows while this one loads.
        myForm.mshflexgrid1.set_cols(0)

        'Clear caption of the Progress Form (frmProg)
        myForm.label3.text = ""
        myForm.text = ""
        cdt1 = cddt1
        cdt2 = cddt2


        '********** Validating the Company dates ***********

        Dim cmfromyear As String
        ' cdt1 and cdt2 are not locals, so the dates chosen here stay on the class after the call.
        If UseReportDateUniv = False Then     '------------
            rs1 = New Recordset
            cmfromyear = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(cmfromyear, cn1, CursorTypeEnum.adOpenStatic)
            ' CDate("12:00:00 AM") equals the default Date value, so an unset period counts as
            ' missing and the company's yearfrom/yearto range is used instead.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)

                bfdt = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' When the date dialog returns 5, the connection is closed and the function returns
            ' with no result.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn1.Close() : Exit Function
        Else      ' Use the Start Date and end Date form the main form
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn1.Close() : Exit Function
            End If
        End If
        '******** End Date Validation

        bdt1 = Format(cdt1, "MM/dd/yyyy")
        ' The dates are formatted month first, so 5 March becomes "03/05/" plus the four-digit
        ' year, whatever the machine's locale.
        bdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        '----- State Selection ----

        Dim mf1 As String
        mf1 = "SELECT DISTINCT state.statename,state.stateno FROM district INNER JOIN (area INNER JOIN state ON area.stateno = state.stateno) ON district.areano = area.areano ORDER BY state.statename"

        Dim mf2 As String
        mf2 = "STATE NAME, STATE NO"

        Dim mf3 As String
        mf3 = "3500,1500"

        Dim mf4 As String
        mf4 = "1,1"

        Dim mf5 As String

        mf5 = "Select State Wise Report"

        ' Shows the state list with two captioned columns, widths 3500 and 1500, and the title in
        ' mf5. The grid read below takes the check flag from column 1 and the state number from
        ' column 3.
        Sk_LoadCusparty(mf1, 0, mf2, mf3, mf4, 1, cn1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, mf5, "", "", False)

        Dim a As Integer

        ' When the reject box is ticked, only the connection is closed, and control falls through
        ' to the final Exit Function.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn1.Close()
        Else

            ' Handle Option With Out Select One 
            'for method one

            Dim length As Integer
            length = 0

            ' A grid with only one row holds no states, so there is nothing to report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn1.Close()
                Exit Function
            End If

            'for getting the total length ie. to check that any one select one is check or not 
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Each checked row adds its state number to a comma list; checking states 4 and 7
                ' gives "4,7".
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                    If stateCode = "" Then
                        stateCode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        stateCode = stateCode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If

                    a = a + 1
                    length = length + 1

                End If
            Next i

            'If no state is selected then take all
            If length = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If stateCode = "" Then
                        stateCode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        stateCode = stateCode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    a = a + 1
                Next i
            End If

            SK_FrmCusparty.Close()
            cn1.Close()


            'Call Display Record
            DispStack = DispStack + 1

            ' DispStack is passed ByVal, so the caller sees the new depth only through the
            ' returned collection. Slots 0 to 7 hold the title, form, connection string, both date
            ' forms and the state list.
            DispRecord(DispStack, 0) = "State Wise Age Wise Outstanding|PMS|" & 5

            DispRecord(DispStack, 1) = myForm
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = bdt1
            DispRecord(DispStack, 4) = bdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = stateCode
            AgeOutState(myForm, constring, bdt1, bdt2, cdt1, cdt2, stateCode, LoginOperator, RptMenuPath, RptLegend) 'Call To State Report Function(Subroutine)
            ' The collection returns the new stack depth under key "1" and the record array under
            ' key "2".
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        End If

        Exit Function
    End Function
#End Region
End Class
