' Collects the options for a credit note register through a chain of choice dialogs, then runs the
' register with them. The function first settles the date range, either from the company's
' financial year or from the caller's dates, and then through the date dialog. It next asks for
' layout, period, amount basis and return types. For the party-wise layout it also asks for
' registration, summary/detail, posting and adjustment filters and a list of parties. Each choice
' is read back from the grids of SK_FrmCusparty after Sk_LoadCusparty shows them, so every read
' must follow its load call. The choices are pushed as one row onto DispRecord and passed in the
' same order to Sk_CreditNoteRegister_NOV2009.
Option Strict Off
Option Explicit On

Imports MSHierarchicalFlexGridLib
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' Returns retval11, holding the new stack depth and the record array, once the register has
    ''' run. It returns Nothing when the date dialog is cancelled, a dialog is rejected, or a dialog
    ''' comes back with only its header row.
    ''' </summary>
    Function Sk_CreditNoteRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement is skipped and execution goes on with the next one, so a failed
        ' open or query does not stop the dialogs from running.
        On Error Resume Next
        Dim i1 As Object
        Dim clspmserrorLog As New clsPmsErrorLog
        Dim connect As New ADODB.Connection
        connect.Open(constring)
        ' The target form's grid and captions are cleared before a new report is built into it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim tHead, StrSql, AdDatestr, BdDatestr, tWidth, Call_ColumnLock, Amtstr, Mainstr As String
        Dim no11, no22, p, no44, no33 As Integer
        Dim YearFromDate As Date
        Dim rs As ADODB.Recordset
        rs = New ADODB.Recordset
        Dim rsTemp As ADODB.Recordset
        ' cdt1 and cdt2 hold the working range from here on; every later step reads them rather
        ' than the arguments.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rsTemp = New ADODB.Recordset
            StrSql = "SELECT yearfrom, yearto,prefix From company"
            rsTemp.Open(StrSql, connect, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing a Date with "12:00:00 AM" matches the default, unset Date value. If either
            ' end is unset, the range is taken from the company row's yearfrom and yearto.
            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsTemp.Fields("yearfrom").Value
                Call cdt1.AddDays(-1)
                cdt2 = rsTemp.Fields("yearto").Value
                Call cdt1.AddDays(1)
                ' YearFromDate is filled only on this path; on every other path it keeps the
                ' default Date and is still stored and passed on.
                YearFromDate = rsTemp.Fields("yearfrom").Value
                Call cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Call rsTemp.Close()
            ' A dialog result of 5 ends the function with the connection closed. On this branch
            ' the dialog is always shown; on the other branch it is shown only when a date is
            ' unset.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                connect.Close()
                Exit Function
            End If
        Else
            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    connect.Close()
                    Exit Function
                End If
            End If
        End If
        ' The range is passed on as fixed month/day/year strings, independent of the machine's
        ' date settings.
        AdDatestr = Format$(cdt1, "MM/dd/yyyy")
        BdDatestr = Format$(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim rpttype As Integer = 1
        ' Each option set is a comma-separated list for one grid. The "SELECT", width and "1"
        ' strings that follow fill the same argument slots as tHead, tWidth and Call_ColumnLock in
        ' the party-list call further down.
        Dim headname1 As String = "|SL|DATE WISE,BILL WISE,PARTY WISE"
        Dim headname2 As String = "SELECT"
        Dim headname3 As String = "3000"
        Dim headname11 As String = "1"

        Dim headname4 As String = "DAILY,|SL|MONTHLY"
        Dim headname5 As String = "SELECT"
        Dim headname6 As String = "3500"
        Dim headname12 As String = "1"

        Dim headname7 As String = "ON AMT,|SL|NET AMT,SALE AMT"
        Dim headname8 As String = "SELECT"
        Dim headname9 As String = "3500"
        Dim headname13 As String = "1"

        Dim headname14 As String = "INCLUDE SALES RETURN,INCLUDE TOUT RETURN"
        Dim headname15 As String = "SELECT"
        Dim headname10 As String = "3500"
        Dim headname16 As String = "1"

        Dim helpname As String = "Select Invoice Type Daily/Monthly AMT"

        Call Sk_LoadCusparty(headname1, 1, headname2, headname3, headname11, 2, connect, 0, "", "", headname4, 1, headname5, headname6, headname12, 2, connect, headname7, 1, headname8, headname9, headname13, 2, connect, headname14, 1, headname15, headname10, headname16, 1, connect, "", 0, 0, 0, 0, 0, 0, 0, False, helpname, "", "", False)
        Dim no1, no2, no3, no4, no5 As Integer
        ' Rejecting the dialog ends the function with Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Then connect.Close() : Exit Function
        ' One row means only the header came back, so there is nothing to read. The form and
        ' connection are closed, and the function falls through to return Nothing.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            connect.Close()
        Else

            ' Column 1 holds 1 for a ticked row. Later rows overwrite earlier ones, so the last
            ' ticked row wins, and no ticks leaves no1 at 0. Codes are 1 date wise, 2 bill wise, 3
            ' party wise.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                no1 = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                no1 = 2
            End If
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                no1 = 3
            End If

            ' Daily maps to 1 and monthly to 3; the code 2 is never produced for no2.
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                no2 = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                no2 = 3
            End If

            ' no3 gives the amount basis code, and Amtstr carries the matching caption text to the
            ' register.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                no3 = 1
                Amtstr = "ON AMT"
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                no3 = 2
                Amtstr = "NET AMT"
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                no3 = 3
                Amtstr = "SALE AMT"
            End If
            ' Two separate variables let both return types be chosen at once: no4 becomes 1 for
            ' sales returns and no5 becomes 2 for the other row. An unticked row leaves its
            ' variable at 0.
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                no4 = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                no5 = 2
            End If
            ' Only the party-wise layout asks for registration and summary/detail choices and for
            ' a party list.
            If Val(no1) = 3 Then
                Dim headname17 As String = "REGISTERED,UNREGISTERED"
                Dim headname18 As String = "SELECT"
                Dim headname19 As String = "3000"
                Dim headname20 As String = "1"

                Dim headname21 As String = "|SL|SUMMARY,DETAIL"
                Dim headname22 As String = "SELECT"
                Dim headname23 As String = "3500"
                Dim headname24 As String = "1"

                Dim headname25 As String = "POSTED,UNPOSTED"
                Dim headname26 As String = "SELECT"
                Dim headname27 As String = "3500"
                Dim headname28 As String = "1"

                Dim headname29 As String = "ADJUSTED,UNADJUSTED"
                Dim headname30 As String = "SELECT"
                Dim headname31 As String = "3500"
                Dim headname32 As String = "1"

                Dim helpname1 As String = "Select Invoice Type Report"

                Call Sk_LoadCusparty(headname17, 1, headname18, headname19, headname20, 1, connect, 0, "", "", headname21, 1, headname22, headname23, headname24, 2, connect, headname25, 1, headname26, headname27, headname28, 1, connect, headname29, 1, headname30, headname31, headname32, 1, connect, "", 0, 0, 0, 0, 0, 0, 0, False, helpname1, "", "", False)

                If SK_FrmCusparty.cbCheckReject.Checked Then connect.Close() : Exit Function
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    connect.Close()
                    Exit Function
                Else
                    ' Each two-row grid maps to a code: only the first row gives 1, only the
                    ' second gives 2, and both or neither give 3. For example, ticking only
                    ' REGISTERED gives no11 = 1, which selects the query with bstno not null.
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                            no11 = 3
                        Else
                            no11 = 1
                        End If
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                            no11 = 2
                        Else
                            no11 = 3
                        End If
                    End If
                    ' The summary/detail choice is last-wins, giving 1 or 2, or 0 if nothing is
                    ' ticked.
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                        no22 = 1
                    End If
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                        no22 = 2
                    End If
                    ' no33 is the posted/unposted code and no44 the adjusted/unadjusted code, both
                    ' using the same 1/2/3 scheme.
                    If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                            no33 = 3
                        Else
                            no33 = 1
                        End If
                    Else
                        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                            no33 = 2
                        Else
                            no33 = 3
                        End If
                    End If
                    If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                            no44 = 3
                        Else
                            no44 = 1
                        End If
                    Else
                        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                            no44 = 2
                        Else
                            no44 = 3
                        End If
                    End If
                    ' All three party queries list accounttype 1 parties with their district and
                    ' group names. They differ only in the bstno filter: not null for 1, null for
                    ' 2, and none for 3.
                    If no11 = 1 Then
                        StrSql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, " & _
                        "Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ," & _
                        "District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , " & _
                        "Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax," & _
                        "Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson " & _
                        "From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on " & _
                        "Party.Partydistrict = District.Districtno Where Party.accounttype = (1)" & _
                        " And Party.bstno is not null Order By Party.Pname"
                    End If

                    If no11 = 2 Then
                        StrSql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, " & _
                         "Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ," & _
                         "District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , " & _
                         "Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax," & _
                         "Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson " & _
                         "From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on " & _
                         "Party.Partydistrict = District.Districtno Where Party.accounttype = (1)" & _
                         " And Party.bstno is null Order By Party.Pname"
                    End If
                    If no11 = 3 Then
                        StrSql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, " & _
                        "Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ," & _
                        "District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , " & _
                        "Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax," & _
                        "Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson " & _
                        "From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on " & _
                        "Party.Partydistrict = District.Districtno Where Party.accounttype = (1) Order By Party.Pname"
                    End If
                    ' tHead, tWidth and Call_ColumnLock each hold 19 comma-separated entries, one
                    ' per selected column.
                    tHead = "P.CODE,PARTY NAME,HQtr,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
                    tWidth = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
                    Call_ColumnLock = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"
                    helpname = "Select Party Wise Report"
                    ' Shows the party list so that individual parties can be ticked.
                    Call Sk_LoadCusparty(StrSql, 0, tHead, tWidth, Call_ColumnLock, 1, connect, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, helpname, "", "", False)

                    If SK_FrmCusparty.cbCheckReject.Checked Then connect.Close() : Exit Function
                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        connect.Close()
                        Exit Function
                    End If
                    ' p becomes 5 as soon as any party row is ticked, and stays 0 otherwise.
                    p = 0
                    For i1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 1) = 1 Then
                            p = 5
                            Exit For
                        End If
                    Next i1
                    ' With no ticks (p = 0), every listed row is taken. Otherwise only ticked rows
                    ' are taken. Column 3 of each taken row is quoted and joined with commas;
                    ' ticking two rows whose column 3 is A and B gives 'A','B'.
                    For i1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If p = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 1) = 1 Then
                            If Mainstr = "" Then
                                Mainstr = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 3) & "'"
                            Else
                                Mainstr = Mainstr & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 3) & "'"
                            End If
                        End If
                    Next
                End If
            Else
                ' Date-wise and bill-wise layouts (or none) ask only for posting and adjustment.
                ' no11 and no22 stay 0 and Mainstr stays empty.
                Dim headname25 As String = "POSTED,UNPOSTED"
                Dim headname26 As String = "SELECT"
                Dim headname27 As String = "3500"
                Dim headname28 As String = "1"

                Dim headname29 As String = "ADJUSTED,UNADJUSTED"
                Dim headname30 As String = "SELECT"
                Dim headname31 As String = "3500"
                Dim headname32 As String = "1"

                Dim helpname1 As String = "Select Invoice Type Report"

                Call Sk_LoadCusparty(headname25, 1, headname26, headname27, headname28, 1, connect, 0, "", "", headname29, 1, headname30, headname31, headname32, 1, connect, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, helpname1, "", "", False)

                If SK_FrmCusparty.cbCheckReject.Checked Then connect.Close() : Exit Function
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    connect.Close()
                    Exit Function
                Else

                    ' Here the posting choice sits in grid 1 and adjustment in grid 2, mapped with
                    ' the same both-or-neither-equals-3 scheme.
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                            no33 = 3
                        Else
                            no33 = 1
                        End If
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                            no33 = 2
                        Else
                            no33 = 3
                        End If
                    End If

                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                            no44 = 3
                        Else
                            no44 = 1
                        End If
                    Else
                        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                            no44 = 2
                        Else
                            no44 = 3
                        End If
                    End If
                    SK_FrmCusparty.Close()
                End If
            End If


            ' DispStack is passed by value, so the new depth reaches the caller only through
            ' retval11. The writes into the DispRecord array, however, are visible to the caller
            ' directly.
            DispStack = DispStack + 1
            ' Slot 0 holds the entry's title text with "|PMS|" and 5 appended. Slots 1 to 19
            ' follow the same order as the arguments passed to the register below.
            DispRecord(DispStack, 0) = "CREDIT NOTE REGISTER BILL WISE" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = AdDatestr
            DispRecord(DispStack, 4) = BdDatestr
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(rpttype)
            DispRecord(DispStack, 8) = CStr(no1)
            DispRecord(DispStack, 9) = CStr(no2)
            DispRecord(DispStack, 10) = CStr(no3)
            DispRecord(DispStack, 11) = Amtstr
            DispRecord(DispStack, 12) = CStr(no4)
            DispRecord(DispStack, 13) = CStr(no5)
            DispRecord(DispStack, 14) = CStr(no11)
            DispRecord(DispStack, 15) = CStr(no22)
            DispRecord(DispStack, 16) = CStr(no33)
            DispRecord(DispStack, 17) = CStr(no44)
            DispRecord(DispStack, 18) = Mainstr
            DispRecord(DispStack, 19) = CStr(YearFromDate)
            ' Runs the register with the collected choices. no2 arrives as 1 or 3, and each
            ' three-way filter arrives as 1, 2 or 3.
            Sk_CreditNoteRegister_NOV2009(myform, constring, AdDatestr, BdDatestr, cdt1, cdt2, rpttype, no1, no2, no3, Amtstr, no4, no5, no11, no22, no33, no44, Mainstr, YearFromDate, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' The stack depth is added under "1" and the record array under "2"; the caller gets
            ' both back through the same retval11.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            ' This is the only path that returns a value; every earlier exit returns Nothing.
            connect.Close()
            Return retval11
        End If
    End Function
End Class
