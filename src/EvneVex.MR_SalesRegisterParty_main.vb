' Builds a multi-company, party-wise sales register. It first settles the date range, then lets
' the user tick companies from CompanySub and choose registration type, value basis, a minimum
' sales value and parties, and lays out the column headers of Form11's grid. For each selected
' company file it opens that file, moves the chosen day and month onto that file's own financial
' years, writes a highlighted company heading row and calls MR_SalesRegisterParty, whose returned
' row number sets where the next company starts. Each cancel path closes the current-file
' connection and exits. The arguments used for each company are stacked in DispRecord, and the
' stack depth and the array come back through the shared retval11 collection.
Partial Public Class EvneVex
    ''' <summary>
    ''' WArea1 is the folder prefix for the company .accdb files and D_pwd is passed to
    ''' Sk_GetConStrR for each of them. When UseReportDateUniv is False, the company year can
    ''' replace missing dates and the date dialog always opens. When it is True, the dialog opens
    ''' only if a date is missing.
    ''' </summary>
    Public Function MR_SalesRegisterParty_main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")
        ' With this in place, any failing statement is skipped and the next one runs. For example,
        ' a company file that cannot be opened still gets its heading row and its call to
        ' MR_SalesRegisterParty.
        On Error Resume Next
        Dim rno As Object
        Dim i As Object, j As Object, k As Object, f As Object
        Dim WhereQry As Object, ConStr As Object
        Dim cmp As Object, cmpno As Object
        Dim v As Object, v1() As String
        Dim fdt1 As Object, todt As Object
        Dim dtFrom As Date, dtTo As Date
        Dim yr As Date, yrEnd As Date
        Dim yr1 As Object, yr2 As Object
        Dim M1A As Object, M1B As Object, M1AB As Object, M1A1B As Object
        Dim RptOpt As Object
        Dim m4 As Object
        Dim xpc As Object
        Dim rptno As Object
        Dim retval8 As Object, retval9 As Object
        Dim Sql As Object, SqlS As Object, iStr As Object, lblhead As Object
        Dim lbldesc, toponlyTitle, colwidth1, hdrtitle3Rg81, lbldesc1 As Object
        Dim toponlyquery1, toponlyHead1, colwidth10, hdrtitle3Rg10 As Object
        Dim objErrLog As New clsPmsErrorLog
        Dim Sql_AdoCn As New ADODB.Connection
        Dim Sql_AdoCn1 As New ADODB.Connection
        Dim Sql_AdoCn_cur As New ADODB.Connection

        ' This connection points at the current company file. It supplies CompanySub, company,
        ' party, parameter and temp333 until it is closed at the end or on any early exit.
        Sql_AdoCn_cur.Open(constring)

        ' This starts with nine files: slot 0 is the current file and later slots take the ticked
        ' companies in grid order.
        Dim ALTXNO(8) As String
        Dim xALTXNO() As String
        Dim ADORS As New ADODB.Recordset
        Dim ADORS0 As New ADODB.Recordset
        Dim ADORS0P As New ADODB.Recordset
        Dim ADORS2 As New ADODB.Recordset
        Dim ADORS3 As New ADODB.Recordset
        Dim adoinvcmpo As New ADODB.Recordset
        Dim ADORS1 As New ADODB.Recordset
        Dim ADORS4 As New ADODB.Recordset
        Dim ADODA_L As New ADODB.Recordset
        Dim ADind As New ADODB.Recordset
        Dim ADORS5 As New ADODB.Recordset

        Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Clear()
        Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Clear()

        ' cdt1, cdt2 and h_cdt1 are not declared in this method, so their values are shared with
        ' other members of the class.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim colwidth As String
        Dim hdrtitle3Rg8 As String

        If (UseReportDateUniv = False) Then

            Dim adoC = New ADODB.Recordset
            iStr = "SELECT yearfrom, yearto,prefix From company"
            adoC.Open(iStr, Sql_AdoCn_cur, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date counts as missing if it is not a date or if it equals the midnight text of an
            ' empty Date. In that case the company's yearfrom and yearto become the range, and
            ' h_cdt1 also keeps yearfrom.
            If (IsDate(cdt1) = False Or cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = adoC.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = adoC.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = adoC.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            adoC.Close()

            ' A return value of 5 from the date dialog is treated as a cancel, so the method
            ' closes its connection and stops.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                If Sql_AdoCn_cur.State = 1 Then Sql_AdoCn_cur.Close()
                Exit Function
            End If
        Else
            If (IsDate(cdt1) = False Or cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    If Sql_AdoCn_cur.State = 1 Then Sql_AdoCn_cur.Close()
                    Exit Function
                End If
            End If
        End If


        ' These month/day/year strings go inside Access # date literals in toponlyquery1. They are
        ' rebuilt per company inside the loop.
        fdt1 = Format(cdt1, "MM/dd/yyyy")
        todt = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2

        Sql = "SELECT cname,sno,dbname from CompanySub order by cname"

        colwidth = "1,1,1"
        hdrtitle3Rg8 = "3700,1000,2000"

        lblhead = "COMPANY NAME,CODE,FILE"
        ' The first dialog lists CompanySub rows. In each grid row, column 1 holds the tick (1 =
        ' chosen), column 2 the company name and column 4 the database file name that is read
        ' later.
        Sk_LoadCusparty(Sql, 0, lblhead, hdrtitle3Rg8, colwidth, 1, Sql_AdoCn_cur, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        Dim RowNo As Object

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            If Sql_AdoCn_cur.State = 1 Then Sql_AdoCn_cur.Close()
            Exit Function
        End If
        RowNo = 0
        SqlS = "select name from company"
        ADORS5.Open(SqlS, Sql_AdoCn_cur, ADODB.CursorTypeEnum.adOpenStatic)

        Dim C2ND, C1ND, aoO As Object
        Dim mmP() As String
        C1ND = ""
        ' The connection property at index 7 is handled as a path. Splitting on "\" keeps the last
        ' segment and splitting that on "." keeps the part before the first dot, so
        ' "X\Y\abc.accdb" gives "abc" for slot 0.
        C1ND = Sql_AdoCn_cur.Properties.Item(7).Value
        mmP = Split(C1ND, "\")
        aoO = mmP(mmP.Length - 1)
        mmP = Split(aoO, ".")
        ' The current company's name is put first in C2ND so that, after splitting, xALTXNO(n)
        ' names the same company as ALTXNO(n).
        C2ND = "'" & ADORS5.Fields("name").Value & "'"

        ALTXNO(RowNo) = mmP(0)
        RowNo = RowNo + 1
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 1) = 1 Then
                If C2ND = "" Then
                    C2ND = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                Else
                    C2ND = C2ND & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                End If
                ' The array grows one slot at a time once more than nine files are chosen, so it
                ' does not run out of slots.
                If RowNo > UBound(ALTXNO) Then ReDim Preserve ALTXNO(RowNo)
                ALTXNO(RowNo) = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 4)
                RowNo = RowNo + 1
            End If
        Next I
        SK_FrmCusparty.Close()

        If RowNo = 0 Then
            MsgBox("No Selection!!")
            If Sql_AdoCn_cur.State = 1 Then Sql_AdoCn_cur.Close()
            Exit Function
        End If

        ' temp333 in the current file is emptied before any company is processed.
        Sql_AdoCn_cur.Execute("delete * from temp333")
        xALTXNO = Split(C2ND, ",")
        xpc = 0

        lblhead = "Registered, Un Registered"
        colwidth = "1"
        hdrtitle3Rg8 = "3000"
        lbldesc = "Select Type"

        toponlyTitle = "Sale Val,|SL|Net Sale, On Amt"
        colwidth1 = "1"
        hdrtitle3Rg81 = "3000"
        lbldesc1 = "Select Type"

        ' This query lists each accounttype 1 party that has a sale or a transferout in the range.
        ' The UNION removes parties that appear in both tables, and the result is ordered by name
        ' for the party picker.
        toponlyquery1 = "select party.pname as pname, party.pcode as pcode from (party right join sale on sale.pcode=party.pcode)where party.accounttype=1 and sale.invdate between # " & fdt1 & "# and # " & todt & "#  union select party.pname as pname, party.pcode as pcode from (party right join transferout on transferout.pcode=party.pcode)where party.accounttype=1 and transferout.invdate between # " & fdt1 & "# and # " & todt & "#  order by pname"
        toponlyHead1 = "Party Name, Pcode"
        colwidth10 = "3000,1000"
        hdrtitle3Rg10 = "1,1"

        SK_FrmCusparty.Text1.Text = "0.00"
        ' The second dialog shows three grids: registration type (rows 1 and 2), value basis (rows
        ' 1 to 3) and the party list from toponlyquery1. Text1, pre-filled with 0.00, takes the
        ' minimum sales value.
        Sk_LoadCusparty(lblhead, 1, lbldesc, hdrtitle3Rg8, colwidth, 1, Sql_AdoCn_cur, 0, "Sales Value Exceeds From :", "", toponlyTitle, 1, lbldesc1, hdrtitle3Rg81, colwidth1, 2, Sql_AdoCn_cur, toponlyquery1, 0, toponlyHead1, colwidth10, hdrtitle3Rg10, 1, Sql_AdoCn_cur, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            If Sql_AdoCn_cur.State = 1 Then Sql_AdoCn_cur.Close()
            Exit Function
        End If
        Dim selflag, selName, selBill, flag_bill As Object, cnt As Object
        Dim flag_reg, flag_unreg As Object
        ' If both types are ticked or neither is, both flags become 1. If only row 1 is ticked,
        ' only flag_reg is set, and if only row 2 is ticked, only flag_unreg is set. A flag that
        ' is not set stays Nothing.
        If ((SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0)) Then
            flag_reg = 1
            flag_unreg = 1
        ElseIf (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1) Then
            flag_reg = 1
        ElseIf (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Then
            flag_unreg = 1
        End If

        ' The first ticked basis row wins, and with no tick the value stays 3. For example,
        ' ticking rows 2 and 3 gives selflag 2.
        selflag = 3
        If (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1) Then
            selflag = 1
        ElseIf (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1) Then
            selflag = 2
        ElseIf (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1) Then
            selflag = 3
        End If

        selBill = 0
        ' A party grid that holds only its header row has no parties to report, so the run stops.
        If (SK_FrmCusparty.MSHFlexGrid3.Rows = 1) Then
            If Sql_AdoCn_cur.State = 1 Then Sql_AdoCn_cur.Close()
            Exit Function
        End If
        ' Column 3 of each ticked party row (the pcode) is joined with commas. The result is later
        ' placed inside IN(...), so the codes must already be valid SQL list items.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If (SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 1) = 1) Then
                If selName = "" Then
                    selName = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                Else
                    selName = selName & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                End If
                flag_bill = flag_bill + 1
                selBill = selBill + 1
            End If
        Next
        ' If no party is ticked, every listed party is used instead, and flag_bill counts all of
        ' them.
        If selBill = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If selName = "" Then
                    selName = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                Else
                    selName = selName & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                End If
                flag_bill = flag_bill + 1
            Next

        End If
        Dim Pft As Double
        ' Val reads the leading number from the threshold text, so text that cannot be read gives
        ' 0.
        Pft = Val(SK_FrmCusparty.Text1.Text)
        SK_FrmCusparty.Close()
        If selName = "" Then
            If Sql_AdoCn_cur.State = 1 Then Sql_AdoCn_cur.Close()
            Exit Function
        End If

        If (ADORS1.State = 1) Then ADORS1.Close()
        ADORS1.Open("select count(*) as qq from party where accounttype=20", Sql_AdoCn_cur, ADODB.CursorTypeEnum.adOpenStatic)

        ' Each accounttype 20 party adds five columns to the grid. rno is five times their count,
        ' and it sizes the header array below.
        rno = ADORS1.Fields("qq").Value * 5

        ReDim v(rno + 8)
        ReDim v1(rno + 19)


        If (ADORS1.State = 1) Then ADORS1.Close()
        ' Ordering by pcode fixes the left-to-right order of the five-column groups in the grid.
        ADORS1.Open("select party.* from party where accounttype=20 order by pcode", Sql_AdoCn_cur, ADODB.CursorTypeEnum.adOpenStatic)
        If ADORS1.RecordCount > 0 Then ADORS1.MoveFirst()

        If (ADORS4.State = 1) Then ADORS4.Close()
        ADORS4.Open("select party.* from party where accounttype=1 and party.pcode in(" & selName & ") order by pname", Sql_AdoCn_cur, ADODB.CursorTypeEnum.adOpenStatic)
        If ADORS4.RecordCount > 0 Then ADORS4.MoveFirst()


        ' The parameter table supplies the captions for the local and central tax columns.
        ADind.Open("select * from parameter", Sql_AdoCn_cur, ADODB.CursorTypeEnum.adOpenStatic)

        ' Headers start at index 1 of v1. The ten leading and nine trailing captions plus five per
        ' accounttype 20 party give f = 19 + 5n. For example, n = 2 gives f = 29, which exactly
        ' fills v1 as sized from rno + 19.
        f = 1
        v1(f) = "Party Name"
        f = f + 1
        v1(f) = "Address"
        f = f + 1
        v1(f) = "City"
        f = f + 1
        v1(f) = "Head Qtr."
        f = f + 1
        v1(f) = "DL No."
        f = f + 1
        v1(f) = ADind.Fields("LocalTaxName").Value
        f = f + 1
        v1(f) = ADind.Fields("CentralTaxName").Value
        f = f + 1

        v1(f) = "Sales"

        f = f + 1
        v1(f) = "Discount"
        f = f + 1
        v1(f) = "Free Val."


        If ADORS1.RecordCount > 0 Then
            ADORS1.MoveFirst()

            While Not ADORS1.EOF
                f = f + 1
                v1(f) = "Sale val."
                f = f + 1
                v1(f) = "Net Sale"
                f = f + 1
                v1(f) = "On Amt."
                f = f + 1
                v1(f) = ADORS1.Fields("pname").Value

                f = f + 1
                ' The fifth caption of each group names the value basis chosen as selflag together
                ' with the party name.
                If selflag = 1 Then
                    v1(f) = "Sale val.+" + ADORS1.Fields("pname").Value
                ElseIf selflag = 2 Then
                    v1(f) = "Net Sale+" + ADORS1.Fields("pname").Value
                Else
                    v1(f) = "On Amt.+" + ADORS1.Fields("pname").Value
                End If

                ADORS1.MoveNext()
            End While
        End If
        f = f + 1
        v1(f) = "Cash Dis"
        f = f + 1
        v1(f) = "Freight/Other Adj."
        f = f + 1
        v1(f) = "Round Off"
        f = f + 1
        v1(f) = "Gross Amount"
        f = f + 1
        v1(f) = "On Amt(T)"
        f = f + 1
        v1(f) = "Tax (T)"
        f = f + 1
        v1(f) = "On Amt+Tax"
        f = f + 1
        v1(f) = "No. of Bills"
        f = f + 1
        v1(f) = "Product Code"

        Form11.MSHFlexGrid1.Rows = 4

        ' The grid gets f columns. Column k shows caption v1(k + 1), so column 0 is "Party Name"
        ' and column f - 1 is "Product Code".
        Form11.MSHFlexGrid1.set_Cols(f)

        Form11.MSHFlexGrid1.FixedCols = 1

        Form11.MSHFlexGrid1.set_ColWidth(0, 3000)
        Form11.MSHFlexGrid1.set_ColWidth(1, 2000)
        Form11.MSHFlexGrid1.set_ColWidth(2, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(3, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(4, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(5, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(6, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(7, 1500)

        ' In the flex grid, alignment 1 places text left-centre and alignment 7 places it
        ' right-centre. Text columns use 1 and value columns use 7.
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(1, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(2, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(3, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(4, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(5, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(6, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(7, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(8, 7)

        ' The loop also sets column f - 2, but the next lines then give it width 1700. The last
        ' column, f - 1, stays left-aligned for product codes.
        For i = 9 To f - 2
            Form11.MSHFlexGrid1.set_ColWidth(i, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(i, 7)
        Next
        Form11.MSHFlexGrid1.set_ColWidth(f - 2, 1700)
        Form11.MSHFlexGrid1.set_ColAlignment(f - 2, 7)
        Form11.MSHFlexGrid1.set_ColWidth(f - 1, 2000)
        Form11.MSHFlexGrid1.set_ColAlignment(f - 1, 1)

        For k = 0 To f - 1
            Form11.MSHFlexGrid1.set_TextMatrix(0, k, v1(k + 1))
        Next k
        f = 1
        k = 0
        Form11.text = "Accumulative Party Wise Register"

        Form11.Label3.text = "Sales Register (Party Wise) From:" & Format(cdt1, "dd/MM/yyyy") & " To:" & Format(cdt2, "dd/MM/yyyy") & " As On:" & Format(Today, "dd/MM/yyyy")

        Form11.Show()
        ' Row 2 is the first data row. m4 always points at the row where the next company heading
        ' will go.
        m4 = 2

        For j = 0 To RowNo - 1
            ' cmpno picks the same slot in ALTXNO and xALTXNO, and it moves forward one slot per
            ' pass.
            cmp = ALTXNO(cmpno)

            If Not IsDBNull(cmp) Then
                cmp = cmp
            Else
                cmp = ""
            End If
            ' A backslash is added between WArea1 and the file name unless the name already begins
            ' with one. For example, WArea1 "D:\W" and cmp "abc" give "D:\W\abc.accdb".
            If Left(cmp, 1) = "\" Then

                WhereQry = WArea1 & cmp & ".accdb"
            Else

                WhereQry = WArea1 & "\" & cmp & ".accdb"

            End If

            ConStr = Sk_GetConStrR(WhereQry, D_pwd)
            If Sql_AdoCn1.State = 1 Then Sql_AdoCn1.Close()

            Sql_AdoCn1.Open(ConStr)

            Sql = "select yearfrom,yearto from company"

            If (ADORS5.State) Then ADORS5.Close()
            ADORS5.Open(Sql, Sql_AdoCn1, ADODB.CursorTypeEnum.adOpenStatic)
            yr = Nothing
            yrEnd = Nothing
            ' If that file's company table has no row, yr and yrEnd keep their empty Date values.
            If ADORS5.RecordCount > 0 Then
                yr = ADORS5.Fields("yearfrom").Value
                yrEnd = ADORS5.Fields("yearto").Value
            End If
            If Sql_AdoCn1.State = 1 Then Sql_AdoCn1.Close()
            If (ADORS5.State) Then ADORS5.Close()

            M1A = Format(cdt1, "MM")
            M1B = Format(cdt1, "dd")
            yr1 = Format(yr, "yyyy")

            M1AB = Format(cdt2, "MM")
            M1A1B = Format(cdt2, "dd")
            yr2 = Format(yrEnd, "yyyy")
            ' The chosen day and month are kept, but the years come from that file's yearfrom and
            ' yearto. So a range from day 5 of month 6 to day 20 of month 9, in a file whose year
            ' runs from Y to Y+1, becomes 06/05/Y to 09/20/Y+1.
            dtFrom = DateSerial(yr1, M1A, M1B)
            fdt1 = Format(dtFrom, "MM/dd/yyyy")
            dtTo = DateSerial(yr2, M1AB, M1A1B)
            todt = Format(dtTo, "MM/dd/yyyy")


            RptOpt = Format(yr, "MMM yy") & "-" & Format(yrEnd, "MMM yy")

            ' One row is added and cell 0 of row m4 is made bold and yellow. It shows the company
            ' name from xALTXNO with its quotes removed.
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
            Form11.MSHFlexGrid1.col = 0
            Form11.MSHFlexGrid1.Row = m4
            Form11.MSHFlexGrid1.CellFontBold = True
            Form11.MSHFlexGrid1.CellBackColor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(m4, 0, Replace(xALTXNO(cmpno), "'", ""))
            m4 = m4 + 1

            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

            ' Each company takes the next DispRecord slot. Columns 1 to 13 hold the same arguments
            ' that are then passed to MR_SalesRegisterParty.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "MULTIHEAD SALE REGISTER PARTY|PMS|" & 6

            DispRecord(DispStack, 1) = Form11
            DispRecord(DispStack, 2) = ConStr
            DispRecord(DispStack, 3) = CStr(rptno)
            DispRecord(DispStack, 4) = CStr(fdt1)
            DispRecord(DispStack, 5) = CStr(todt)
            DispRecord(DispStack, 6) = CStr(cdt1)
            DispRecord(DispStack, 7) = CStr(cdt2)

            DispRecord(DispStack, 8) = CStr(flag_reg)
            DispRecord(DispStack, 9) = CStr(flag_unreg)
            DispRecord(DispStack, 10) = CStr(cnt)
            DispRecord(DispStack, 11) = CStr(Pft)
            DispRecord(DispStack, 12) = CStr(selName)
            DispRecord(DispStack, 13) = CStr(h_cdt1)

            ' The call fills the rows from m4 onward and returns a row number. If it returns 12,
            ' the grid ends with 13 rows and the next company heading goes in row 13.
            m4 = MR_SalesRegisterParty(Form11, ConStr, rptno, fdt1, todt, cdt1, cdt2, flag_reg, flag_unreg, cnt, Pft, selName, h_cdt1, LoginOperator, retval8, retval9)
            Form11.MSHFlexGrid1.Rows = m4
            m4 = m4 + 1
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
            Form11.MSHFlexGrid1.Rows = m4
            cmpno = cmpno + 1
        Next j
        If Sql_AdoCn.State = 1 Then Sql_AdoCn.Close()
        If ADORS1.State = 1 Then ADORS1.Close()
        If ADORS4.State = 1 Then ADORS4.Close()
        If ADind.State = 1 Then ADind.Close()
        If ADORS5.State = 1 Then ADORS5.Close()
        If Sql_AdoCn_cur.State = 1 Then Sql_AdoCn_cur.Close()
        ' retval11 is not declared here. It is cleared and then refilled so that key "1" holds the
        ' stack depth and key "2" holds the record array for the caller.
        retval11.Clear()

        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        MR_SalesRegisterParty_main = retval11

    End Function
End Class
