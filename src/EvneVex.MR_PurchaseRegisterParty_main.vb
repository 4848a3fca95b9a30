' Builds one supplier-wise purchase register grid that spans the current company database and any
' further company files the user ticks. The date range comes from the caller or the company year,
' then two Sk_FrmCusparty dialogs collect the companies and the report options, and the header row
' is laid out from the current database's suppliers. For each company, MR_PurchaseRegisterParty
' fills that company's block of rows, starting at row L and returning the next row. cnp1 stays
' open on the current database throughout, and MD1 and comp are read by the same index. The
' display stack and its records go back to the caller in retval11.
Imports ADODB

Partial Public Class EvneVex
    Function MR_PurchaseRegisterParty_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "") As Object
        ' Any failing statement is skipped and the next one runs, so a missing company file or a
        ' closed recordset does not stop the report.
        On Error Resume Next
        Dim SQuery, TStr, VStr, ss, s, s1, ss1, Temp, TempStr1, WF12, LF12, BlackMulti, MulchkStr, MulchkStr1 As Object
        Dim i, j, k, m, p, page_no, linemax, noofcompany, mo, pmaxlen, pwidth, mstp, nstp, wgrosss, subtotal As Object
        Dim comp() As String
        Dim Sk_split() As String
        Dim ConstrMaster As Object
        Dim q As Integer
        Dim r, t As Object
        Dim B01 As Object
        Dim B02 As Object

        Dim BuyerBillNo, SupplierBillNo As Object
        Dim bc, bc1, B115, b121, B21, B3, D5, D7, D3, D2, B2, B1, B4, c6, B00, B04, B05, mult As Object
        Dim b031, bak, bak1, ss2, bgcmt2, bgcmt1 As Object
        Dim B11, B12, B6, y1, y2, BcTot, CD5, CD6, CD7, D4, name1, bali As Object
        Dim cf, cf1, cf2, BV321, BV33, BV32, VS1, BV3, BV4 As Object
        Dim BV5, TCT1, VS2, VS4, VS5, VS6, VS7, BV6, BV1, BV7 As Object
        Dim BV2, QS1, QS2, VS, MULNEW As Object
        Dim DRstr, Csdate, Chdate, CMultiDate, CMultiCno, CMulti, CMulticid, CMultiudfdate, CMultiacc, CMultitag, CDMC, mLev, mMNo As Object
        Dim mSort, mCol, mStr, mNoStr, mItem(), sort01, sort02, BcsNo, MNv, bstr1, bstr2, cpc, cnc, chc, chs, rhd As Object
        Dim loop1, loop2, loop3, rs34, rs36, cst As Object
        Dim rs88, Date13 As Object
        Dim sno1, cpc1, cid1, mbsno1, mbtype1, rs_nar As Object
        Dim mm As Object
        Dim mmm As Object
        Dim rs99, rs999, vkm As Object
        Dim mn1, qn1, xno1 As Object
        Dim NM5 As Object
        Dim sk_ob As New clsPmsErrorLog
        Dim cnp As New ADODB.Connection 'creating connection object
        Dim cnp1 As New ADODB.Connection
        Dim cnp2 As New ADODB.Connection
        cnp1.Open(constring)
        Dim rs, rs1, rs8, rs9, rs3, rs7 As New Recordset
        Dim cnt As Integer
        Dim d01, d02 As Object
        Dim YearFrom, UYearFrom As Date
        Dim yearuntill As Date
        Dim td04, td05, td06, td07, bstbno As Object
        Dim td01, td02, td03 As Object
        Dim m01, m02 As Date
        Dim vno As Object
        Dim ll, total3, total4, ac1, gtot, grand1, grand2 As Object
        Dim d_type As Object
        Dim ss11, ss3, kp, UDt As Object
        Dim sLoc, lLoc, cLoc, strMSH, sdWidth As Object
        Dim VFlg, c2, total As Object
        Dim ty As String
        Dim intmn, intmx, mn, mx As Integer
        Dim mvarCount, mvarNarType2 As Object
        Dim Mvar As String


        Dim cnc1 As String
        Dim cnt1, rscount1, rscount4, k1 As Object
        Dim j1, t1, oldrs1, count1 As Object
        Dim VoType As Integer, VoNo As String, VSign As Integer, b1a As Object
        Dim LRS As String
        Dim BankStr As Object
        Dim L As Integer


        Dim UseDateUnv As Object

        Dim pacording As Object
        ' Slot 0 holds the current database's name and the slots from 1 on hold the ticked
        ' companies, in the same order as comp. The array grows when more are ticked.
        Dim MD1(8) As String

        ' cdt1, cdt2 and h_cdt1 are declared outside this method, so the chosen range stays
        ' visible to other members of the class.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rsCompany As New ADODB.Recordset
            SQuery = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(SQuery, cnp1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' An unset Date argument prints as "12:00:00 AM", so this test catches a range the
            ' caller never filled in as well as values that are not dates.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompany.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()
            ' A dialog return of 5 ends the report before anything is shown, and cnp1 must be
            ' closed here because it was opened above.
            If Sk_CallDateDialog(constring, 0) = 5 Then cnp1.Close() : Exit Function

        Else

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cnp1.Close() : Exit Function

            End If

        End If

        ' Both values are recomputed per company inside the main loop below, so these values are
        ' only used if no company block runs.
        d01 = Format(cdt1, "MM/dd/yyyy")
        d02 = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2

        s1 = "SELECT cname,sno,dbname from CompanySub order by cname"
        TempStr1 = "1,1,1"
        WF12 = "3700,1000,2000"

        LF12 = "COMPANY NAME,CODE,FILE"

        ' The first dialog lists CompanySub rows with name, code and file columns, and the user
        ' ticks the companies to add.
        Call Sk_LoadCusparty(s1, 0, LF12, WF12, TempStr1, 1, cnp1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        With Sk_FrmCusparty
            ' When the user rejects the dialog, the report stops with nothing loaded.
            If .cbCheckReject.Checked = True Then
                cnp1.Close()
                Exit Function
            End If
        End With


        SQuery = "select name from company"
        rs3.Open(SQuery, cnp1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        TStr = ""
        ' The value is treated as a file path, and only the last path segment before its first dot
        ' is kept. For example, a value of C:\data\shop.accdb gives shop.
        TStr = cnp1.Properties.Item(7).Value
        Sk_split = Split(TStr, "\")
        WF12 = Sk_split(Sk_split.Length - 1)
        Sk_split = Split(WF12, ".")

        ' The current database's own company name always starts the list, so comp(0) pairs with
        ' MD1(0).
        TempStr1 = "'" & rs3.Fields.Item("name").Value & "'"
        MD1(noofcompany) = Sk_split(0)
        noofcompany = noofcompany + 1
        With Sk_FrmCusparty
            For j = 1 To .MSHFlexGrid1.Rows - 1
                If .MSHFlexGrid1.get_TextMatrix(j, 1) = 1 Then
                    If TempStr1 = "" Then
                        TempStr1 = "'" & .MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
                    Else
                        TempStr1 = TempStr1 & ",'" & .MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
                    End If
                    ' MD1 starts with nine slots. For example, ticking nine companies makes
                    ' noofcompany reach 9 on the ninth, so MD1 is grown by one before it is
                    ' written.
                    If noofcompany > UBound(MD1) Then ReDim Preserve MD1(noofcompany)
                    MD1(noofcompany) = .MSHFlexGrid1.get_TextMatrix(j, 4)
                    noofcompany = noofcompany + 1
                End If
            Next j
        End With

        If TempStr1 = "" Then cnp1.Close() : Exit Function
        cnp1.Execute("delete * from temp333")

        ' comp holds the quoted names with their quotes kept, which are removed only when a name
        ' is written to the grid.
        comp = Split(TempStr1, ",")
        p = 0

        ' The temp333 table lives in the current database and is cleared above, so after this loop
        ' it holds the account-type-20 parties of every selected company. Each party row is tagged
        ' with the file name it came from.
        For ss = 0 To noofcompany - 1
            s = MD1(ss)
            If IsDBNull(s) = False Then
                ss1 = s
            Else
                ss1 = ""
            End If

            ' A file name that already starts with a backslash is joined without adding one. For
            ' example, WArea1 of C:\w with either shop or \shop gives C:\w\shop.accdb.
            If Left(CStr(ss1), 1) = "\" Then
                y1 = WArea1 & ss1 & ".accdb"
            Else
                y1 = WArea1 & "\" & ss1 & ".accdb"
            End If

            ConstrMaster = Sk_GetConStrR(y1, D_pwd)
            If cnp.State = 1 Then cnp.Close()
            cnp.Open(ConstrMaster, , , )

            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs.Open("SELECT party.pname,party.pcode FROM party  WHERE party.accounttype=20 ORDER BY party.pname", cnp, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            If rs.RecordCount > 0 Then
                Do While Not rs.EOF
                    ' The command is parameterised, so party names with quotes insert without
                    ' altering the SQL text.
                    Temp = "insert into temp333(dstring1,dinteger1,packing)values(?,?,?)"
                    Dim cmdTemp As New ADODB.Command
                    cmdTemp.ActiveConnection = cnp1
                    cmdTemp.CommandText = Temp
                    cmdTemp.Parameters.Append(cmdTemp.CreateParameter("pname", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, rs.Fields("pname").Value))
                    cmdTemp.Parameters.Append(cmdTemp.CreateParameter("pcode", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, , rs.Fields("pcode").Value))
                    cmdTemp.Parameters.Append(cmdTemp.CreateParameter("packing", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, s))
                    cmdTemp.Execute()
                    rs.MoveNext()
                Loop
            End If
            s1 = "SELECT distinct dstring1 as pname,dinteger1 as pcode,packing from temp333 where  dstring1 <> '' order by dstring1 "

        Next ss


        ' The parameter table supplies the local and central tax names used as column headers.
        rs7.Open("select * from parameter", cnp1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        QS1 = "|SL|Inv Date,Rec Date"
        QS2 = "Pur Val,|SL|Net Pur,On Amt"

        ' The second dialog asks for the date basis in its first grid and the amount measure in
        ' its second grid.
        Call Sk_LoadCusparty(QS1, 1, "Select:", 2500, "1", 2, cnp1, 0, "Having Gross Greater && Equal To", "", QS2, 1, "Select:", 2500, "1", 2, cnp1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        With Sk_FrmCusparty
            If .cbCheckReject.Checked = True Then
                rs7.Close()
                cnp1.Close()
                Exit Function
            End If
            ' Text1 is set to 0 just before it is read, so MulchkStr is always 0 when passed on.
            .Text1.Text = 0
            MulchkStr = Val(.Text1.Text)
            ' At least one date basis must be ticked. If both rows are ticked, row 1 takes
            ' precedence and gives sdate.
            If .MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And .MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                MsgBox("No Selection")
                rs7.Close()
                cnp1.Close()
                Exit Function
            End If

            If .MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                mvarNarType2 = "sdate"
            Else
                mvarNarType2 = "Invdate"
            End If

            ' The measure defaults to 3, and the first ticked row of the three decides. It later
            ' picks the prefix of each supplier's combined header.
            mvarCount = 3
            If .MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                mvarCount = 1
            ElseIf .MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                mvarCount = 2
            ElseIf .MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then
                mvarCount = 3

            End If
        End With

        If MulchkStr1 = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "Purchase Register (Supplier Wise)"
        myform.Label3.text = "Purchase  Register (Supplier Wise) From : " & Format(cdt1, "dd/MM/yy") & " To:" & Format(cdt2, "dd/MM/yy") & " As On:" & Format(Today, "dd/MM/yy")

        ' m is five times the number of account-type-20 parties in the current database, which is
        ' one group of five columns per supplier.
        rs8.Open("select count(*) as qq from party where accounttype=20", cnp1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        m = rs8.Fields.Item("qq").Value * 5
        mm = m + 23
        ReDim mMNo(m + 8)
        ReDim mLev(mm)

        If rs8.State = 1 Then rs8.Close()
        rs8.Open("select party.* from party where accounttype=20 order by pcode", cnp1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rs8.RecordCount > 0 Then
            rs8.MoveFirst()
        End If
        ' The headers are 11 fixed columns, five per supplier and 9 closing columns, so k ends at
        ' m plus 20. For example, 3 suppliers give m of 15, k of 35 and mLev's upper bound of 38.
        k = 1

        mLev(k) = "Name"
        k = k + 1
        mLev(k) = "Address1"
        k = k + 1
        mLev(k) = "Address2"
        k = k + 1
        mLev(k) = "City"
        k = k + 1
        mLev(k) = "DL No"
        k = k + 1
        mLev(k) = rs7.Fields.Item("LocalTaxName").Value
        k = k + 1
        mLev(k) = rs7.Fields.Item("CentralTaxName").Value
        k = k + 1
        mLev(k) = "Purchase"


        k = k + 1
        mLev(k) = "Exs & Ot"
        k = k + 1
        mLev(k) = "Disc"
        k = k + 1
        mLev(k) = "Free Val"
        ' Suppliers come from the current database only, ordered by pcode, so these column groups
        ' follow that order and not the other companies' party lists.
        If rs8.RecordCount > 0 Then
            rs8.MoveFirst()
            Do While rs8.EOF = False
                k = k + 1
                mLev(k) = "Pur Val"
                k = k + 1
                mLev(k) = "Net Pur"
                k = k + 1
                mLev(k) = "On Amt"
                k = k + 1
                mLev(k) = rs8.Fields.Item("pname").Value

                k = k + 1
                If mvarCount = 1 Then
                    mLev(k) = "Pur Val +" + rs8.Fields.Item("pname").Value
                ElseIf mvarCount = 2 Then
                    mLev(k) = "Net Pur +" + rs8.Fields.Item("pname").Value
                Else
                    mLev(k) = "On Amt +" + rs8.Fields.Item("pname").Value
                End If
                rs8.MoveNext()
            Loop
        End If

        k = k + 1
        mLev(k) = "Cash Disc"
        k = k + 1
        mLev(k) = "Freight"
        k = k + 1
        mLev(k) = "Other Adj"
        k = k + 1
        mLev(k) = "Round Off"
        k = k + 1
        mLev(k) = "Gross Amt"

        k = k + 1
        mLev(k) = "On Amt(T)"
        k = k + 1
        mLev(k) = "Tax(T)"
        k = k + 1
        mLev(k) = "On Amt+Tax"

        k = k + 1
        mLev(k) = "No of Bills"
        k = k + 1
        mLev(k) = "Product Code"

        myform.MSHFlexGrid1.Rows = 4
        ' The column count equals the number of headers, because mLev is filled from index 1 and
        ' header q goes to column q.
        myform.MSHFlexGrid1.set_Cols(k)
        myform.MSHFlexGrid1.FixedCols = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        ' Every column from 9 up to the one before Product Code gets the same width and alignment
        ' as columns 7 and 8. The last column is set apart just below.
        For i = 9 To k - 2
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(i, 7)
        Next i
        myform.MSHFlexGrid1.set_ColWidth(k - 1, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(k - 1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k - 1, 1)

        ' mLev(1) lands in column 0, so each header shifts left by one against its mLev index.
        For q = 0 To k - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, q, mLev(q + 1))
        Next q

        L = 2

        ' ss2 starts unset and is raised once per pass, so it walks MD1 and comp in step with j.
        For j = 0 To noofcompany - 1

            s = MD1(ss2)
            If IsDBNull(s) = False Then
                ss1 = s
            Else
                ss1 = ""
            End If

            If Left(CStr(ss1), 1) = "\" Then
                y1 = WArea1 & ss1 & ".accdb"
            Else
                y1 = WArea1 & "\" & ss1 & ".accdb"
            End If

            ConstrMaster = Sk_GetConStrR(y1, D_pwd)
            If cnp2.State = 1 Then cnp2.Close()
            cnp2.Open(ConstrMaster, , , )
            SQuery = "select yearfrom,yearto from company"

            If rs3.State <> 0 Then rs3.Close()
            rs3.Open(SQuery, cnp2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            YearFrom = Nothing
            yearuntill = Nothing
            ' A company table without rows leaves both years unset, which makes the derived dates
            ' fall in year 1.
            If rs3.RecordCount > 0 Then
                YearFrom = rs3.Fields("yearfrom").Value
                yearuntill = rs3.Fields("yearto").Value
            End If

            If cnp2.State = 1 Then cnp2.Close()
            If rs3.State <> 0 Then rs3.Close()

            td04 = Format(cdt1, "MM")
            td05 = Format(cdt1, "dd")
            td06 = Format(YearFrom, "yyyy")
            td01 = Format(cdt2, "MM")
            td02 = Format(cdt2, "dd")
            td03 = Format(yearuntill, "yyyy")
            ' The month and day come from the chosen range, but the year comes from this company's
            ' own year. For example, a range starting on day 1 of month 4 becomes day 1 of month 4
            ' in yearfrom's year.
            m01 = DateSerial(td06, td04, td05)
            d01 = Format(m01, "MM/dd/yyyy")
            m02 = DateSerial(td03, td01, td02)
            d02 = Format(m02, "MM/dd/yyyy")
            td07 = Format(YearFrom, "MMM yy") & "-" & Format(yearuntill, "MMM yy")

            ' A bold yellow row with the company name, quotes removed, opens each company's block.
            ' L then moves past it.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.Row = L
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(L, 0, Replace(comp(ss2), "'", ""))
            L = L + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            ' DispStack is a local copy, so the new count reaches the caller only through the
            ' returned retval11. Each record repeats the arguments of the call below under a tag
            ' string.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "MULTIHEAD->PURCHASE REGISTER(SUPPLIER) |PMS|" & 7
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = ConstrMaster
            DispRecord(DispStack, 3) = CStr(m)
            DispRecord(DispStack, 4) = CStr(L)
            DispRecord(DispStack, 5) = CStr(d01)
            DispRecord(DispStack, 6) = CStr(d02)
            DispRecord(DispStack, 7) = CStr(cdt1)
            DispRecord(DispStack, 8) = CStr(cdt2)
            DispRecord(DispStack, 9) = CStr(MulchkStr)
            DispRecord(DispStack, 10) = CStr(mvarCount)
            DispRecord(DispStack, 11) = CStr(mvarNarType2)

            ' The called method writes this company's rows from row L onward and returns the row
            ' after its last one. The grid is cut to that size.
            L = MR_PurchaseRegisterParty(myform, ConstrMaster, m, L, d01, d02, cdt1, cdt2, MulchkStr, mvarCount, mvarNarType2, LoginOperator)
            myform.MSHFlexGrid1.Rows = L
            L = L + 1

            ' Setting Rows from L after increasing it leaves exactly one empty row between company
            ' blocks.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Rows = L
            ss2 = ss2 + 1
        Next j
        If cnp.State = 1 Then cnp.Close()
        If rs7.State = 1 Then rs7.Close()
        If rs8.State = 1 Then rs8.Close()
        If cnp1.State = 1 Then cnp1.Close()

        ' The caller receives the stack count under key 1 and the display records under key 2.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
