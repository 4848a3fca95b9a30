' Builds a stock detail report across several company databases. It first settles the report
' period and lets the user tick which company files to include. From each file it copies the
' distinct manufacturers with purchases, transfers or sales in the period into temp333 of the
' current database. A second dialog asks for invoice types, manufacturers and a closing-stock
' percentage, all read back from SK_FrmCusparty before that form is closed. The chosen settings
' are pushed as one row onto the caller's display stack, passed to SK_StockReportDetail, and the
' stack count and array are returned in retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

    Function MR_StockReportDetail_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "") As Object
        ' Under On Error Resume Next a failing open, query or form access does not stop the
        ' function; the next statement still runs, possibly against an unopened connection or
        ' empty recordset.
        On Error Resume Next

        Dim cmpcnt As Object, i As Object, sR_PFile As Object, srpfile1 As Object
        Dim constr As String, i1 As Object, i2 As Object, icnt As Object, j As Object
        Dim site As Object, i3 As Object, i4 As Object, i5 As Object, i6 As Object
        Dim i7 As Object, i8 As Object, x As Object, i9 As Object
        Dim bname As Object, d As Object, msts As Object, slw As Object
        Dim i10 As Object, s As Object
        Dim [cstr] As String

        Dim D_Error As New clsPmsErrorLog

        Dim con1 As New ADODB.Connection
        Dim con As New ADODB.Connection, rs2 As New ADODB.Recordset, rs1 As New ADODB.Recordset, rs As New ADODB.Recordset

        ' con1 is the current company's database: it supplies the company list, the folder of the
        ' other company files and the temp333 table.
        con1.Open(constring)


        myform.label3.text = ""
        myform.text = ""
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim b1, b2 As Object

        cdt1 = cddt1 : cdt2 = cddt2

        Dim kstr, ff, kstr10, pass1, spass, kstr1, js, itm, bcode, vmsg, vkstr As String, kmsg, dummy As Object
        Dim sdat As Date
        Dim psw As Object, vPrepack, kpack As String

        If UseReportDateUniv = False Then
            Dim vRsltCmp As New ADODB.Recordset
            kstr = "SELECT yearfrom, yearto,prefix From company"
            vRsltCmp.Open(kstr, con1, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date never set by the caller holds its default value, which compares equal to
            ' "12:00:00 AM", so such dates take yearfrom and yearto from the company table.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = vRsltCmp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = vRsltCmp.Fields("yearto").Value
                cdt1.AddDays(1)
                sdat = vRsltCmp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If

            vRsltCmp.Close()
            ' A dialog result of 5 ends the report before any selection; in this branch the dialog
            ' opens even when both dates were supplied.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If
        Else
            ' With the shared report date the dialog opens only when a date is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If

        End If

        Dim strD1, strD2 As String
        ' Access reads #...# date literals month first, so the period is written MM/dd/yyyy; day 5
        ' of month 3 becomes 03/05/yyyy.
        strD1 = Format(cdt1, "MM/dd/yyyy") : strD2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        Dim Tmplen As Integer

        Dim xx1 As Integer
        Dim b3 As Object


        Dim cmpname(), cmppath(), Qs, kst, kq, kr2, ks, wh, xemp As String

        Dim cstr1, qq, spath, prv As String, rsp As Object
        Dim rss As Object
        Dim pname(), imgpath(), pimg As String
        Dim sframe, sframe2, sframe3, sframe4, sframe5 As String


        [cstr] = "SELECT cname ,sno,dbname from CompanySub order by cname"
        wh = "1,1,1"

        ' The first dialog lists CompanySub with a tick column; below, column 2 is read as the
        ' company name and column 4 as its file name.
        Sk_LoadCusparty([cstr], 0, "COMPANY NAME,CODE,FILE", "3700,1000,2000", wh, 1, con1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Company Selection Report", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            con1.Close()
            Exit Function
        End If

        ' A grid holding only its header row means there were no companies to pick.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            con1.Close()
            Exit Function
        End If

        xx1 = 0 : Dim ptr1(), cmpname1(), prepath1() As String

        ' Slot 0 holds the current company, and every grid row after the header has a slot after
        ' it.
        ReDim ptr1(SK_FrmCusparty.MSHFlexGrid1.Rows - 1) : ReDim cmpname1(SK_FrmCusparty.MSHFlexGrid1.Rows - 1)


        Dim curcmp As String
        kstr = "select name from company"
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(kstr, con1, ADODB.CursorTypeEnum.adOpenStatic)

        kq = ""
        ' Connection property 7 is treated as the full path of the open database file.
        kq = con1.Properties(7).Value
        ' Called from the menu without a work area, the company files are looked for beside this one.
        If WArea1 = "" Then WArea1 = Left(kq, InStrRev(kq, "\") - 1)

        ' Slot 0 gets that file name without folder or extension, e.g. C:\data\main.accdb gives
        ' main, so the current company is always in the list.
        prepath1 = Split(kq, "\")
        s = prepath1(prepath1.Length - 1)
        prepath1 = Split(s, ".")

        cmpname1(xx1) = rs1.Fields("name").Value
        ptr1(xx1) = prepath1(0)

        xx1 = xx1 + 1

        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Column 1 holds 1 on a ticked row; only ticked companies are added after slot 0.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1) = 1 Then
                cmpname1(xx1) = (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 2))
                ptr1(xx1) = (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 4))
                xx1 = xx1 + 1
            End If
        Next

        If xx1 = 0 Then
            MsgBox("No Selection !!!!")
            Exit Function
        End If

        Dim con2 As New ADODB.Connection
        ' temp333 is emptied so it holds only this run's rows, one per manufacturer per company
        ' file.
        con1.Execute("delete * from temp333")

        For i = 0 To xx1 - 1

            Dim i8s, i9s As Object

            i8s = ptr1(i)
            i9s = cmpname1(i)
            If Not IsDBNull(i8s) Then
                d = i8s
            Else
                d = ""
            End If
            ' The file path is the work area plus the stored name, with one backslash between:
            ' WArea1 C:\data and d abc or \abc both give C:\data\abc.accdb.
            If Left(d, 1) = "\" Then
                bname = WArea1 & d & ".accdb" : Else : bname = WArea1 & "\" & d & ".accdb"
            End If

            Dim cstr2 As Object
            cstr2 = Sk_GetConStrR(bname, D_pwd)

            ' Each of the four queries lists manufacturers, joined through Product.Company to
            ' Party, of products moved in the period; Union drops duplicates across them, and
            ' transfers count only when postinginreport is true.
            sframe5 = "Select Distinct Party.pname As Company,party.pcode as Code From ((Purchase INNER JOIN Purchasedetail On Purchase.Sno = Purchasedetail.Sno) INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Purchase.Sdate Between #" & strD1 & "# And #" & strD2 & "#"


            sframe3 = "Select Distinct Party.pname As Company,party.pcode as Code From ((Transferin INNER JOIN Transferindetail On Transferin.Sno = Transferindetail.Sno) INNER JOIN Product On Transferindetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Transferin.Sdate Between #" & strD1 & "# And #" & strD2 & "# And Transferin.postinginreport = true"


            sframe4 = "Select Distinct Party.pname As Company,party.pcode as Code From ((Sale INNER JOIN Saledetail On Sale.invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Sale.Invdate Between #" & strD1 & "# And #" & strD2 & "#"


            sframe2 = "Select Distinct Party.pname As Company,party.pcode as Code From ((Transferout INNER JOIN Transferoutdetail On Transferout.invno = Transferoutdetail.Invno) INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Transferout.Invdate Between #" & strD1 & "# And #" & strD2 & "# And Transferout.postinginreport = true"


            ' con2 is reused for every company, so the previous company's connection is closed
            ' before the next is opened.
            If con2.State = ADODB.ObjectStateEnum.adStateOpen Then
                con2.Close()
            End If

            con2.Open(cstr2)


            sframe = sframe5 & " Union " & sframe3 & " Union " & sframe4 & " Union " & sframe2 & " Order By Company"

            rs2 = Nothing
            rs2 = New ADODB.Recordset
            rs2.Open(sframe, con2, ADODB.CursorTypeEnum.adOpenStatic)

            Dim tmp1 As String
            Do Until rs2.EOF
                kq = "insert into " & _
                "temp333(dstring,dstring1,mfg,batchno)values("
                ' Each row stores manufacturer name, manufacturer code, company file and company
                ' name, with single quotes doubled so names like O'Neil stay valid SQL.
                kq = kq & "'" & Replace("" & rs2.Fields("Company").Value, "'", "''") & _
                "','" & Replace("" & rs2.Fields("Code").Value, "'", "''") & _
                "','" & Replace("" & i8s, "'", "''") & "','" & Replace("" & i9s, "'", "''") & "')"
                con1.Execute(kq)
                rs2.MoveNext()
            Loop
            rs2.Close()

        Next
        If con2.State = ADODB.ObjectStateEnum.adStateOpen Then
            con2.Close()
        End If
        rs1.Close()


        Dim cmp_cmstr, cmp_rstr, cmp_cmstp, cmpq, allowfields, fldsize, allowcheck, vPath1 As String, attime As Object, cp_tottime, traffic1, startt, ctime, [cdate], vusern, vuserp As String, vuserf As String, msbid As Object
        Dim LogOperator As String

        allowfields = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT" : cmp_cmstr = "SELECT"
        fldsize = "3000" : allowcheck = "1"

        ' These queries run only on the current company through con1, return names alone and,
        ' unlike the per-company ones, do not filter transfers on postinginreport.
        sframe = "Select Distinct Party.pname As Company From ((Purchase INNER JOIN Purchasedetail On Purchase.Sno = Purchasedetail.Sno) INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Purchase.Sdate Between #" & strD1 & "# And #" & strD2 & "#"


        sframe3 = "Select Distinct Party.pname As Company From ((Transferin INNER JOIN Transferindetail On Transferin.Sno = Transferindetail.Sno) INNER JOIN Product On Transferindetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Transferin.Sdate Between #" & strD1 & "# And #" & strD2 & "# "


        sframe4 = "Select Distinct Party.pname As Company From ((Sale INNER JOIN Saledetail On Sale.invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Sale.Invdate Between #" & strD1 & "# And #" & strD2 & "#"


        sframe2 = "Select Distinct Party.pname As Company From ((Transferout INNER JOIN Transferoutdetail On Transferout.invno = Transferoutdetail.Invno) INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Transferout.Invdate Between #" & strD1 & "# And #" & strD2 & "# "


        cmpq = sframe & " Union " & sframe3 & " Union " & sframe4 & " Union " & sframe2 & " Order By Company"

        ' The second dialog shows the invoice types from allowfields in MSHFlexGrid1, the
        ' manufacturers from cmpq in MSHFlexGrid2, a percentage in Text1 and an Only Stock tick in
        ' Check1.
        Sk_LoadCusparty(allowfields, 1, cmp_cmstr, fldsize, allowcheck, 1, con1, 1, "Increase/Decrease Closing Stock%", "Only Stock", cmpq, 0, "COMPANY NAME", fldsize, "1", 1, con1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Company Wise Stock ", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If

        Dim bycode, cmdstr, bycode1 As Integer, option2, option3 As Object, cmptagg As String
        bycode = 0 : option2 = 0 : cmptagg = ""
        option3 = 0
        Dim custcode As String : Dim vPrepackchk As Integer = 0
        Dim preview11 As Integer = 0

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If

        ' Row 1 is distribution sales and row 2 transfer out: only row 1 ticked gives bycode 1,
        ' only row 2 gives 2, and both or neither give 3.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                bycode = 3
            Else : bycode = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                bycode = 2
            Else : bycode = 3 : End If
        End If
        vPrepackchk = 0
        ' cmptagg becomes a quoted, comma-separated list for an SQL IN clause, e.g. ticked A and
        ' O'Neil give 'A','O''Neil'.
        For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1) = 1 Then
                If cmptagg = "" Then
                    cmptagg = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 2), "'", "''") & "'"
                Else : cmptagg = cmptagg & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 2), "'", "''") & "'"
                End If
                vPrepackchk = 1
            End If
        Next
        ' When no manufacturer is ticked, every listed manufacturer goes into cmptagg.
        If vPrepackchk = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If cmptagg = "" Then
                    cmptagg = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 2), "'", "''") & "'"
                Else : cmptagg = cmptagg & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 2), "'", "''") & "'"
                End If
            Next
        End If

        ' The sign of the percentage picks the direction and option3 keeps its size: -10 gives
        ' option2 2 and option3 10, while 10, blank or non-numeric text give option2 1 with
        ' option3 10 or 0.
        If Val(SK_FrmCusparty.Text1.text) < 0 Then
            option2 = 2 : option3 = -(Val(SK_FrmCusparty.Text1.text))
        Else : option2 = 1 : option3 = (Val(SK_FrmCusparty.Text1.text)) : End If
        If SK_FrmCusparty.Check1.Checked = True Then
            preview11 = 1
        End If

        ' Every value the report needs has been read from the form by now, so closing it here
        ' loses nothing.
        SK_FrmCusparty.Close()

        ' DispStack is passed by value, so the new count reaches the caller only through retval11;
        ' the DispRecord elements written here land in the caller's array because the array
        ' reference is shared.
        DispStack = DispStack + 1
        ' Slots 0 to 12 record the report tag, form, connection string, period, options and
        ' manufacturer list.
        DispRecord(DispStack, 0) = "MULTIHEAD->ALL SOPC|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = CStr(bycode)
        DispRecord(DispStack, 6) = CStr(preview11)
        DispRecord(DispStack, 7) = strD1
        DispRecord(DispStack, 8) = strD2
        DispRecord(DispStack, 9) = cmptagg
        DispRecord(DispStack, 10) = CStr(option2)
        DispRecord(DispStack, 11) = CStr(option3)
        DispRecord(DispStack, 12) = CStr(psw)


        SK_StockReportDetail(myform, constring, cdt1, cdt2, bycode, preview11, strD1, strD2, psw, cmptagg, option2, option3, LoginOperator)

        ' retval11 is cleared first so it holds only this call's stack count under key "1" and
        ' record array under key "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        con1.Close()
        Return retval11
    End Function

End Class
