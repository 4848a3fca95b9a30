' Builds the parameters for a company, level and HQ wise product sale report, then runs it through
' Sk_HQRCompLevelProdSale_280510. The date range comes from the passed dates, the company table's
' yearfrom/yearto, or Sk_CallDateDialog. A selection form then supplies the HQ mode and
' comma-separated company, level and HQ codes. These values are pushed as a new row onto
' DispRecord, which is indexed by DispStack, and are also passed to the worker. retval11 carries
' the stack position and array back to the caller.
Imports ADODB
Partial Public Class EvneVex
#Region "HQR Level Product Sale"
    Function Sk_HQRCompLevelProdSale_280510_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution carries on, so a bad query or grid read
        ' leaves the affected variables at their prior values instead of stopping the report.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection


        conn.Open(constring)

        ' Empties the calling form's grid and captions before the dialogs appear, so a rejected
        ' selection leaves a blank form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)


        myform.Label3.Text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim MzDt As Date
        If UseReportDateUniv = False Then
            Dim mconyearrs As New ADODB.Recordset
            Dim mconyearqy As String
            mconyearqy = "SELECT yearfrom, yearto,prefix From company"
            Call mconyearrs.Open(mconyearqy, conn, CursorTypeEnum.adOpenStatic)
            ' A Date holding only midnight is treated as unset. Either bound being unset replaces
            ' both with the company table's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = mconyearrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = mconyearrs.Fields("yearto").Value
                cdt1.AddDays(1)
                ' MzDt is assigned only on this path. Otherwise it keeps the default Date value
                ' when it is stored and passed on.
                MzDt = mconyearrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            mconyearrs.Close()
            ' When the dialog returns 5, the report is abandoned. The connection is closed before
            ' leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function

            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function

                End If
            End If
        End If


        Dim MrDateFrom, MrDateTo As String
        ' The range is passed on as MM/dd/yyyy text, for example 1 April 2010 becomes
        ' "04/01/2010".
        MrDateFrom = Format(cdt1, "MM/dd/yyyy")
        MrDateTo = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim Sm_HQChoice As String
        Dim mq1, mq2, mq3, mq4 As String
        Dim MrColNames, MrColSize, MrResultColSize As String
        Dim MrLevelQy, MrLevelColNames, MrLevelNullNos As String
        Dim MrHqQy, MrHqColNames As String
        Dim MrSelectionTitle As String
        Dim mjjj, mhhh As String
        Dim Sm_LevelNos, MuNullNos As String
        Dim i As Object
        Dim Hqcounter As Integer
        Dim CompCounter As Integer

        Dim MzCompNo1 As String

        Dim bw1 As String
        bw1 = "|SL|SALE, TRANSFEROUT"
        mq4 = "SELECT TYPE"
        mq1 = "2000"
        mq2 = "1"
        mq3 = "Select Distinct Party.Pname As Company,PARTY.PCODE From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        MrColNames = "COMPANY, PCODE"
        MrColSize = "4000,2000"
        MrResultColSize = "1,1"
        MrLevelQy = "SELECT Sname,SNO FROM ProdLevel4 ORDER BY Sname"


        MrLevelColNames = "LEBEL, SNO"
        mhhh = "3000,2000"
        MrLevelNullNos = "1,1"
        MrHqQy = "SELECT district.districtname,district.districtno FROM district ORDER BY districtname"
        MrHqColNames = "HQtr NAME, NO"

        mjjj = "3000,2000"
        MuNullNos = "1,1"
        MrSelectionTitle = "Select Invoice Type / Company / Lebel / HQtr Wise "

        ' Sk_LoadCusparty receives four lists: the fixed invoice types in bw1, then companies,
        ' ProdLevel4 levels and districts, each with its query, column names and column widths. It
        ' is read through SK_FrmCusparty's grids below.
        Call Sk_LoadCusparty(bw1, 1, mq4, mq1, mq2, 1, conn, 0, "", "", mq3, 0, MrColNames, MrColSize, mq3, 1, conn, MrLevelQy, 0, MrLevelColNames, mhhh, MrLevelNullNos, 1, conn, MrHqQy, 0, MrHqColNames, mjjj, MuNullNos, 1, conn, "", 0, 0, 0, 0, 0, 0, 0, False, MrSelectionTitle, "", "", False)


        ' Ticking reject on the selection form cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            conn.Close()
            Exit Function
        End If
        ' Column 1 of grid rows 1 and 2 act as two checkboxes. Both ticked or both clear gives
        ' mode 3, only row 1 gives 1, only row 2 gives 2. Any other values leave Hqcounter at 0.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            Hqcounter = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            Hqcounter = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            Hqcounter = 2
        End If
        Dim cptmp As Integer
        cptmp = 0
        ' A grid holding only its header row offers no choices, so the report stops.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            conn.Close()
            Exit Function
        End If
        ' Gathers column 3 of every row whose column 1 is 1, for example codes 12 and 17 give
        ' "12,17". CompCounter is never reset, so it totals rows across all three grids.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If MzCompNo1 = "" Then
                    MzCompNo1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    MzCompNo1 = MzCompNo1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                CompCounter = CompCounter + 1
                cptmp = cptmp + 1
            End If
        Next
        ' When nothing was ticked, every row's code is used, which is the same as selecting all.
        If cptmp = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If MzCompNo1 = "" Then
                    MzCompNo1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    MzCompNo1 = MzCompNo1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                CompCounter = CompCounter + 1
            Next
        End If
        cptmp = 0
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            conn.Close()
            Exit Function

        End If
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                If Sm_LevelNos = "" Then
                    Sm_LevelNos = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    Sm_LevelNos = Sm_LevelNos & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
                CompCounter = CompCounter + 1
                cptmp = cptmp + 1
            End If
        Next
        If cptmp = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If Sm_LevelNos = "" Then
                    Sm_LevelNos = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    Sm_LevelNos = Sm_LevelNos & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
                CompCounter = CompCounter + 1
            Next
        End If
        cptmp = 0
        If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
            conn.Close()
            Exit Function

        End If
        For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                If Sm_HQChoice = "" Then
                    Sm_HQChoice = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                Else
                    Sm_HQChoice = Sm_HQChoice & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                End If
                CompCounter = CompCounter + 1
                cptmp = cptmp + 1
            End If
        Next
        If cptmp = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If Sm_HQChoice = "" Then
                    Sm_HQChoice = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                Else
                    Sm_HQChoice = Sm_HQChoice & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                End If
                CompCounter = CompCounter + 1
            Next
        End If
        ' The form is closed only after all four grids have been read.
        SK_FrmCusparty.Close()

        ' DispStack arrives ByVal, so the caller sees the incremented position only through
        ' retval11. Writes into DispRecord's elements land in the caller's array, because arrays
        ' are reference types.
        DispStack = DispStack + 1

        ' Slot 0 holds the title with "|PMS|5" appended, and slots 1 to 11 keep the form,
        ' connection string, dates and selections.
        DispRecord(DispStack, 0) = "Company Wise Level Product Sale Report|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = MrDateFrom

        DispRecord(DispStack, 4) = MrDateTo
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(Hqcounter)
        DispRecord(DispStack, 8) = MzCompNo1
        DispRecord(DispStack, 9) = Sm_LevelNos
        DispRecord(DispStack, 10) = Sm_HQChoice
        DispRecord(DispStack, 11) = CStr(MzDt)
        ' The worker receives the same values just stored in DispRecord, so that row matches this
        ' run.
        Call Sk_HQRCompLevelProdSale_280510(myform, constring, MrDateFrom, MrDateTo, cdt1, cdt2, Hqcounter, MzCompNo1, Sm_LevelNos, Sm_HQChoice, MzDt, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is emptied before use, so only this call's stack position and record array are
        ' returned.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        ' The connection is closed on the normal path too, matching every early exit above.
        conn.Close()
        Return retval11

    End Function
#End Region

End Class
