' Two report launchers follow the same path: open an ADODB connection, clear the host form, settle
' a date range, let the user pick rows from a selection form, then push a display record and run
' the matching report routine. The date range lives in the shared cdt1 and cdt2 and is formatted
' as MM/dd/yyyy strings before use. The selection form SK_FrmCusparty is loaded by Sk_LoadCusparty
' and must still be open when its grid is read, so it is closed only after the ticked rows are
' collected. Each launcher returns the shared retval11, holding the new stack depth under "1" and
' the record array under "2".
Imports ADODB
Partial Public Class EvneVex


    ''' <summary>
    ''' Builds a comma list of the chosen products' codes and a quoted list of their other column,
    ''' then runs MR_ExtractRegister_Original with them and the date range.
    ''' </summary>
    Function MR_ExtractRegister_Main_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' With On Error Resume Next, a failing statement is skipped and execution moves to the
        ' next one, so a failed open or query leaves the later steps working with whatever values
        ' are already set.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1 : cdt2 = cddt2
        Dim sname As String
        Dim sname1 As String
        Dim ssql As String
        Dim ssql1 As String
        Dim ssql2 As String
        '.........Variables used for displaying of date criteria
        Dim fromdate As String
        Dim todate As String
        '''''''''''''''''''''''
        Dim prdstr As String
        Dim pcostr As String
        Dim i As Integer
        Dim prdcnt As Integer
        Dim pcocnt As Integer
        Dim afdate As Date
        ' When UseReportDateUniv is False, the company table's yearfrom and yearto fill any unset
        ' dates, and the date dialog is always shown. Otherwise the dialog appears only when a
        ' date is unset. In both cases an Ignore result ends the function with nothing returned.
        If UseReportDateUniv = False Then
            Dim frsetcls As New ADODB.Recordset
            frsetcls.Open("SELECT yearfrom, yearto,prefix From company", cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date left at its default converts to midnight with no day part, so comparing it
            ' with "12:00:00 AM" detects a range the caller never set.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = frsetcls.Fields("yearfrom").value
                cdt1.AddDays(-1)
                cdt2 = frsetcls.Fields("yearto").value
                cdt1.AddDays(+1)
                afdate = frsetcls.Fields("yearfrom").value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            frsetcls.Close()
            If Sk_CallDateDialog(constring, 0) = Windows.Forms.DialogResult.Ignore Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = Windows.Forms.DialogResult.Ignore Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Formatted month first so that later queries using # date literals read the day and month
        ' in the intended order.
        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        ' Lists only products whose group name, trimmed and uppercased, equals PHYSICAL, so
        ' spacing or case differences in groupname still match.
        sname = "Select product.pname,Product.pno1 from Product where ucase(ltrim(rtrim(Product.groupname)))='PHYSICAL' order by product.pname"
        sname1 = "Product,Pno"
        ' Each comma list passed beside the query has one entry per selected column, two here for
        ' pname and pno1.
        ssql = "3000,800"
        ssql1 = "1,1"
        ssql2 = "Select Product "
        SK_FrmCusparty.Text1.MaxLength = 5
        Sk_LoadCusparty(sname, 0, sname1, ssql, ssql1, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A rejected selection form, or a grid holding only its header row (Rows = 1), means there
        ' is nothing to report, so the connection is closed and the function exits.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        prdcnt = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        ' Row 0 is the header, so scanning starts at 1. A row counts as ticked when column 1 reads
        ' 1. With ticked rows whose column 3 values are P1 and P2 and whose column 2 values are A
        ' and B, prdstr becomes P1,P2 and pcostr becomes 'A','B'.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If prdstr = "" Then
                    prdstr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    prdstr = prdstr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                If pcostr = "" Then
                    pcostr = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                Else
                    pcostr = pcostr & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                End If
                pcocnt = pcocnt + 1
                prdcnt = prdcnt + 1
            End If
        Next
        ' If nothing was ticked, every row is taken, so an untouched selection reports the whole
        ' list rather than nothing.
        If prdcnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If prdstr = "" Then
                    prdstr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    prdstr = prdstr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                If pcostr = "" Then
                    pcostr = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                Else
                    pcostr = pcostr & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                End If
                pcocnt = pcocnt + 1
            Next i
        End If
        SK_FrmCusparty.Close()
        ' ###### UPGRADE SECTION ########

        DispStack += 1
        ' DispStack is raised first, so the new record sits one slot above the previous top. Slot
        ' 0 holds the title with a |PMS|5 tag, slots 1 and 2 hold the form and connection string,
        ' slots 3 to 6 hold the dates in two forms, and slots 7 and 8 hold the selection lists.
        DispRecord(DispStack, 0) = "EXTRACT OF WAREHOUSE STOCK REGISTER" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fromdate
        DispRecord(DispStack, 4) = todate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = prdstr
        DispRecord(DispStack, 8) = pcostr

        MR_ExtractRegister_Original(myform, constring, fromdate, todate, cdt1, cdt2, prdstr, pcostr, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is shared and cleared before filling, so it carries only this call's stack
        ' depth and record array back to the caller.
        retval11.Clear()
        retval11.Add("1", CObj(DispStack))
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function

    ''' <summary>
    ''' Same flow as the register launcher, but the user picks parties instead of products, and a
    ''' flag from the selection form's second grid is passed on as tagproduct.
    ''' </summary>
    Function MR_GPDetail_Main_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1 : cdt2 = cddt2
        Dim sname As String
        Dim sname1 As String
        Dim ssql As String
        Dim ssql1 As String
        Dim sorderstr As String
        Dim ssql2 As String
        Dim ssql03 As String
        Dim sname03 As String
        Dim ssql003 As String

        '.........Variables used for displaying of date criteria
        Dim fromdate As String
        Dim todate As String
        '''''''''''''''''''''''
        Dim prdstr As String
        Dim tagproduct As Integer
        Dim i As Integer
        Dim prdcnt As Integer
        Dim pcocnt As Integer
        Dim afdate As Date
        If UseReportDateUniv = False Then
            Dim frsetcls As New ADODB.Recordset
            frsetcls.Open("SELECT yearfrom, yearto,prefix From company", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = frsetcls.Fields("yearfrom").value
                cdt1.AddDays(-1)
                cdt2 = frsetcls.Fields("yearto").value
                cdt1.AddDays(+1)
                afdate = frsetcls.Fields("yearfrom").value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            frsetcls.Close()
            If Sk_CallDateDialog(constring, 0) = Windows.Forms.DialogResult.Ignore Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = Windows.Forms.DialogResult.Ignore Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        ' Party names come from PACK invoices dated inside the range. The joins chain orderin to
        ' its details, to quotation through orderin.sno as text against ORDERNO, to PACK through
        ' quotation.invno = PACK.lrno, and finally to party through PACK.pcode. Distinct removes
        ' parties repeated across invoice lines.
        sname = " select distinct party.pname,party.pcode from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)  left join PACK on quotation.invno=PACK.lrno) left join PACKdetail on PACK.invno=PACKdetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on PACK.pcode=party.pcode where PACK.invdate between # " & fromdate & "# and # " & todate & "# order by party.pname"
        sname1 = "PARTY,PCODE"
        ssql = "2500,1200"
        ssql1 = "1,1"
        ' This call also passes an option list and a second two-column set with its own captions
        ' and lists, which is what fills MSHFlexGrid2 on the selection form.
        sorderstr = "|SL|Transacted,All"
        sname03 = "PARTY,PCODE"
        ssql003 = "2500,1200"
        ssql03 = "1,1"
        ssql2 = "Select PARTY "
        SK_FrmCusparty.Text1.MaxLength = 5
        Sk_LoadCusparty(sname, 0, sname1, ssql, ssql1, 1, cn, 0, "", "", sorderstr, 1, sname03, ssql003, ssql03, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        prdcnt = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        ' Only column 3 is gathered here, as a plain comma list with no quotes. pcocnt is counted
        ' but not passed on.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If prdstr = "" Then
                    prdstr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    prdstr = prdstr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                pcocnt = pcocnt + 1
                prdcnt = prdcnt + 1
            End If
        Next
        If prdcnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If prdstr = "" Then
                    prdstr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    prdstr = prdstr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                pcocnt = pcocnt + 1
            Next i
        End If
        ' Reads the first data row of the second grid. A 1 in column 1 sets tagproduct to 1, any
        ' other value sets 0. The value is read before the form is closed.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            tagproduct = 1
        Else
            tagproduct = 0
        End If
        SK_FrmCusparty.Close()

        ' ###### UPGRADE SECTION ########

        DispStack += 1
        ' Slot 8 carries tagproduct as text, where the register launcher stores the quoted code
        ' list.
        DispRecord(DispStack, 0) = "LC REGISTER" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fromdate
        DispRecord(DispStack, 4) = todate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = prdstr
        DispRecord(DispStack, 8) = CStr(tagproduct)

        ' The report routine receives the connection string rather than cn, so closing cn
        ' afterwards leaves the report's own work untouched.
        MR_GPDetail_Original(myform, constring, fromdate, todate, cdt1, cdt2, prdstr, tagproduct, LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
    End Function

End Class
