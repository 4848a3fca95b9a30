' Collects the options for a manual receipt and issue detail report, records them on the caller's
' display stack and then runs the report. An ADO connection is opened first. A date range is then
' settled from the arguments, the company financial year or a date dialog. Next a selection form
' lists salesmen and report types, and the function reads it back through
' Sk_ModCusparty.SK_FrmCusparty. The function works through the class-level fields cdt1, cdt2,
' h_cdt1, ADOStrcnn and retval11, and it closes the connection before every exit.
Partial Public Class EvneVex


    ''' <summary>
    ''' Returns retval11 only when a report is run; after a date-dialog exit, a rejected form or an
    ''' empty salesman list it returns Nothing.
    ''' </summary>
    Function As_ManualReceiptIssueDetailReport_240511_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so errors never reach the
        ' caller.
        On Error Resume Next

        Dim i As Integer
        Dim ErrorLog As New clsPmsErrorLog
        Dim cstring, wscol, colwidth, coltotal As String
        Dim ADOcon As ADODB.Connection
        Dim ADOcmd, ADOcmd2 As ADODB.Command
        Dim ADOdr, ADOdr2, ADOdr3 As ADODB.Recordset
        ADOcon = New ADODB.Connection

        ' ADOStrcnn is a class-level field, so the connection string stays available to other
        ' members of the class.
        ADOStrcnn = constring
        ADOcon.Open(constring)

        ' myform is late bound, so its grid is cleared to zero rows and columns by name.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim DispCount As Integer = 0

        ' cdt1 and cdt2 are shared fields seeded from the arguments and possibly replaced below.
        cdt1 = cddt1
        cdt2 = cddt2


        Dim amax, astr, atitle, comstr, dcstring, selectstr, ardrec, WhereStr, ardolao, ardtbl, TotAmt, ardstr, TotCaption, ardcamp, OrderByStr, orderfld, companystr, rcpissdtstr, rcpissdtstr2, orderfld_otk As String
        Dim ardacc, ardrs As ADODB.Recordset

        Dim RecIssName, RecIssCode, RecIssWidth, RecIssWidth2, XtraWidth, extrawidth2, HeadingDateTimeWidth, HeadingDateTimeAlign As String
        Dim Totrow, totcol, HeadingDateTime As String


        Dim pbcpstr As String

        Dim PartyName, Partycode, pbrec, subtitle, partystr, reprnt As String
        Dim SqlWhereStr, Sqlstr1, Sqlstr21, Sqlstr22, sqlstr3, Sqlstr4, sqlstr7, Partycaption As String
        Dim Sqlrs As ADODB.Recordset

        Dim RecordType As String
        Dim SChkWithoutOB, EChkWithoutOB, NeedDelimiter As String

        Dim RetStr, cpstr As String
        Dim k As Object
        Dim j As Object
        Dim ReportType As String

        Dim ardpamt, pbdpstr, sycstr, TotcompanyAmt, startdt, enddt As String
        Dim ardpcode, companycode, Totlpcode, lastpcode As String
        Dim SKStartDt, SKEndDt As String
        Dim pbdolao As String


        If Not UseReportDateUniv Then
            Sqlrs = New ADODB.Recordset
            comstr = "SELECT yearfrom, yearto,prefix From company"
            Sqlrs.Open(comstr, ADOcon, ADODB.CursorTypeEnum.adOpenStatic)
            ' A bound whose text is a bare "12:00:00 AM" counts as unset, and either bound being
            ' unset makes both come from the company year row.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = Sqlrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Sqlrs.Fields("yearto").Value
                cdt1.AddDays(1)
                ' h_cdt1 also receives the company year start.
                h_cdt1 = Sqlrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Sqlrs.Close()
            ' A dialog result of 5 ends the run without a report, closing the connection first.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                ADOcon.Close()
                Exit Function
            End If
        Else
            ' With universal report dates, the dialog appears only when a bound is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    ADOcon.Close()
                    Exit Function
                End If
            End If
        End If

        ' Dates are formatted month first, so 5 March 2024 becomes "03/05/2024".
        startdt = Format(cdt1, "MM/dd/yyyy")
        enddt = Format(cdt2, "MM/dd/yyyy")
        ' These parameters are ByVal, so the resolved dates stay local here.
        cddt1 = cdt1
        cddt2 = cdt2

        ' Lists each salesman (accounttype 30) with rows in MReceiptissue once, by name; atitle
        ' and colwidth pair by position: SALESMAN 3600 wide, CODE 1000.
        Sqlstr1 = "SELECT distinct party.pname, party.pcode FROM MReceiptissue LEFT JOIN party ON MReceiptissue.Pcode = party.pcode Where party.accounttype = 30 order by party.pname"
        atitle = "SALESMAN,CODE"
        colwidth = "3600,1000"
        coltotal = "1,1"
        ' The checks on the second grid below read its rows 2 to 4 as RECEIVED, NOT RECEIVED and
        ' ALL.
        selectstr = "|SL|ISSUE,RECEIVED,NOT RECEIVED,ALL"
        subtitle = "SELECT TYPE"
        RecIssWidth = "3600"
        totcol = "1"

        ' The form's grids and text box are read after this call returns, so the form must still
        ' be open then.
        Sk_ModCusparty.Sk_LoadCusparty(Sqlstr1, 0, atitle, colwidth, coltotal, 1, ADOcon, 0, "ENTER MANUAL BOOK NO", "", selectstr, 1, subtitle, RecIssWidth, totcol, 2, ADOcon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A rejected form closes the connection and falls through to the end, adding no stack
        ' entry.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
            ADOcon.Close()
        Else
            Partycaption = ""
            ReportType = "I"
            DispCount = 0

            ' A single row is only the header, meaning no salesman was listed.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                ADOcon.Close()
                Exit Function
            Else
                For j = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    ' Column 1 holds the tick flag and column 3 the collected text; ticking rows
                    ' with "A01" and "B07" gives "A01,B07".
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1) = 1 Then
                        If Partycaption = "" Then
                            Partycaption = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                        Else
                            Partycaption = Partycaption & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                        End If
                        DispCount = 1
                    End If

                Next
            End If


            ' With no row ticked, every listed row's column 3 is joined instead.
            If DispCount = 0 Then
                For j = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1


                    If Partycaption = "" Then
                        Partycaption = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                    Else
                        Partycaption = Partycaption & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                    End If

                Next
            End If

            ' The first ticked row of 2, 3 and 4 wins; if none is ticked the type stays "I".
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                ReportType = "R"
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then
                ReportType = "N"
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(4, 1) = 1 Then
                ReportType = "A"
            End If

            ' With no manual book number typed, k is an empty string.
            If Sk_ModCusparty.SK_FrmCusparty.Text1.Text = "" Then
                k = ""
            Else
                k = Sk_ModCusparty.SK_FrmCusparty.Text1.Text
            End If

            ' The form is closed only after all its controls have been read.
            Sk_ModCusparty.SK_FrmCusparty.Close()

            ADOcon.Close()


            ' DispStack is passed ByVal, so the new count reaches the caller only through retval11
            ' key "1". The row written into DispRecord is visible to the caller, and its first
            ' dimension must allow index DispStack, with columns 0 to 10.
            DispStack = DispStack + 1
            ' Column 0 is a fixed label, columns 1 to 8 repeat the report arguments, and columns 9
            ' and 10 hold the resolved bounds as text.
            DispRecord(DispStack, 0) = "Company/Product Wise Debit Register|PMS|" & 8
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = startdt
            DispRecord(DispStack, 4) = enddt
            DispRecord(DispStack, 5) = rcpissdtstr
            DispRecord(DispStack, 6) = ReportType
            DispRecord(DispStack, 7) = Partycaption
            DispRecord(DispStack, 8) = CStr(k)
            DispRecord(DispStack, 9) = CStr(cdt1)
            DispRecord(DispStack, 10) = CStr(cdt2)
            As_ManualReceiptIssueDetailReport_240511(myform, constring, startdt, enddt, rcpissdtstr, ReportType, Partycaption, k)
            ' retval11 is shared, so it is cleared and then left holding only keys "1" and "2".
            retval11.Clear()
            retval11.Add("1", DispStack)  ' No of Parameters sending back
            retval11.Add("2", DispRecord) ' The Parameters

            Return retval11
        End If


    End Function

End Class
