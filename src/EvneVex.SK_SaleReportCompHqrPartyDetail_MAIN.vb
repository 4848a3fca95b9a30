' Prepares and launches the HQR/party-wise sale report. It settles the date range, reads the
' companies, headquarters and invoice type picked on SK_FrmCusparty, and joins them into
' comma-separated code lists and a type flag. It then records the run on the display stack and
' calls SK_SaleReportCompHqrPartyDetail. The dates are held in cdt1 and cdt2, which are declared
' outside this function. Sk_LoadCusparty must run before the grids are read, and the form is
' closed only after all three grids have been read.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
	
	Function SK_SaleReportCompHqrPartyDetail_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
		''301520
		On Error Resume Next

        Dim errfl As New clsPmsErrorLog
        Dim GCon As New ADODB.Connection

        GCon.Open(constring, "", "")

        Dim k As Object
        Dim Comp, Hqtr, DtFrom, vis As String
        Dim cupc As Integer
        Dim visflag As Integer
        Const CRPt As Integer = 5
        Dim C_Year As Date

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Comp = ""
        Hqtr = ""
        DtFrom = ""
        vis = ""
        cupc = 0
        ' The rest of the function reads cdt1 and cdt2 rather than the arguments; they are copied
        ' back into cddt1 and cddt2 once the dates are settled.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then ''301520

            Dim rsyear As New ADODB.Recordset
            Dim C_sql As String
            C_sql = "SELECT yearfrom, yearto,prefix From company"
            rsyear.Open(C_sql, GCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A Date compared with "12:00:00 AM" matches the default Date value, so an unset date
            ' counts as missing. If either date is missing, both are replaced by the company's
            ' yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1.0)
                cdt2 = rsyear.Fields("yearto").Value
                cdt1.AddDays(1.0)
                ' C_Year is set only on this path; in every other case it keeps its default value
                ' when stored and passed on.
                C_Year = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1.0)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsyear.Close()

            ' On this path the date dialog is shown even when valid dates were passed. A return of
            ' 5 closes the connection and produces no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                GCon.Close()
                Exit Function
            End If
        Else '301520
            ' Here the dialog appears only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then ''301520
                If Sk_CallDateDialog(constring, 0) = 5 Then ''301520
                    GCon.Close()
                    Exit Function ''301520
                End If
            End If
        End If
        ' Both dates become month/day/year text for the report call, while the Date values are
        ' passed alongside them.
        DtFrom = Format(cdt1, "MM/dd/yyyy")
        vis = Format(cdt2, "MM/dd/yyyy")

        Dim SelectAreDist As String
        Dim ColsAreDist As String
        Dim ColsizeAreDist As String
        Dim ColAlignAreDist As String
        Dim SelectMrepDist As String
        Dim ColsMrepDist As String
        Dim ColsizeMrepDist As String
        Dim RowAlignMrepDist As String
        Dim ColsizeQry As String
        Dim RowAlignQry As String
        Dim Condstr As String

        Dim varTypeQrystr As String
        Dim varRptStr As String
        cddt1 = cdt1
        cddt2 = cdt2
        Condstr = "|SL|SALE, TRANSFEROUT"
  
        varTypeQrystr = "SELECT TYPE"
        ColsizeQry = "2000"
        RowAlignQry = "1"

        SelectAreDist = "Select Distinct Party.Pname As Company,PARTY.PCODE From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        ColsAreDist = "COMPANY NAME, PCODE"
        ColsizeAreDist = "4000,2000"
        ColAlignAreDist = "1,1"
        SelectMrepDist = "SELECT district.districtname,district.districtno FROM district ORDER BY districtname"
        ColsMrepDist = "HQtr NAME, HQtr No"
        ColsizeMrepDist = "3000,2000"
        RowAlignMrepDist = "1,1"

        varRptStr = "Select Invoice Type Company HQtr Report "

        ' The three query sets go to Sk_LoadCusparty, and the picks are read back from
        ' SK_FrmCusparty below.
        Sk_LoadCusparty(SelectAreDist, 0, ColsAreDist, ColsizeAreDist, ColAlignAreDist, 1, GCon, 0, "", "", SelectMrepDist, 0, ColsMrepDist, ColsizeMrepDist, RowAlignMrepDist, 1, GCon, Condstr, 1, varTypeQrystr, ColsizeQry, RowAlignQry, 1, GCon, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, varRptStr, "", "", False)

        ' A checked reject box ends the function with no report and no return value.
        If SK_FrmCusparty.cbCheckReject.Checked Then ''301520

            Exit Function ''301520
        End If

        Dim statColCode As Integer

        statColCode = 0
        ' Row 0 is the header, so Rows = 1 means no companies and the function exits. A tick is 1
        ' in column 1, and the code sits in column 3. For example, ticks 1,0,1 on codes A,B,C give
        ' Comp "A,C".
        If Not SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 1) = 1 Then
                    If Comp = "" Then
                        Comp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    Else
                        Comp = Comp & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    End If
                    cupc = cupc + 1
                    statColCode = statColCode + 1
                End If
            Next
        Else
            Exit Function
        End If
        ' When no row is ticked, every code is joined, so an empty choice means all companies.
        If statColCode = 0 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If Comp = "" Then
                    Comp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                Else
                    Comp = Comp & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                End If
                cupc = cupc + 1
            Next
        End If
        statColCode = 0
        ' Headquarters follow the same rules, and the joined codes go into Hqtr.
        If Not SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1) = 1 Then
                    If Hqtr = "" Then
                        Hqtr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    Else
                        Hqtr = Hqtr & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    End If
                    cupc = cupc + 1
                    statColCode = statColCode + 1
                End If
            Next
        Else
            Exit Function
        End If
        If statColCode = 0 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If Hqtr = "" Then
                    Hqtr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                Else
                    Hqtr = Hqtr & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                End If
                cupc = cupc + 1
            Next
        End If

        ' And binds tighter than Or, so both rows ticked or both unticked gives 3, and a single
        ' ticked row gives 1 or 2. For example, 1 and 0 give 1. If neither branch matches, visflag
        ' stays 0.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 0 Then
            visflag = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            visflag = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            visflag = 2
        End If
        ' The form is closed only here, after all three grids have been read.
        SK_FrmCusparty.Close()


        ''301520
        DispStack = DispStack + 1
        ' The next stack slot stores the title with CRPt, followed by every input passed to the
        ' report call.
        DispRecord(DispStack, 0) = "HQR/Party Wise Sale Report|PMS|" & CRPt
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = DtFrom
        DispRecord(DispStack, 4) = vis
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = Comp
        DispRecord(DispStack, 8) = Hqtr
        DispRecord(DispStack, 9) = CStr(visflag)
        DispRecord(DispStack, 10) = CStr(C_Year)
        SK_SaleReportCompHqrPartyDetail(myform, constring, DtFrom, vis, cdt1, cdt2, Comp, Hqtr, visflag, C_Year, LoginOperator, RptMenuPath, RptLegend, LetterFormat) '301520

        ''301520
        retval11.Clear()
        ' DispStack is passed ByVal, so its increment reaches the caller only through retval11.
        ' retval11 is cleared first so that it holds just this run's stack depth and record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        GCon.Close()

        Return retval11

    End Function

End Class
