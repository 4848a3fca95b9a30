' Gathers the date range, product groups and products for a product-wise day-wise stock report,
' then runs MR_ProductWiseStock_Original with those choices. The dates come from the caller, from
' the company's yearfrom/yearto row, or from Sk_CallDateDialog. The picker form SK_FrmCusparty is
' then loaded twice, first with groups and then with the products in the chosen groups. Ticked
' grid rows become comma-separated lists, and all rows are used when none is ticked. The choices
' are pushed onto DispStack/DispRecord and returned through the class-level retval11, and each
' early exit closes the connection before leaving.
Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex
    ''' <summary>
    ''' DispRecord is an Object holding an array, so its element writes reach the caller. The
    ''' DispStack increment stays local, and the caller only sees it through the returned
    ''' collection.
    ''' </summary>
    Function MR_ProductWiseStock_Main_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' On Error Resume Next
        Dim dbc1 As New ADODB.Connection
        dbc1.Open(constring)
        ' Empties the target grid so the report starts from zero rows and columns.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.cols = 0
        myform.Label3.Text = "" : myform.Text = ""
        '=================== for opening datewise date receipt dialog=================
        cdt1 = cddt1 : cdt2 = cddt2
        If UseReportDateUniv = False Then ' added on 20 05 08
            Dim rs As New Recordset
            Dim sql As String = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sql, dbc1, CursorTypeEnum.adOpenStatic)
            ' CDate("12:00:00 AM") is the default Date value, so an unset date counts as missing,
            ' just like a non-date.
            If (IsDate(cdt1) = False) Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs("yearto").Value
                cdt1.AddDays(1)
                Dim dbrsvoucherdate0 As Date
                dbrsvoucherdate0 = rs("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' The dialog runs even when dates were supplied. A return of 5 ends the function with
            ' nothing pushed or run.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                dbc1.Close()
                Exit Function ' added on 02/02/10
            End If
        Else ' added on 02/02/10
            ' In this branch the dialog opens only when a date is missing or unset.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    dbc1.Close()
                    Exit Function
                End If
            End If
        End If ' added on 02/02/10
        ' Dates become month-first text for the SQL. For example, 5 March 2024 becomes
        ' "03/05/2024".
        Dim dbdtsqltex1 As String = Format(cdt1, "MM/dd/yyyy")
        Dim dbdtsqltex2 As String = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        '=========================================================
        Dim pnamestr As String
        ' Lists each group name that at least one product uses, with its gno number.
        pnamestr = "Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname"
        'if nothing selected then display all
        Dim Sk_Fields As String = "Group,No."
        Dim sk_HideFields As String = "3000,800"
        Dim Sk_MskFields As String = "1,1"
        Dim Sk_Msgselect As String = "Select Group "
        SK_FrmCusparty.Text1.MaxLength = 5
        Sk_LoadCusparty(pnamestr, 0, Sk_Fields, sk_HideFields, Sk_MskFields, 1, dbc1, 0, "", "", "", 0, "", "", "", 0, Nothing, "",
                        0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0,
                        False, "Select The Range", "", "", False)
        ' A ticked reject box means the picker was abandoned, so nothing is run.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            dbc1.Close()
            Exit Function
        End If
        ' A single row is only the header, so the query found no groups.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then dbc1.Close() : Exit Function
        Dim groupnostr As Object = "", pcodestr As Object = "", pnostr As Object, ci As Integer, ci1 As Integer, trantype1 As Integer, vi As Integer
        ci = 0
        ' Column 1 holds the tick flag, column 2 the group name and column 3 gno. Names are quoted
        ' and apostrophes doubled for the SQL IN list, so O'Neil and Tea give 'O''Neil','Tea'.
        For vi = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 1) = 1 Then
                If groupnostr = "" Then
                    groupnostr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 3)
                Else
                    groupnostr = groupnostr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 3)
                End If
                If pcodestr = "" Then
                    pcodestr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 2), "'", "''") & "'"
                Else
                    pcodestr = pcodestr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 2), "'", "''") & "'"
                End If
                ' ci counts ticked rows in this pass only, and it decides whether the fallback
                ' below runs.
                ci1 += 1 : ci += 1
            End If
        Next
        ' With no ticks, every listed group is taken.
        If ci = 0 Then
            For vi = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If groupnostr = "" Then
                    groupnostr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 3)
                Else
                    groupnostr = groupnostr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 3)
                End If
                If pcodestr = "" Then
                    pcodestr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 2), "'", "''") & "'"
                Else
                    pcodestr = pcodestr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 2), "'", "''") & "'"
                End If
                ci1 += 1
            Next
        End If
        ' The form is closed only after all its grid values have been read.
        SK_FrmCusparty.Close()
        If groupnostr = "" Then dbc1.Close() : MsgBox("No Group Found!!, Exiting") : Exit Function
        ' Restricts the product list to the groups chosen above through the quoted name list.
        pnamestr = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" & pcodestr & ")  order by product.pname "
        'if nothing selected then display all
        Sk_Fields = "Product,Group,Pno"
        sk_HideFields = "3000,2000,800"
        Sk_MskFields = "1,1,1"
        Dim OptnString As String = "|SL|Transacted,All"
        Dim Sk_Fields1 As String = "PARTY,PCODE"
        Dim sk_HideFields1 As String = "2500,1200"
        Dim Sk_MskFields1 As String = "1,1"
        Sk_Msgselect = "Select PARTY "
        SK_FrmCusparty.Text1.MaxLength = 5
        Sk_LoadCusparty(pnamestr, 0, Sk_Fields, sk_HideFields, Sk_MskFields, 1, dbc1, 0, "", "Show Qty In Upper Limit", OptnString, 1,
                        Sk_Fields1, sk_HideFields1, Sk_MskFields1, 2, dbc1, "", 0, "", "", "", 0, Nothing, "",
                        0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0,
                        False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            dbc1.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then dbc1.Close() : Exit Function
        ' Columns here are 2 pname, 3 groupname, 4 pno1 and 5 noofcase. Trantypestr collects
        ' column 4, pnostr column 5 and pnamestr1 the quoted names.
        Dim Trantypestr As String = "", pnamestr1 As String
        pnostr = ""
        ci = 0
        For vi = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 1) = 1 Then
                If Trantypestr = "" Then
                    Trantypestr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 4)
                Else
                    Trantypestr = Trantypestr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 4)
                End If
                If pnostr = "" Then
                    pnostr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 5)
                Else
                    pnostr = pnostr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 5)
                End If
                If pnamestr1 = "" Then

                    pnamestr1 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 2) & "'"
                Else
                    pnamestr1 = pnamestr1 & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 2) & "'"
                End If
                ci1 += 1 : ci += 1
            End If
        Next
        ' As with groups, no ticks means every listed product is used.
        If ci = 0 Then
            For vi = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Trantypestr = "" Then
                    Trantypestr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 4)
                Else
                    Trantypestr = Trantypestr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 4)
                End If
                If pnostr = "" Then
                    pnostr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 5)
                Else
                    pnostr = pnostr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 5)
                End If
                If pnamestr1 = "" Then

                    pnamestr1 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 2) & "'"
                Else
                    pnamestr1 = pnamestr1 & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(vi, 2) & "'"
                End If
                ci1 += 1
            Next
        End If
        If Trantypestr = "" Then dbc1.Close() : MsgBox("No Transaction Found!!, Exiting") : Exit Function
        ' The first row of the second grid sets trantype1 to 1 when ticked, otherwise to 0.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            trantype1 = 1
        Else
            trantype1 = 0
        End If
        Dim fgt As Boolean = False
        ' fgt records the picker's Check1 state and is passed on to the report.
        If SK_FrmCusparty.Check1.Checked = True Then
            fgt = True
        Else
            fgt = False
        End If
        SK_FrmCusparty.Close()
        ' Pushes a history entry. Slot 0 holds the title, "PMS" and 5 joined by "|", and slots 1
        ' to 14 hold the same values passed to the report call below.
        DispStack += 1
        DispRecord(DispStack, 0) = "PRODUCT WISE DAY WISE STOCK REPORT" & "|" & "PMS" & "|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dbdtsqltex1
        DispRecord(DispStack, 4) = dbdtsqltex2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = Trantypestr
        DispRecord(DispStack, 8) = CStr(trantype1)
        DispRecord(DispStack, 9) = CStr(groupnostr)
        DispRecord(DispStack, 10) = CStr(pcodestr)
        ' Slot 11 repeats Trantypestr, the same value as slot 7.
        DispRecord(DispStack, 11) = Trantypestr
        DispRecord(DispStack, 12) = pnamestr1
        DispRecord(DispStack, 13) = CStr(pnostr)
        DispRecord(DispStack, 14) = fgt
        ' Runs the report on myform using the settled dates and the lists built above.
        Call MR_ProductWiseStock_Original(myform, constring, dbdtsqltex1, dbdtsqltex2, cdt1, cdt2, trantype1, CStr(groupnostr), CStr(pcodestr), Trantypestr, pnamestr1, CStr(pnostr), fgt, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is shared class state, so it is cleared before "1" (the new stack depth) and
        ' "2" (the record array) are added.
        retval11.Clear()
        retval11.Add("1", DispStack) : retval11.Add("2", DispRecord)
        ' On this full path the connection is closed after the report has run.
        dbc1.Close()
        ' Returns the shared collection itself rather than a copy.
        MR_ProductWiseStock_Main_Original = retval11
    End Function
End Class
