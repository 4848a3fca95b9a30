' Collects the settings for a company-wise or group-wise commission report, then hands them to
' SK_SalesCoMMissionCompGroupWise_U16_12092020 to build it. It opens an ADO connection and settles
' the date range. It then drives the shared SK_FrmCusparty selection form three times: first for
' report options, then for the salesman or party, customer and group lists, then for the bills.
' After each round it reads the form's grids back and turns the checked rows into SQL IN lists.
' The method reads and writes cdt1, cdt2 and retval11, which are declared outside it. Every early
' Exit Function returns Nothing and still passes through Finally, which closes the connection.
Partial Public Class EvneVex

    Public Function SK_SalesCoMMissionCompGroupWise_MAIN_U16_12092020(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        Dim cnt1 As Integer

        Dim Resp As Object
        Dim Err1 As New clsPmsErrorLog
        Dim CRs As New ADODB.Connection
        CRs.Open(constring)
        Try
        ' The output form is late-bound through Object, so these grid and label members are
        ' resolved at run time; clearing them first keeps an abandoned run from showing stale
        ' figures.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        ' cdt1 and cdt2 are declared outside this method, so other methods may see or replace the
        ' working date range held here.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim cdrtxt As String
        Dim cb As System.DateTime
        Dim cs As String
        Dim cs1 As String
        Dim cs2 As String
        Dim cs3 As String
        Dim SQ6 As String
        Dim SQ7 As String
        Dim Str_Auto As String
        Dim [Ctype] As String
        Dim Ctype3 As String
        Dim sq10 As String
        Dim sq11 As String
        Dim Cformula As String
        Dim Cfield1 As String
        Dim Cfield2 As String
        Dim Cfield3 As String
        Dim Cfield4 As String
        Dim Cheading As String
        Dim Cheading4 As String
        Dim ctypeValue As String
        Dim ctypeValue4 As String
        Dim Sq2 As String
        Dim Dup1 As String
        Dim Dup2 As String
        Dim Dup3 As String
        Dim ReportTypeInt As Integer
        Dim AmountTypeInt As Integer
        Dim SalesmanHead As String
        Dim AmountType As Integer
        Dim CommPer As Double
        Dim PartyName As String
        Dim query3 As String
        Dim Cal As String
        Dim UseRefbyFor As Integer
        Dim Dt2 As String
        Dim PartyNoStr As String
        Dim cDelByORnull As String
        Dim SalespersonS As String
        Dim SalesmanNo As String
        Dim CommHead As String
        Dim LegendWiseReportYes As Integer

        ' Unless the caller asks for the universal report dates, the company's financial year is
        ' read so it can stand in for missing dates.
        If Not (UseReportDateUniv = True) Then
            Dim RSa As New ADODB.Recordset
            Sq2 = "SELECT yearfrom, yearto,prefix From company"
            RSa.Open(Sq2, CRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A Date holding only the midnight time is treated as no date given; if either bound
            ' is missing, both bounds are taken from the company's yearfrom and yearto.
            If Not (IsDate(cdt1)) Or cdt1 = CDate("12:00:00 AM") Or Not (IsDate(cdt2)) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = RSa.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RSa.Fields("yearto").Value
                cdt1.AddDays(+1)
                cb = RSa.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RSa.Close()
            ' A return of 5 from the date dialog ends the report before any selection form is
            ' shown.
            If SK_CallDateDialog(constring, 0) = 5 Then Exit Function
        Else
            ' With universal dates, the dialog is only shown when a bound is missing, so supplied
            ' dates pass straight through.
            If Not (IsDate(cdt1)) Or cdt1 = CDate("12:00:00 AM") Or Not (IsDate(cdt2)) Or cdt2 = CDate("12:00:00 AM") Then
                If SK_CallDateDialog(constring, 0) = 5 Then Exit Function
            End If
        End If

        ' The bounds are fixed to MM/dd/yyyy text because every query below embeds them as
        ' Access-style #date# literals.
        cdrtxt = Format(cdt1, "MM/dd/yyyy")
        Dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim RsCallDate As New ADODB.Recordset
        Dim RsCallDate1 As New ADODB.Recordset
        Dim RsCallDate2 As New ADODB.Recordset
        Dim Flag As Boolean = False
        Dim SalePerson As Integer = 0

        ' These strings configure the four option grids of the first dialog. Each pipe-prefixed
        ' comma list supplies the rows, which are read back below by row 1 and row 2: invoice
        ' type, company or group, salesman or party commission, and on sale or on collection.
        cs = "|SL|SALE, TRANSFEROUT"
        SQ6 = "SELECT TYPE"
        SQ7 = "3000"
        Str_Auto = "1"
        Cformula = "|SL|COMPANY WISE, GROUP WISE"
        sq10 = "SELECT TYPE"
        sq11 = "3000"
        [Ctype] = "1"
        Cfield3 = "|SL|SALESMAN COMMISSION, PARTY COMMISSION"
        Cheading = "SELECT TYPE"
        ctypeValue = "3000"
        Cfield1 = "1"
        Cfield4 = "|SL|ON SALE, ON COLLECTION"
        Cheading4 = "SELECT TYPE"
        ctypeValue4 = "3000"
        Cfield1 = "1"
        cs2 = "Select Invoice Type Report "

        ' The first dialog also shows a free-text box labelled for the commission percent on the
        ' sale total; its value is read from Text1 below.
        Sk_LoadCusparty(cs, 1, SQ6, SQ7, Str_Auto, 1, CRs, 0, "COMM % ON SALE TOTAL", "", Cformula, 1, Cfield2, sq11, [Ctype], 2, CRs, Cfield3, 1, Cheading, ctypeValue, Ctype3, 2, CRs, Cfield4, 1, Cheading4, ctypeValue4, Cfield1, 2, CRs, "", 0, 0, 0, 0, 0, 0, 0, False, cs2, "", "", False)

        ' The reject checkbox is how the shared form reports a cancel; each dialog round checks it
        ' before reading any grid.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        ' Ticking both invoice types or neither gives type 3, meaning sales and transfer-outs
        ' together. For example, row 1 = 1 and row 2 = 0 gives 1, sales only, and row 1 = 0 with
        ' row 2 = 1 gives 2, transfer-outs only.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            ReportTypeInt = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            ReportTypeInt = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            ReportTypeInt = 2
        End If

        ' If neither company-wise nor group-wise is ticked, AmountTypeInt stays 0 and SalesmanHead
        ' stays Nothing, and both are passed on that way.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            AmountTypeInt = 1
            SalesmanHead = "COMPANY WISE "
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            AmountTypeInt = 2
            SalesmanHead = "GROUP WISE "
        End If

        ' Only these two headings can be set here, so CommHead decides between the
        ' salesperson-joined and the customer-joined queries later on.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            CommHead = "SALESMAN COMMISSION"
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            CommHead = "PARTY COMMISSION"
        End If

        ' Row 1 (on sale) maps to 0 and row 2 (on collection) maps to 1, the flag passed on as
        ' LegendWiseReportYes.
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            LegendWiseReportYes = 0
        ElseIf SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
            LegendWiseReportYes = 1
        End If

        ' Val takes the leading number of the text, so an empty or non-numeric entry gives 0.
        CommPer = Val(SK_FrmCusparty.Text1.Text)

        ' The company-wise layout uses a short party code (prefby) as the column name, so it first
        ' makes sure customers have one.
        If (AmountTypeInt = 1) Then

            ' InReportUseRefbyForCompany in Internalpara records whether prefby has already been
            ' adopted; TRes2 stays 0 when the row is absent.
            Sq2 = "SELECT FieldValue1 FROM Internalpara where FieldName1='InReportUseRefbyForCompany'"
            RsCallDate = Nothing
            RsCallDate = New ADODB.Recordset
            RsCallDate.Open(Sq2, CRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            Dim TRes2 As Object = 0
            Dim TRes3 As Object = 0

            If Not RsCallDate.EOF Then
                If RsCallDate.RecordCount > 0 Then
                    TRes2 = RsCallDate.Fields("FieldValue1").Value
                End If
            End If

            ' When the flag is not yet set but some customer (accounttype 2) already has a prefby,
            ' the flag is set without asking. Every customer still lacking one is then given the
            ' first six characters of its name.
            If TRes2 = 0 Then
                Sq2 = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                RsCallDate = Nothing
                RsCallDate = New ADODB.Recordset
                RsCallDate.Open(Sq2, CRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not RsCallDate.EOF Then
                    If RsCallDate.RecordCount > 0 Then
                        TRes3 = 1
                        Sq2 = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                        RsCallDate1 = Nothing
                        RsCallDate1 = New ADODB.Recordset
                        ' Opening a Recordset on an UPDATE statement simply executes it against
                        ' the connection; no rows come back.
                        RsCallDate1.Open(Sq2, CRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                        Sq2 = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                        RsCallDate2 = Nothing
                        RsCallDate2 = New ADODB.Recordset
                        RsCallDate2.Open(Sq2, CRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        Flag = True

                    End If
                End If
            End If

            ' If no customer has a prefby yet, the user is asked before the codes are filled in.
            ' Declining leaves Flag False, and the report is built without the company codes.
            If (TRes3 = 0 And TRes2 = 0) Then
                Resp = ""
                Resp = "In this report we will use company name as column name." + vbCrLf + "As usual company name length may exceed 10 characters." + vbCrLf + "Here we will use Ref By or Pcode from account master" + vbCrLf + "as company name. Kindly Confirm to put first six" + vbCrLf + "characters of company name in Ref By automatically."
                Dim ans1 As DialogResult = MessageBox.Show(Resp, "Company Wise Salesman Commission", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                If ans1 = DialogResult.Yes Then
                    Sq2 = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                    RsCallDate1 = Nothing
                    RsCallDate1 = New ADODB.Recordset
                    RsCallDate1.Open(Sq2, CRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    Sq2 = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                    RsCallDate2 = Nothing
                    RsCallDate2 = New ADODB.Recordset
                    RsCallDate2.Open(Sq2, CRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    Flag = True
                End If
            End If

            ' A flag already set in the table also means the codes are in place, so Flag is True
            ' for later steps.
            If TRes2 = 1 Then
                Flag = True
            End If

        End If

        ' Only the first parameter row matters; its salespersonshow value picks where the
        ' salesperson is stored.
        Sq2 = "SELECT parameter.* FROM parameter"
        RsCallDate = Nothing
        RsCallDate = New ADODB.Recordset
        RsCallDate.Open(Sq2, CRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If RsCallDate.RecordCount > 0 Then
            RsCallDate.MoveFirst()
        End If

        SalePerson = RsCallDate.Fields("salespersonshow").Value

        If Not IsNothing(RsCallDate) Then
            If RsCallDate.State = ADODB.ObjectStateEnum.adStateOpen Then
                RsCallDate.Close()
            End If
            RsCallDate = Nothing
        End If

        If CommHead = "SALESMAN COMMISSION" Then
            ' When salespersonshow is 2, the salesperson is taken from each detail line
            ' (SaleDETAIL, TransferoutDETAIL). Otherwise it is taken from the invoice header.
            If SalePerson = 2 Then
                ' Sq2 lists names from sales whose customer code evaluates to zero, with no date
                ' filter; cs and Cformula list names from sales and transfer-outs within the
                ' range.
                Sq2 = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"
                cs = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"
                Cformula = "Select Distinct Party.Pname As Name,PARTY.PCODE From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"
            Else
                Sq2 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                cs = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"
                Cformula = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"
            End If

        ElseIf CommHead = "REFBY COMMISSION" Then
            Sq2 = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
            cs = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"
            Cformula = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"
        ElseIf CommHead = "PARTY COMMISSION" Then
            Sq2 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
            cs = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"
            Cformula = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"

        End If

        ' Cfield3, Cfield4 and Dup1 are the matching customer lists, used to fill the second grid
        ' of the next dialog.
        Cfield3 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
        Cfield4 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"
        Dup1 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cdrtxt & "# And #" & Dt2 & "#"
        ' The UNION pairs follow the invoice type. For example, type 1 joins the zero-code sale
        ' names with the dated sale names, while type 3 joins dated sales with dated transfer-outs
        ' and leaves out the zero-code set.
        If ReportTypeInt = 1 Then
            cs1 = Sq2 & " UNION " & cs & " Order By Name"
            cs3 = Cfield3 & " UNION " & Cfield4 & " Order By Name"
        ElseIf ReportTypeInt = 2 Then
            cs1 = Sq2 & " UNION " & Cformula & " Order By Name"
            cs3 = Cfield3 & " UNION " & Dup1 & " Order By Name"
        ElseIf ReportTypeInt = 3 Then
            cs1 = cs & " UNION " & Cformula & " Order By Name"
            cs3 = Cfield4 & " UNION " & Dup1 & " Order By Name"
        End If

        ' The same form is reused, so the option grids from the first round are wiped before it is
        ' filled with name lists.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        SQ6 = "SELECT SALESMAN,CODE"
        sq10 = "SELECT PARTY,CODE"

        ' Only account groups that appear in the CoMMission table are offered, so a group without
        ' commission rows cannot be picked.
        Cfield4 = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        Cheading4 = "SELECT GROUP,GROUP NO"
        ctypeValue4 = "3000,1000"
        Cfield1 = "1,1"
        cs2 = "Select SalesMan Party Wise Report"
        ' The text box in this round is labelled as a TDS deduction percent; its value is later
        ' read into SalesmanNo.
        Sk_LoadCusparty(cs1, 0, SQ6, "3000,1000", "1,1", 1, CRs, 0, "TDS DEDUCTION %", "", cs3, 0, Cfield2, "3000,1000", "1,1", 1, CRs, Cfield4, 0, Cheading4, ctypeValue4, Cfield1, 1, CRs, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cs2, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function

        Dim I As Integer = 0
        Dim CountPR As Integer = 0

        ' A grid holding only its header row has nothing to choose, so the report stops there.
        If (SK_FrmCusparty.MSHFlexGrid1.Rows = 1) Then Exit Function
        ' Column 1 holds the tick, column 2 the name and column 3 the code. Names are quoted with
        ' embedded apostrophes doubled for SQL, while codes are joined unquoted. For example,
        ' ticking only a row named O'Neil with code 12 gives PartyNoStr = 'O''Neil' and
        ' SalespersonS = 12.
        For cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 1) = 1 Then
                If PartyNoStr = "" Then
                    PartyNoStr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 2), "'", "''") & "'"
                Else
                    PartyNoStr = PartyNoStr & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 2), "'", "''") & "'"
                End If
                If SalespersonS = "" Then
                    SalespersonS = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 3)
                Else
                    SalespersonS = SalespersonS & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 3)
                End If
                CountPR = CountPR + 1
                I = I + 1
            End If
        Next
        ' If nothing is ticked, every row is taken, so an empty selection means all entries.
        If I = 0 Then
            For cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If PartyNoStr = "" Then
                    PartyNoStr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 2), "'", "''") & "'"
                Else
                    PartyNoStr = PartyNoStr & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 2), "'", "''") & "'"
                End If
                If SalespersonS = "" Then
                    SalespersonS = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 3)
                Else
                    SalespersonS = SalespersonS & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 3)
                End If
                CountPR = CountPR + 1
            Next
        End If
        I = 0
        ' Grid 2 holds customers; their quoted names in Dup2 filter party.pNAME in the bill
        ' queries.
        If (SK_FrmCusparty.MSHFlexGrid2.Rows = 1) Then Exit Function
        For cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt1, 1) = 1 Then
                If Dup2 = "" Then
                    Dup2 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt1, 2), "'", "''") & "'"
                Else
                    Dup2 = Dup2 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt1, 2), "'", "''") & "'"
                End If
                CountPR = CountPR + 1
                I = I + 1
            End If
        Next
        If I = 0 Then
            For cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Dup2 = "" Then
                    Dup2 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt1, 2), "'", "''") & "'"
                Else
                    Dup2 = Dup2 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt1, 2), "'", "''") & "'"
                End If
                CountPR = CountPR + 1
            Next
        End If
        I = 0
        ' Grid 3 holds the commission groups; their unquoted numbers in Dup3 are only passed on to
        ' the report builder.
        If (SK_FrmCusparty.MSHFlexGrid3.Rows = 1) Then Exit Function
        For cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt1, 1) = 1 Then
                If Dup3 = "" Then
                    Dup3 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt1, 3)
                Else
                    Dup3 = Dup3 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt1, 3)
                End If
                CountPR = CountPR + 1
                I = I + 1
            End If
        Next
        If I = 0 Then
            For cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If Dup3 = "" Then
                    Dup3 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt1, 3)
                Else
                    Dup3 = Dup3 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt1, 3)
                End If
                CountPR = CountPR + 1
            Next
        End If

        ' PartyNoStr can only be empty here if grid 1 yielded no names, and the report stops in
        ' that case.
        If (PartyNoStr = "") Then Exit Function
        ' Val returns a number that is stored in a String variable, so SalesmanNo carries the
        ' percent text from the second dialog, for example "2" for an entry of 2.
        SalesmanNo = Val(SK_FrmCusparty.Text1.Text)
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        ' The bill list is built from the chosen customers and date range. Salesperson commission
        ' filters on the salesperson number, at line or header level as set by salespersonshow;
        ' party commission filters on the invoice's own customer code.
        If CommHead = "SALESMAN COMMISSION" Then
            If SalePerson = 2 Then
                If ReportTypeInt = 1 Then
                    Sq2 = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND SALE.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND saleDETAIL.salespersonNO IN (" & SalespersonS & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                ElseIf (ReportTypeInt = 2) Then
                    Sq2 = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND TRANSFEROUT.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SalespersonS & ") ORDER BY TRANSFEROUT.CSNO,TRANSFEROUT.INVNO"
                Else
                    ' In the combined form, sales are tagged 'A' and transfer-outs 'B', so
                    ' ordering by type lists all sales first, then series, counter-sale number and
                    ' invoice number.
                    Sq2 = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND SALE.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND saleDETAIL.salespersonNO IN (" & SalespersonS & ")  ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND TRANSFEROUT.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SalespersonS & ")) ORDER BY type,seriesname,CSNO,INVNO"
                End If
            Else
                If (ReportTypeInt = 1) Then
                    ' Blank or missing series names sort as 'A', which places unnamed series among
                    ' those starting with A.
                    Sq2 = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND SALE.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND sale.salespersonNO IN (" & SalespersonS & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                ElseIf (ReportTypeInt = 2) Then
                    Sq2 = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND TRANSFEROUT.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND TRANSFEROUT.salespersonNO IN (" & SalespersonS & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                Else
                    Sq2 = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND SALE.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND sale.salespersonNO IN (" & SalespersonS & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND TRANSFEROUT.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND TRANSFEROUT.salespersonNO IN (" & SalespersonS & ")) ORDER BY type,seriesname,CSNO,INVNO"
                End If
            End If
        Else
            If (ReportTypeInt = 1) Then
                Sq2 = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND SALE.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND sale.PCODE IN (" & SalespersonS & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,INVNO"
            ElseIf (ReportTypeInt = 2) Then
                Sq2 = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND TRANSFEROUT.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND TRANSFEROUT.PCODE IN (" & SalespersonS & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
            Else
                Sq2 = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND SALE.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND sale.PCODE IN (" & SalespersonS & ")  ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,TRANSFEROUT.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & Dup2 & ") AND TRANSFEROUT.INVDATE between # " & cdrtxt & "# and # " & Dt2 & "# AND TRANSFEROUT.PCODE IN (" & SalespersonS & ")) ORDER BY type,seriesname,CSNO,INVNO"
            End If
        End If

        cs2 = "Select Bill Wise Report"
        ' The third round offers only the bill numbers, and most option slots are left empty or
        ' Nothing.
        SK_LoadCusparty(Sq2, 0, "SELECT BILL NO", "3000", "1", 1, CRs, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cs2, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function

        I = 0
        ' The bill grid uses the same tick-or-all rule. Invoice numbers from column 2 are quoted
        ' into cDelByORnull.
        If (SK_FrmCusparty.MSHFlexGrid1.Rows = 1) Then Exit Function
        For cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 1) = 1 Then
                If cDelByORnull = "" Then
                    cDelByORnull = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 2), "'", "''") & "'"
                Else
                    cDelByORnull = cDelByORnull & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 2), "'", "''") & "'"
                End If
                CountPR = CountPR + 1
                I = I + 1
            End If
        Next
        If I = 0 Then
            For cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cDelByORnull = "" Then
                    cDelByORnull = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 2), "'", "''") & "'"
                Else
                    cDelByORnull = cDelByORnull & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt1, 2), "'", "''") & "'"
                End If
                CountPR = CountPR + 1

            Next
        End If
        ' The shared form is closed only after all three rounds have been read, because every grid
        ' value above is taken from it.
        SK_FrmCusparty.Close()

        '------------------------------------------------Stack-------------------------------------------------------

        DispStack = DispStack + 1
        ' Each run pushes one row onto DispRecord so the report can be rebuilt later. Slot 0 is
        ' the tag "COMMISSION REPORT|PMS|5", and slots 1 to 19 hold the same values, in the same
        ' order, that are passed to the builder below.
        DispRecord(DispStack, 0) = "COMMISSION REPORT|PMS|" & 5
        ' DispRecord is an array, so these writes land in the caller's array even though it is
        ' passed ByVal; DispStack, an Integer, changes only locally and is handed back through
        ' retval11.
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdrtxt
        DispRecord(DispStack, 4) = Dt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(ReportTypeInt)
        DispRecord(DispStack, 8) = CStr(AmountTypeInt)
        DispRecord(DispStack, 9) = SalesmanHead
        DispRecord(DispStack, 10) = CommHead
        DispRecord(DispStack, 11) = CStr(CommPer)
        DispRecord(DispStack, 12) = PartyNoStr
        DispRecord(DispStack, 13) = Dup2
        DispRecord(DispStack, 14) = SalesmanNo
        DispRecord(DispStack, 15) = cDelByORnull
        DispRecord(DispStack, 16) = CStr(LegendWiseReportYes)
        DispRecord(DispStack, 17) = CStr(SalePerson)
        DispRecord(DispStack, 18) = Dup3
        DispRecord(DispStack, 19) = Flag

        ' All collected settings go to the report builder here; keep this argument order in step
        ' with the stack slots above.
        Call SK_SalesCoMMissionCompGroupWise_U16_12092020(myform, constring, cdrtxt, Dt2, cdt1, cdt2, ReportTypeInt, AmountTypeInt, SalesmanHead, CommHead, CommPer, PartyNoStr, Dup2, SalesmanNo, cDelByORnull, LegendWiseReportYes, SalePerson, Dup3, Flag, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        ' retval11 is cleared and refilled on every run, so it only ever holds this run's stack
        ' depth and record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' Closing here leaves the connection already closed when Finally runs, and its state check
        ' then skips a second close.
        CRs.Close()
        Return retval11
        Finally
            ' This runs on every exit from the Try block, including each early Exit Function, so
            ' no path leaves the connection open.
            If CRs.State = ADODB.ObjectStateEnum.adStateOpen Then CRs.Close()
        End Try

    End Function

End Class
