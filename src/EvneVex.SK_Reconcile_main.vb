' Builds the "Party Wise Reconcile" report for a chosen date range and set of parties. It settles
' the range from the caller's dates, the company year or a date dialog, then opens a party picker
' grid over ADODB. The ticked parties become an OR filter. The filter and dates are pushed as a
' new entry on the caller's display stack before SK_Reconcile is run.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class EvneVex

    ''' <summary>
    ''' Returns Nothing on any early exit; otherwise returns retval11 holding the new stack counter
    ''' and the record array.
    ''' </summary>
    Function SK_Reconcile_main(ByVal myform As System.Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Errors in the statements below are skipped, so a failed open or query lets execution
        ' carry on to the next step.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim ADOCon1 As New Connection
        Dim ADOrs1 As Recordset
        Dim SQLStr As String
        ADOCon1.Open(constring)
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.label3.text = ""
        myform.text = ""
        ' cdt1 and cdt2 are fields shared with the date dialog and the report call, so they are
        ' set before either runs.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            '=================== to set the date =================================
            ADOrs1 = New Recordset
            SQLStr = "SELECT yearfrom, yearto,prefix From company"
            ADOrs1.Open(SQLStr, ADOCon1, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that is missing or equal to midnight, the value of an unset Date, makes the
            ' range fall back to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = ADOrs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = ADOrs1.Fields("yearto").Value
                cdt1.AddDays(+1)

                Dim prvDat As Date
                prvDat = ADOrs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            ADOrs1.Close()
            ' If the dialog returns 5, the connection is closed and no report is produced.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                ADOCon1.Close()
                Exit Function
            End If


        Else

            ' With the universal report date, the dialog is shown only when the passed dates are
            ' unusable.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    ADOCon1.Close()
                    Exit Function
                End If
            End If
        End If

        Dim cdtx1, cdtx2 As String
        ' These month/day/year strings go to the report and the stack record, while the Date
        ' values are kept alongside them.
        cdtx1 = Format(cdt1, "MM/dd/yyyy")
        cdtx2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' These three lists are parallel, with 19 entries each: the header, the column width and
        ' the editable flag of every picker column.
        Dim cLabel As String = "P.CODE,PARTY NAME,HQtr,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
        Dim cColLen As String = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
        Dim cEditable As String = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"

        ' The right outer join keeps every party even without a matching district, and that
        ' district name fills both HQR and Dist.
        SQLStr = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Order By Party.Pname"
        Dim APform As String = "Select Party Wise Report"
        Sk_LoadCusparty(SQLStr, 0, cLabel, cColLen, cEditable, 1, ADOCon1, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, APform, "", "", False)
        With SK_FrmCusparty
            If .cbCheckReject.Checked = True Then
                ADOCon1.Close()
                Exit Function
            End If
            ' One row means the grid holds only its header, so there is no party to choose.
            If .MSHFlexGrid1.Rows = 1 Then
                ADOCon1.Close()
                Exit Function
            End If
            Dim cntrec As Integer = 0
            Dim cnt1 As Object
            ' If any row has 1 in column 1, cntrec becomes 5 and only the marked rows are used;
            ' otherwise every row is used.
            For cnt1 = 1 To .MSHFlexGrid1.Rows - 1
                If .MSHFlexGrid1.TextMatrix(cnt1, 1) = 1 Then
                    cntrec = 5
                    Exit For
                End If
            Next
            Dim Wstr As String
            For cnt1 = 1 To .MSHFlexGrid1.Rows - 1
                If cntrec = 0 Or .MSHFlexGrid1.TextMatrix(cnt1, 1) = 1 Then
                    If Wstr = "" Then
                        ' Quotes are doubled, so rows "A" and "O'Neil" give: Party = 'A' Or Party
                        ' = 'O''Neil'.
                        Wstr = "Party = '" & Replace(.MSHFlexGrid1.TextMatrix(cnt1, 3), "'", "''") & "'"
                    Else
                        Wstr = Wstr & " Or Party = '" & Replace(.MSHFlexGrid1.TextMatrix(cnt1, 3), "'", "''") & "'"
                    End If
                End If
            Next
            ' The picker and the connection are closed before the report runs, because
            ' SK_Reconcile gets only the connection string.
            .Close()
            ADOCon1.Close()
            ' DispRecord is an array, so the entry written at the incremented DispStack is visible
            ' to the caller.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Party Wise Reconcile" & "|" & "PMS|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdtx1
            DispRecord(DispStack, 4) = cdtx2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = Wstr
            SK_Reconcile(myform, constring, cdtx1, cdtx2, cdt1, cdt2, Wstr, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End With

    End Function

End Class
