' Collects the options for a debit note register report, runs the report and records the choices
' so the same report can be rebuilt later. It opens an ADO connection and settles the date range,
' either from the company year or from a date dialog. It then reads one or two option dialogs
' through SK_FrmCusparty. In the party-wise case it also shows a party picker. Every choice is
' written into a new row of DispRecord and passed in the same order to
' Sk_DebitNoteRegister_NOV2009. The function returns retval11 holding the stack counter and the
' record array, or Nothing if the user cancels at any dialog.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

    'Variable Declaration For Parameter Passing

    Public Function Sk_DebitNoteRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With this in force, a failing statement is skipped and the next one runs. So a failed
        ' open or query leaves variables at their defaults instead of raising.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim csr As New ADODB.Connection
        csr.Open(constring)

        ' Clears the caller's grid, label and caption before the report fills them again.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.text = ""
        Dim cstr1 As String

        Dim cCursort_1 As ADODB.Recordset
        cCursort_1 = New ADODB.Recordset
        ' cdt1 and cdt2 are not declared in this method, so the date range is held outside it and
        ' is shared with other members of the class.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim ccsr1 As ADODB.Recordset

        Dim bc_order As Integer

        Dim rptheading As String
        Dim dtflag As Integer
        Dim fileformat As Integer
        Dim report_opt As Integer
        Dim fopt1 As Integer
        Dim fopt2 As Integer
        Dim date1 As String
        Dim date2 As String
        Dim pcuryr3 As String
        Dim dateasonas As Date
        Dim daterecflag As Integer

        Dim creditno, discno As Integer

        Dim billsetwise As Integer

        ' Without a universal report date, the company's financial year is read. A Date left at
        ' its default value compares equal to CDate("12:00:00 AM"). So an unset from or to date
        ' falls back to yearfrom and yearto, and dateasonas gets yearfrom. Otherwise dateasonas
        ' keeps its default.
        If UseReportDateUniv = False Then
            ccsr1 = New ADODB.Recordset
            cstr1 = "SELECT yearfrom, yearto,prefix From company"
            ccsr1.Open(cstr1, csr, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = CDate(ccsr1.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(ccsr1.Fields("yearto").Value)
                cdt1.AddDays(1)
                dateasonas = CDate(ccsr1.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            ccsr1.Close()
            ' In this branch the date dialog is always shown. A return of 5 closes the connection
            ' and ends the function with no result.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                csr.Close()
                Exit Function
            End If
        Else
            ' With a universal report date, the dialog appears only when either date is unset.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then csr.Close() : Exit Function
            End If
        End If
        ' Fixed month-first strings are what the report builder and the saved record receive, e.g.
        ' 1 April 2009 becomes "04/01/2009".
        date1 = Format(cdt1, "MM/dd/yyyy")
        date2 = Format(cdt2, "MM/dd/yyyy")
        ' These are ByVal parameters, so the assignment only updates the local copies that are
        ' passed on below.
        cddt1 = cdt1
        cddt2 = cdt2
        dtflag = 1

        ' Opens the first option dialog with four groups. The code below reads them from
        ' MSHFlexGrid1 to MSHFlexGrid4, where a 1 in column 1 of a row means that row is ticked.
        Sk_ModCusparty.Sk_LoadCusparty("|SL|DATE WISE,BILL WISE,PARTY WISE", 1, "SELECT", "3000", "1", 2, csr, 0, "", "", "DAILY,|SL|MONTHLY", 1, "SELECT", "3500", "1", 2, csr, "ON AMT,|SL|NET AMT,SALE AMT", 1, "SELECT", "3500", "1", 2, csr, "INCLUDE PURCHASE RETURN,INCLUDE TIN RETURN", 1, "SELECT", "3500", "1", 1, csr, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Daily/Monthly AMT", "", "", False)

        ' A rejected dialog, or a grid with only its header row, ends the function and returns
        ' Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then csr.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            csr.Close()
            Exit Function
        End If
        ' Later checks overwrite earlier ones, so the lowest ticked row wins. For example, ticking
        ' both DATE WISE and PARTY WISE gives daterecflag = 3.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            daterecflag = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            daterecflag = 2
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            daterecflag = 3
        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            bc_order = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            bc_order = 3
        End If
        ' rptheading carries the chosen amount basis to the report as its heading text. If nothing
        ' is ticked, it stays empty and billsetwise stays 0.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            billsetwise = 1
            rptheading = "ON AMT"
        End If
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            billsetwise = 2
            rptheading = "NET AMT"
        End If
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
            billsetwise = 3
            rptheading = "SALE AMT"
        End If
        ' Each flag is set on its own, so creditno can be 1 and discno 2 at the same time.
        ' Unticked flags stay 0.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            creditno = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
            discno = 2
        End If


        ' Party-wise mode asks for more options and a list of parties. The other modes only ask
        ' for posted and adjusted status.
        If Val(daterecflag) = 3 Then
            Sk_ModCusparty.Sk_LoadCusparty("|SL|REGISTERED,UNREGISTERED", 1, "SELECT", "3000", "1", 1, csr, 0, "", "", "|SL|SUMMARY,DETAIL", 1, "SELECT", "3500", "1", 2, csr, "|SL|POSTED,UNPOSTED", 1, "SELECT", "3500", "1", 1, csr, "ADJUSTED,UNADJUSTED", 1, "SELECT", "3500", "1", 1, csr, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Daily/Monthly AMT", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then csr.Close() : Exit Function
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then csr.Close() : Exit Function
            ' Two checkboxes map to a single code. Only the first row ticked gives 1, only the
            ' second gives 2, and both or neither give 3. For example, ticking just UNREGISTERED
            ' gives fileformat = 2.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    fileformat = 3
                Else
                    fileformat = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    fileformat = 2
                Else
                    fileformat = 3
                End If
            End If
            ' report_opt is 1 for the first row ticked and 2 for the second. If both are ticked,
            ' the second wins, and if neither is ticked it stays 0.
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                report_opt = 1
            End If

            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                report_opt = 2
            End If
            ' fopt1 and fopt2 use the same both-or-neither-means-3 mapping as fileformat.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    fopt1 = 3
                Else
                    fopt1 = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    fopt1 = 2
                Else
                    fopt1 = 3
                End If
            End If
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                    fopt2 = 3
                Else
                    fopt2 = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                    fopt2 = 2
                Else
                    fopt2 = 3
                End If
            End If

            ' The three party queries differ only in the bstno filter: not null for 1, null for 2,
            ' and none for 3. All three keep accounttype 2 and sort by party name.
            If fileformat = 1 Then
                cstr1 = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (2) And Party.bstno is not null Order By Party.Pname"

            End If

            If fileformat = 2 Then
                cstr1 = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (2) And Party.bstno is null Order By Party.Pname"

            End If
            If fileformat = 3 Then
                cstr1 = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (2) Order By Party.Pname"

            End If


            ' There are 19 headings, widths and alignments, one for each column selected by the
            ' party query. They must stay equal in count and order if a column is added or
            ' removed.
            Dim lstcolheading1 As String = "P.CODE,PARTY NAME,HEAD QTR,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
            Dim lstcolwidth1 As String = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
            Dim lstcolalign1 As String = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"


            ' Shows the parties from cstr1 in a grid so the user can tick the ones wanted.
            Sk_ModCusparty.Sk_LoadCusparty(cstr1, 0, lstcolheading1, lstcolwidth1, lstcolalign1, 1, csr, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Party Wise Report", "", "", False)


            If SK_FrmCusparty.cbCheckReject.Checked = True Then csr.Close() : Exit Function
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then csr.Close() : Exit Function


            ' plistcnt is only a marker. It is set to 5 once any row is ticked, and 0 means
            ' nothing was ticked.
            Dim plistctr As Object, plistcnt As Integer

            plistcnt = 0

            ' The first pass only finds out whether anything is ticked, and stops at the first
            ' tick.
            For plistctr = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(plistctr, 1) = 1 Then
                    plistcnt = 5
                    Exit For
                End If
            Next
            ' If nothing is ticked, every listed party is taken. The column 3 values are quoted
            ' and joined, e.g. two rows holding A and B give 'A','B'.
            For plistctr = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If plistcnt = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(plistctr, 1) = 1 Then
                    If pcuryr3 = "" Then
                        pcuryr3 = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(plistctr, 3) & "'"
                    Else
                        pcuryr3 = pcuryr3 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(plistctr, 3) & "'"
                    End If
                End If
            Next

        Else
            ' Outside party-wise mode, fileformat and report_opt stay 0 and pcuryr3 stays empty.
            ' Only posted/unposted and adjusted/unadjusted are read, using the same 1/2/3 mapping.
            Sk_ModCusparty.Sk_LoadCusparty("|SL|POSTED,UNPOSTED", 1, "SELECT", "3500", "1", 1, csr, 0, "", "", "ADJUSTED,UNADJUSTED", 1, "SELECT", "3500", "1", 1, csr, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then csr.Close() : Exit Function
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then csr.Close() : Exit Function
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    fopt1 = 3
                Else
                    fopt1 = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    fopt1 = 2
                Else
                    fopt1 = 3
                End If
            End If
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                    fopt2 = 3
                Else
                    fopt2 = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                    fopt2 = 2
                Else
                    fopt2 = 3
                End If
            End If
            SK_FrmCusparty.Close()
        End If

        ' DispStack is passed ByVal, so the caller sees the new count only through the returned
        ' retval11 entry "1". DispRecord is an array, so writing into its rows is visible to the
        ' caller.
        DispStack = DispStack + 1
        ' Slots 0 to 19 hold the report title and then the report's arguments in the order of the
        ' call below. Slot order and call order must change together.
        DispRecord(DispStack, 0) = "DEBIT NOTE REGISTER BILL WISE|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = date1
        DispRecord(DispStack, 4) = date2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(dtflag)
        DispRecord(DispStack, 8) = CStr(daterecflag)
        DispRecord(DispStack, 9) = CStr(bc_order)
        DispRecord(DispStack, 10) = CStr(billsetwise)
        DispRecord(DispStack, 11) = rptheading
        DispRecord(DispStack, 12) = CStr(creditno)
        DispRecord(DispStack, 13) = CStr(discno)
        DispRecord(DispStack, 14) = CStr(fileformat)
        DispRecord(DispStack, 15) = CStr(report_opt)
        DispRecord(DispStack, 16) = CStr(fopt1)
        DispRecord(DispStack, 17) = CStr(fopt2)
        DispRecord(DispStack, 18) = pcuryr3
        DispRecord(DispStack, 19) = CStr(dateasonas)

        ' Builds the report from the collected options. The connection opened here stays open
        ' until after this call.
        Call Sk_DebitNoteRegister_NOV2009(myform, constring, date1, date2, cdt1, cdt2, dtflag, daterecflag, bc_order, billsetwise, rptheading, creditno, discno, fileformat, report_opt, fopt1, fopt2, pcuryr3, dateasonas, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' retval11 is not declared in this method. Keys "1" and "2" give the caller the updated
        ' stack count and the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        ' The connection is closed only on this path and on the early exits above.
        csr.Close()

        Sk_DebitNoteRegister_NOV2009_Main = retval11
    End Function


End Class
