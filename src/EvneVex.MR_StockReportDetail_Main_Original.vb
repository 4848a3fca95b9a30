' Builds a multi-company stock report in the caller's form grid, with one block for each company
' database the user selects. It first fixes the date range and lets the user pick companies from
' CompanySub. It then scans each chosen .accdb file for parties that had purchases, sales or
' posted transfers in the range, and stages them in temp333. A second picker sets the report
' options and selects parties, and their codes and files are staged in temp. Each company is then
' reported by SK_StockReportDetail_Original, using the years of that company's own financial year.
' Each detail call is also logged in DispRecord, and the new stack counter and the record array
' are returned through retval11.
Partial Public Class EvneVex

    ''' <summary>
    ''' myform must expose MSHFlexGrid1, Label3, text and Show. WArea1 is the folder prefix for
    ''' company files, and D_pwd is passed to Sk_GetConStrR with each file path. DispRecord is an
    ''' array, so the rows written into it reach the caller even though it is passed ByVal.
    ''' DispStack is returned only through retval11.
    ''' </summary>
    Function MR_StockReportDetail_Main_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "") As Object
        Dim i1, j1, k1 As Integer
        ' With On Error Resume Next, any runtime error, such as an unreadable company file or a
        ' missing table, moves on to the next statement. The report keeps going with whatever
        ' state that step left behind.
        On Error Resume Next
        Dim TMPRec11 As New ADODB.Recordset
        Dim TMPRec12 As New ADODB.Recordset

        ' GENERAL FUNCTION VARIABLES
        Dim TMPCon11 As New ADODB.Connection
        TMPCon11.Open(constring)
        ' The caller's grid is emptied before the dialogs run. If the user cancels, the form is
        ' left with an empty grid.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim ok As New ADODB.Connection

        'Setting Date Variables
        cdt1 = cddt1
        cdt2 = cddt2

        Dim ddt1, ddt2, ds, tmpsup As Object
        Dim myarr() As String
        Dim tmpstr1, tmpstr2, tmpstr3, sstr As Object
        Dim tmpstr4 As Object
        ' Formatting Date for Query
        Dim PRECtmpfd1 As ADODB.Recordset

        ' When the universal report date is not used, a range that is missing or equals the
        ' midnight literal falls back to the current company's yearfrom/yearto. The date dialog is
        ' then always shown. Otherwise the dialog appears only for a missing range.
        If UseReportDateUniv = False Then
            PRECtmpfd1 = New ADODB.Recordset
            tmpsup = "SELECT yearfrom, yearto,prefix From company"
            PRECtmpfd1.Open(tmpsup, TMPCon11, 3, 1)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = PRECtmpfd1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = PRECtmpfd1.Fields("yearto").Value
                cdt1.AddDays(+1)
                h_cdt1 = PRECtmpfd1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            PRECtmpfd1.Close()
            ' A return value of 5 from the date dialog ends the function before any picker or
            ' report work.
            If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
            End If
        End If
        ' The month-first form is used inside the #...# date literals of the Access queries below.
        ddt1 = Format(cdt1, "MM/dd/yyyy")
        ddt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        sstr = "SELECT cname ,sno,dbname from CompanySub order by cname"

        tmpstr2 = "1,1,1"
        tmpstr3 = "3700,1000,2000"
        tmpstr4 = "COMPANY NAME,CODE,FILE"
        ' The first picker lists every CompanySub row with a tick column. Column 1 holds the tick,
        ' column 2 the name and column 4 the file (dbname) used to open that company's database.
        Sk_LoadCusparty(sstr, False, tmpstr4, tmpstr3, tmpstr2, True, _
            TMPCon11, False, "", "", "", False, _
            "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, False, False, False, False, False, False, False, "Select The Range", "", "", False)

        ' A rejected dialog, or a grid that holds only its header row, ends the function with
        ' nothing reported.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then Exit Function
        Dim tmps1, dbn, tmprec4 As Object
        Dim totgrosspurchase As Double
        tmps1 = 0
        ' The upper bound rows-1 gives exactly one slot per data row, plus slot 0 for the current
        ' company. Example: 4 grid rows means 3 companies plus the current one, so 4 slots,
        ' indexes 0 to 3.
        Dim cname1(SK_FrmCusparty.MSHFlexGrid1.rows - 1), dname1(SK_FrmCusparty.MSHFlexGrid1.rows - 1) As String
        tmprec4 = New ADODB.Recordset
        tmpsup = "select name from company"
        tmprec4.Open(tmpsup, TMPCon11, 3, 1)
        Dim Qspfh As Object
        Qspfh = ""
        ' The connection property value is split on backslashes, and the text of its last piece
        ' before the first dot becomes the current company's file name. This matches the dbname
        ' form held by the picker rows.
        Qspfh = TMPCon11.Properties(7).Value
        Dim PRECarr() As String
        PRECarr = Split(Qspfh, "\")
        Dim seleparty As Object
        seleparty = PRECarr(PRECarr.Length - 1)
        PRECarr = Split(seleparty, ".")

        ' Slot 0 is always the current company, so it is listed and reported first. The arrays
        ' hold one slot more than the rows after the header.
        dname1(tmps1) = tmprec4.Fields("name").Value
        cname1(tmps1) = PRECarr(0)
        tmps1 = tmps1 + 1
        ' Only rows whose tick column equals 1 are added. tmps1 ends as the count of filled slots
        ' and bounds both company loops below.
        For j1 = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j1, 1) = 1 Then
                dname1(tmps1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j1, 2)
                cname1(tmps1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j1, 4)
                tmps1 = tmps1 + 1
            End If
        Next j1
        If tmps1 = 0 Then
            MsgBox("No Selection !!!!")
            Exit Function
        End If

        Dim TMPCon12 As ADODB.Connection
        TMPCon12 = New ADODB.Connection
        Dim qry1, qry2, qry3, qry4 As Object
        Dim tmpa1, tmpa2, tmpfile As Object

        'fillding distributor tmpt
        TMPCon11.Execute("delete * from temp333")
        Dim insCmd As New ADODB.Command
        insCmd.ActiveConnection = TMPCon11
        insCmd.CommandText = "insert into temp333(dstring,dstring1,mfg,batchno) values(?,?,?,?)"
        For i1 = 0 To tmps1 - 1
            dbn = cname1(i1)
            tmpstr1 = dname1(i1)
            If Not IsDBNull(dbn) Then
                tmpa1 = dbn
            Else
                tmpa1 = ""
            End If
            ' A file name that already starts with a backslash is appended to WArea1 as it is.
            ' Otherwise a separator is inserted, so "abc" becomes WArea1 & "\abc.accdb".
            If Left(tmpa1, 1) = "\" Then

                tmpfile = WArea1 & tmpa1 & ".accdb"

            Else

                tmpfile = WArea1 & "\" & tmpa1 & ".accdb"

            End If

            tmpa2 = Sk_GetConStrR(tmpfile, D_pwd)

            qry1 = "Select Distinct Party.pname As Company,party.pcode as Code From ((Purchase INNER JOIN Purchasedetail On Purchase.Sno = Purchasedetail.Sno) INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Purchase.Sdate Between #" & ddt1 & "# And #" & ddt2 & "#"
            qry2 = "Select Distinct Party.pname As Company,party.pcode as Code From ((Transferin INNER JOIN Transferindetail On Transferin.Sno = Transferindetail.Sno) INNER JOIN Product On Transferindetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Transferin.Sdate Between #" & ddt1 & "# And #" & ddt2 & "#" & " And Transferin.postinginreport = true"
            qry3 = "Select Distinct Party.pname As Company,party.pcode as Code From ((Sale INNER JOIN Saledetail On Sale.invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Sale.Invdate Between #" & ddt1 & "# And #" & ddt2 & "#"
            qry4 = "Select Distinct Party.pname As Company,party.pcode as Code From ((Transferout INNER JOIN Transferoutdetail On Transferout.invno = Transferoutdetail.Invno) INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Transferout.Invdate Between #" & ddt1 & "# And #" & ddt2 & "#" & " And Transferout.postinginreport = true"
            If TMPCon12.State = 1 Then TMPCon12.Close()
            TMPCon12.Open(tmpa2)
            ' UNION removes parties that appear in several of the four sources within one file.
            ' Transfers count only when postinginreport is true, while purchases and sales count
            ' regardless of any flag.
            ds = qry1 & " Union " & qry2 & " Union " & qry3 & " Union " & qry4 & " Order By Company"
            TMPRec11.Open(ds, TMPCon12, 3, 1)
            Do While TMPRec11.EOF = False
                ' Prefixing "" turns a Null field into an empty string before the parameterised
                ' insert.
                insCmd.Execute(, New Object() {"" & TMPRec11.Fields("Company").Value, "" & TMPRec11.Fields("Code").Value, "" & dbn, "" & tmpstr1})

                TMPRec11.MoveNext()
            Loop
            TMPRec11.Close()
        Next
        SK_FrmCusparty.Close()

        'select distributor multiple entry
        Dim ctype1, ctype1a, ctype2, ctype3, ctype5 As Object
        Dim selopt, selcap, selwidth, selcheck, selhead, selwidths, selchecks As Object
        Dim selcode, selfile As Object
        selopt = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        selcap = "SELECT"
        selwidth = "3000"
        selcheck = "1"
        ds = "select dstring,dstring1,batchno,mfg From temp333 order by mfg,dstring"
        selhead = "COMPANY NAME,CODE,COMPANY,FILE"
        selwidths = "3000,1000,3000,1000"
        selchecks = "1,1,1,1"
        ' The second picker shows two report-type rows, a list of the staged parties ordered by
        ' file then name, a percentage box for adjusting closing stock and an "Only Stock" check.
        Sk_LoadCusparty(selopt, True, selcap, selwidth, selcheck, True, _
                TMPCon11, True, "Increase/Decrease Closing Stock%", "Only Stock", ds, False, selhead, selwidths, selchecks, True, _
                TMPCon11, "", False, "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, False, False, False, False, False, False, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then Exit Function
        ' Ticking only the first type row gives ctype1 1, and ticking only the second gives 2.
        ' Ticking both or neither gives 3.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                ctype1 = 3
            Else
                ctype1 = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                ctype1 = 2
            Else
                ctype1 = 3
            End If
        End If
        ' distributor selection

        ctype1a = 0
        selfile = ""

        ' For each ticked party, column 3 (its code) and column 5 (its file) are added to two
        ' parallel comma lists. Items in the same position belong together.
        For j1 = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j1, 1) = 1 Then
                If selcode = "" Then selcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j1, 3) Else selcode = selcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j1, 3)
                If selfile = "" Then selfile = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j1, 5) Else selfile = selfile & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j1, 5)

                ctype1a = 1
            End If
        Next
        ' If no party is ticked, every listed party is used, so an empty selection means all
        ' parties.
        If ctype1a = 0 Then
            For j1 = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If selcode = "" Then selcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j1, 3) Else selcode = selcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j1, 3)
                If selfile = "" Then selfile = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j1, 5) Else selfile = selfile & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j1, 5)
            Next
        End If

        ' A negative percentage sets ctype2 to 2 and stores the magnitude in ctype3, so -5 gives
        ' ctype2 2 and ctype3 5. A value of zero or above gives ctype2 1 and keeps the value.
        If Val(SK_FrmCusparty.Text1.Text) < 0 Then
            ctype2 = 2
            ctype3 = 0 - Val(SK_FrmCusparty.Text1.Text)
        Else
            ctype2 = 1
            ctype3 = Val(SK_FrmCusparty.Text1.Text)
        End If

        ' ctype5 is set only when the check is ticked. Otherwise it stays unassigned and is passed
        ' on as an empty value.
        If SK_FrmCusparty.Check1.Checked = True Then
            ctype5 = 1
        End If
        SK_FrmCusparty.Close()
        ' temp receives code/file pairs taken from the two parallel lists. A code or file
        ' containing a comma would shift every later pair.
        TMPCon11.Execute("DELETE * FROM temp")

        Dim myarr22() As String

        myarr = Split(selcode, ",")
        myarr22 = Split(selfile, ",")
        Dim tmpCmd As New ADODB.Command
        tmpCmd.ActiveConnection = TMPCon11
        tmpCmd.CommandText = "insert into temp(dstring,dstring1) values(?,?)"
        For k1 = 0 To UBound(myarr)
            tmpCmd.Execute(, New Object() {myarr(k1), myarr22(k1)})
        Next k1

        ' The grid gets a single fixed header row and 17 columns. Column 0 holds company and
        ' section text, and the other columns hold the figures filled in by the detail routine.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(17)
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "OP STOCK QTY")
        myform.MSHFlexGrid1.set_ColWidth(1, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "OP STOCK AMT")
        myform.MSHFlexGrid1.set_ColWidth(2, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "OP STOCK%")
        myform.MSHFlexGrid1.set_ColWidth(3, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "PUR QTY")
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "PUR AMT")
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "PUR%")
        myform.MSHFlexGrid1.set_ColWidth(6, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "SALE QTY")
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "SALE AMT")
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "SALES%")
        myform.MSHFlexGrid1.set_ColWidth(9, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 10, "CL STOCK QTY")
        myform.MSHFlexGrid1.set_ColWidth(10, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 11, "CL STOCK AMT")
        myform.MSHFlexGrid1.set_ColWidth(11, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 12, "CL STOCK%")
        myform.MSHFlexGrid1.set_ColWidth(12, 1250)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(12, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 13, "COLLECTIONS")
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(13, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 14, "PAYMENTS")
        myform.MSHFlexGrid1.set_ColWidth(14, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(14, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(14, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 15, "OUTSTANDINGS")
        myform.MSHFlexGrid1.set_ColWidth(15, 1700)
        myform.MSHFlexGrid1.set_ColAlignment(15, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(15, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 16, "PUR GROSS")
        myform.MSHFlexGrid1.set_ColWidth(16, 1700)
        myform.MSHFlexGrid1.set_ColAlignment(16, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(16, 1)


        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Label3.text = "Company Wise SOPC MultiHead Report From " & cdt1 & " To " & cdt2
        myform.text = "Company Wise SOPC MultiHead Report"
        myform.Show()
        ' tmpcolcomareq is the row where the next company heading goes. It starts at 2, leaving
        ' row 1 blank below the header.
        Dim tmpcolcomareq As Object
        tmpcolcomareq = 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        tmpcolcomareq = tmpcolcomareq + 1
        Dim TMPRec13 As ADODB.Recordset
        TMPRec13 = New ADODB.Recordset
        Dim selCmd As New ADODB.Command
        selCmd.ActiveConnection = TMPCon11
        ' This parameterised lookup returns the party codes staged for one company file. They are
        ' joined back into the comma list passed to the detail routine.
        selCmd.CommandText = "select dstring from temp where dstring1=?"
        selCmd.Parameters.Append(selCmd.CreateParameter("dstring1", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255))
        For i1 = 0 To tmps1 - 1
            dbn = cname1(i1)
            If TMPRec13.State = 1 Then TMPRec13.Close()
            selCmd.Parameters(0).Value = "" & dbn
            TMPRec13.Open(selCmd, , 3, 1)
            tmpstr1 = dname1(i1)

            ' The company heading is written in bold on yellow at the pointer row, even when that
            ' company has no staged parties and no detail follows.
            myform.MSHFlexGrid1.Row = tmpcolcomareq
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(tmpcolcomareq, 0, tmpstr1)
            tmpcolcomareq = tmpcolcomareq + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            selcode = ""
            Do While TMPRec13.EOF = False
                If selcode = "" Then
                    selcode = TMPRec13.Fields("dstring").Value
                Else
                    selcode = selcode & "," & TMPRec13.Fields("dstring").Value
                End If

                TMPRec13.MoveNext()
            Loop

            If TMPRec13.RecordCount > 0 Then
                ' totgrosspurchase carries the grid's last row index at this point, not an amount.
                ' The detail routine receives it as its final numeric argument.
                totgrosspurchase = myform.MSHFlexGrid1.Rows - 1
                If Not IsDBNull(dbn) Then
                    tmpa1 = dbn
                Else
                    tmpa1 = ""
                End If
                If Left(tmpa1, 1) = "\" Then

                    tmpfile = WArea1 & tmpa1 & ".accdb"

                Else

                    tmpfile = WArea1 & "\" & tmpa1 & ".accdb"

                End If

                tmpa2 = Sk_GetConStrR(tmpfile, D_pwd)

                ' Each company's own database is opened only to read its yearfrom/yearto, and is
                ' closed right away. The same ok connection and tmprec4 recordset are reused for
                ' the next company.
                ok.Open(tmpa2)

                tmpsup = "select yearfrom,yearto from company"
                If tmprec4.State Then tmprec4.Close()
                tmprec4.Open(tmpsup, ok, 3, 1)
                Dim yfrom1, yto1 As Date
                yfrom1 = Nothing
                yto1 = Nothing
                If tmprec4.RecordCount > 0 Then
                    yfrom1 = tmprec4.Fields("yearfrom").Value
                    yto1 = tmprec4.Fields("yearto").Value
                End If
                If ok.State = 1 Then ok.Close()
                If tmprec4.State Then tmprec4.Close()
                Dim pcdtf1, cdt12 As Date
                Dim sm, sm1 As Object
                Dim dm, dm1 As Object
                Dim ym, ym1 As Object
                sm = Format(cdt1, "MM")
                dm = Format(cdt1, "dd")
                ym = Format(yfrom1, "yyyy")
                sm1 = Format(cdt2, "MM")
                dm1 = Format(cdt2, "dd")
                ym1 = Format(yto1, "yyyy")
                ' The day and month come from the report range, and the years come from this
                ' company's financial year. Example: a range of 15 Apr to 31 Mar with yearfrom in
                ' 2021 and yearto in 2022 gives 04/15/2021 to 03/31/2022.
                pcdtf1 = DateSerial(ym, sm, dm)
                ddt1 = Format(pcdtf1, "MM/dd/yyyy")
                cdt12 = DateSerial(ym1, sm1, dm1)
                ddt2 = Format(cdt12, "MM/dd/yyyy")
                Dim report1 As Object
                report1 = Format(yfrom1, "MMM yy") & "-" & Format(yto1, "MMM yy")
                ' Each company adds one DispRecord row. It holds a tag in slot 0 and, in slots 1
                ' to 12, the same values in the same order as the detail call that follows.
                ' LoginOperator is not stored.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "MULTIHEAD->ALL SOPC|PMS|" & 3
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(cdt1)
                DispRecord(DispStack, 4) = CStr(cdt2)
                DispRecord(DispStack, 5) = CStr(ctype1)
                DispRecord(DispStack, 6) = CStr(ctype5)
                DispRecord(DispStack, 7) = CStr(ddt1)
                DispRecord(DispStack, 8) = CStr(ddt2)
                DispRecord(DispStack, 9) = CStr(selcode)
                DispRecord(DispStack, 10) = CStr(ctype2)
                DispRecord(DispStack, 11) = CStr(ctype3)
                DispRecord(DispStack, 12) = CStr(totgrosspurchase)
                SK_StockReportDetail_Original(myform, constring, cdt1, cdt2, ctype1, ctype5, ddt1, ddt2, selcode, ctype2, ctype3, totgrosspurchase, LoginOperator)
            End If
            ' The detail routine may have added rows, so the pointer is re-based on the current
            ' row count. With 10 rows afterwards, the pointer becomes 11 and the grid 12 rows,
            ' which leaves row 10 blank as a spacer.
            tmpcolcomareq = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            tmpcolcomareq = tmpcolcomareq + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        Next
        myform = Nothing

        If TMPCon11.State = 1 Then TMPCon11.Close()
        ' retval11 is cleared and refilled with the new stack counter and the record array, paired
        ' with "1" and "2". It is the function's only result, and any exit before this point
        ' returns Nothing.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        MR_StockReportDetail_Main_Original = retval11

    End Function

End Class
