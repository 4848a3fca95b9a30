' Builds a contribution report for a chosen date range. It opens an ADODB connection and settles
' the period from the company year or a date dialog. It then shows a selection form listing
' headquarters districts, companies (parties with account type 2) and a two-row option list.
' Ticked rows from those grids are joined into comma-separated code strings and an option number,
' which go with the dates to AS_PrepairReport_g170318. cdt1 and cdt2 live outside this method and
' are read again after Sk_CallDateDialog returns. Paths that jump to or fall through to gout close
' the connection.
Partial Public Class EvneVex


    Sub AS_ContributionAnalysisPartyVsCompany_Report_121211_MAIN_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so the IsDate and grid checks
        ' below are what actually stop the flow.
        On Error Resume Next
        Dim dbconn As ADODB.Connection
        Dim tcode As Object
        Dim rspgsetup As ADODB.Recordset
        Dim sqlstring As Object
        Dim tfdate As Object
        Dim ttdate As Object
        Dim tdistrictno As Object
        Dim tdistrictname As Object
        Dim tHqtr As Object
        Dim ttitle As Object
        Dim ltTitle As Object
        Dim bwidth As Object
        Dim multiselect As Object
        Dim tpcode As Object
        Dim tpname As Object
        Dim ptitle As Object
        Dim pbwidth As Object
        Dim pmultiselect As Object
        Dim tcaption As Object
        Dim tlvl As Object
        Dim MtrCode As Object
        Dim mtrne As Object
        Dim mstr1 As Object
        Dim mstr2 As Object
        Dim mstr12 As String
        Dim compcode As String
        Dim mstrcode As String
        Dim phlist As Object
        Dim mi As Object

        dbconn = New ADODB.Connection
        dbconn.Open(constring)
        With myform
            .Label3.Text = ""
            .Text = "Brand Wise Monthly Report"
        End With

        cdt1 = cddt1
        cdt2 = cddt2

        ' When the universal report date is not in use, missing dates default to the company's
        ' yearfrom and yearto, and the date dialog is always shown afterwards.
        If UseReportDateUniv = False Then
            rspgsetup = New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rspgsetup.Open(sqlstring, dbconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An unset Date holds midnight with no day part, which compares equal to "12:00:00
            ' AM", so unset dates as well as non-dates take the defaults.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rspgsetup.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rspgsetup.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rspgsetup.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rspgsetup.Close()

            ' A return of 5 abandons the report and goes straight to cleanup.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                GoTo gout
            End If

        Else
            ' With the universal date in use, the dialog appears only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then GoTo gout
            End If
        End If

        ' The dates are passed on as month-first text, e.g. 1 April 2017 becomes "04/01/2017".
        mstr1 = Format(cdt1, "MM/dd/yyyy")
        mstr2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then Exit Sub
        If Not IsDate(cdt2) Then Exit Sub

        ' The union adds a 'BLANK' row with districtno 0, and the outer query sorts the combined
        ' list by name.
        tfdate = "select districtname,districtno from (Select districtname, districtno from district union select 'BLANK' AS districtname,0 as districtno from district) order by districtname"
        ttitle = "HQTR NAME,CODE"
        bwidth = "3600"
        multiselect = "0"

        tpcode = "select pname,pcode from party where accounttype=2 order by pname"
        tpname = "COMPANY NAME,CODE"
        pbwidth = "3600"
        pmultiselect = "0"
        phlist = "|SL|SALE,TOUT"

        ' mi is passed in the same argument group as the company list's other settings.
        mi = 3600
        Sk_LoadCusparty(tfdate, 0, ttitle, bwidth, multiselect, 1, dbconn, 0, "", "", tpcode, 0, tpname, pbwidth, pmultiselect, 1, dbconn, phlist, 1, ptitle, mi, tcaption, 1, dbconn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' If the reject box on the selection form is ticked, no report is built.
        If SK_FrmCusparty.cbCheckReject.Checked Then GoTo gout
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then Exit Sub

        Dim mnR As Object, i As Object, compc As String, prdc As Object, mtrc As Object, r1 As Object, r2 As Object, r3 As Object, r4 As Object, rowchk As Object, mstr21 As String
        Dim crv As Object, sqlstr As Object
        Dim myareacode As String, stcode As String
        Dim coption As Integer

        rowchk = 0
        ' Column 1 holds 1 for ticked rows and column 3 holds the code, so ticked codes 12 and 40
        ' give "12,40".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If compc = "" Then
                    compc = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    compc = compc & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                rowchk = 1
            End If
        Next i

        ' When nothing is ticked, every row's code is used, so an empty selection means all.
        If rowchk = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If compc = "" Then
                    compc = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    compc = compc & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
            Next
        End If

        rowchk = 0
        ' The second grid's column 3 codes go into myareacode by the same ticked-or-all rule.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If myareacode = "" Then
                    myareacode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    myareacode = myareacode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                rowchk = 1
            End If
        Next i

        If rowchk = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If myareacode = "" Then
                    myareacode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    myareacode = myareacode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
            Next
        End If

        rowchk = 0
        ' The same grid's column 2 values are collected into stcode.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If stcode = "" Then
                    stcode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                Else
                    stcode = stcode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                End If
            End If
            rowchk = 1
        Next i

        If rowchk = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If stcode = "" Then
                    stcode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                Else
                    stcode = stcode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                End If
            Next
        End If


        ' The third grid's first two rows pick coption: 1 when only row 1 is ticked, 2 when only
        ' row 2 is ticked, and 3 when both or neither are.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 0 Then
            coption = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            coption = 2
        Else
            coption = 3
        End If
        SK_FrmCusparty.Close()
        ' compc ends up empty only when the first grid has no data rows, and then the report is
        ' skipped.
        If compc = "" Then
            SK_FrmCusparty.Close()
            GoTo gout
        End If
        AS_PrepairReport_g170318(myform, dbconn, cdt1, cdt2, mstr1, mstr2, LoginOperator, compc, myareacode, stcode, coption)
gout:
        ' State 1 is adStateOpen, so only an open connection is closed.
        If dbconn.State = 1 Then dbconn.Close()
        myform = Nothing
        Exit Sub
    End Sub

End Class
