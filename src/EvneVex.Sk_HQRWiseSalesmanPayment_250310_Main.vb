' Builds a salesman bill-payment report over sales and transfer-out invoices by walking the user
' through picker dialogs and assembling Jet SQL strings from the choices. It settles the date
' range first. It then uses SK_FrmCusparty once to pick invoice types, salesmen, HQ districts and
' bill series, and a second time to pick either individual invoices (detail mode) or customers
' (total mode). The picks become quoted IN lists and LIKE prefixes that feed a final UNION query
' over money, moneydetail and adjustvalue. That query, the filter strings and the flags are pushed
' as a new row onto DispRecord and passed to Sk_HQRWiseSalesmanPayment_250310, and the stack count
' and array are returned through retval11.
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    Function Sk_HQRWiseSalesmanPayment_250310_Main(ByVal Myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next any failing statement, such as a query naming a missing column
        ' or a grid read out of range, is skipped and execution carries on with the next one, so
        ' later strings can be built from values an earlier failure left empty.
        On Error Resume Next
        Dim objErrLog As New clsPmsErrorLog()
        Dim objdb As New ADODB.Connection
        ' This one connection serves every query here, including the picker lists handed to
        ' Sk_LoadCusparty, and is closed just before the result is returned.
        objdb.Open(constring)
       
            ' Myform is late bound, so at run time it must expose mshflexgrid1 with rows and
            ' set_cols, Label3 and text.
            Myform.mshflexgrid1.rows = 0
            Myform.mshflexgrid1.set_cols(0)
            Myform.Label3.Text = ""
            Myform.text = ""
            Dim str1, str2, str3, str4, Prefix, Prefix1, Prefix2, USaleExcludeSign, USaleextWord, USaletowWord As String
            Dim Uverwrite, Ucheck1, Ucheck2, Ucheck3, gridno, month, year, inval, rptno As Integer
            Dim UOurCompanyId, UOurCompany, UAdd1, UAdd2, UCity, UState, UEstNo, Uphone, UEMail, USerTaxNo As String
            Dim UCstNo, UTinNo1, UTinNo2, UTinNoType1, Utemp(), UTrVat55Name As String
            Dim str, BnkName(), BillSeries() As String
            Dim billseries1, combos, Ccheck1 As Integer
            Dim UAuth, UAddress1, UAddress2, UCity1, UState1, UPin, UTelephone1, UEMail1 As String
            Dim objRecordSet As New ADODB.Recordset
            Ucheck1 = 0 : Ucheck2 = 0
           
            ' cdt1 and cdt2 are not declared in this function, so they outlive the call;
            ' everything below reads the date range from them, not from the parameters.
            cdt1 = cddt1
            cdt2 = cddt2

            ' When UseReportDateUniv is False, the company's yearfrom/yearto range fills in
            ' missing dates and the date dialog is always shown; otherwise the given range is kept
            ' and the dialog appears only if a date is missing.
            If UseReportDateUniv = False Then
                Dim mRecordSet As New ADODB.Recordset
                str1 = "SELECT yearfrom, yearto,prefix From company"
                mRecordSet.Open(str1, objdb, ADODB.CursorTypeEnum.adOpenStatic)

                ' A date counts as missing when it is not a date or equals the bare time 12:00:00
                ' AM, which is how an unset Date value compares; both ends fall back to the
                ' company range together even if only one was missing.
                If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                    cdt1 = mRecordSet.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = mRecordSet.Fields("yearto").Value
                    cdt1.AddDays(1)

                    cddt1 = mRecordSet.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                mRecordSet.Close()

                ' The range formatted below is read from cdt1 and cdt2 after this call; a return
                ' value of 5 ends the function with no result and nothing pushed onto DispRecord.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            Else
                If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then
                        Exit Function
                    End If
                End If
            End If

            Dim StartDate, EndDate As String
            ' Jet reads #...# date literals month first, hence the MM/dd/yyyy order for the text
            ' used in every WHERE clause below.
            StartDate = Format(cdt1, "MM/dd/yyyy")
            EndDate = Format(cdt2, "MM/dd/yyyy")
            cddt1 = cdt1
            cddt2 = cdt2

            Dim RsParameter As ADODB.Recordset
            Dim SRWord, TRWord As String
            RsParameter = Nothing
            RsParameter = New ADODB.Recordset
            ' Only the first row of Parameter is read; its SaleReportWord and ToutReportWord
            ' become SQL string literals that are prefixed to invoice numbers in the displayed
            ' queries.
            RsParameter.Open("Select * From Parameter", objdb, ADODB.CursorTypeEnum.adOpenStatic)

            ' The word is wrapped in quotes with inner apostrophes doubled and a hyphen appended,
            ' so a stored word ABC yields 'ABC-' and invoice 123 shows as ABC-123; a null word
            ' gives '' and the number appears bare.
            If Not IsDBNull(RsParameter.Fields("SaleReportWord").Value) Then
                SRWord = "'" & VB.Replace(RsParameter.Fields("SaleReportWord").Value, "'", "''") & "-'"
            Else
                SRWord = "''"
            End If
            If Not IsDBNull(RsParameter.Fields("ToutReportWord").Value) Then
                TRWord = "'" & VB.Replace(RsParameter.Fields("ToutReportWord").Value, "'", "''") & "-'"
            Else
                TRWord = "''"
            End If
            ' State 1 is the open state; the recordset is closed and released because both words
            ' have already been copied into strings.
            If Not IsNothing(RsParameter) Then
                If RsParameter.State = 1 Then
                    RsParameter.Close()
                End If

                RsParameter = Nothing
            End If
            Dim str11, str12, str13, str14, str15 As String
            Dim str16, str17, str18, xTable, HQR, BTYPE, Series, BType1, str19, strtitle As String
            Dim HeadingMain, HeadingMain1, HeadingMain2 As String
            Dim Head1, Head2, Head3 As String
            Dim Wd1, Wd2, Wd3 As String
            Dim Form1Width, Form2Width, Form3Width, Form4Width As String
            Dim InvType, InvType1, X As Integer
            Dim HQR1(), Series1 As String
            Dim HQR11, Series11, BType11, NBType1, NBType11 As String
            Dim Sdate, Edate As String
            Dim SaleBillWiseInvStr, TransBillWiseInvStr, SaleConString, TransConString, UnionConString As String
            Dim BillWiseInvNo, TransBillWiseInvNo As String
            Dim SaleInvStr, TransInvStr, BillWiseInvStr1, TransBillWiseInvStr1 As String
            Dim inv_no, inv_no1, SaleBillWiseInvNo, TransBillWiseInvNo1, Sflag As String
            Dim Field1, Field2, Field3 As String
            Dim FW1, FW2, FW3 As String
            Dim Alignment1, Alignment2, Alignment3 As String
            Dim Rptno1, Rptno2, Ccheck2, Ccheck3 As Integer
            Dim MTBillwisetot, MTBillwisetotTout As String
            Dim listSale(), ListTout() As String
            Dim listSaleSale, listToutTransfer As String
            Dim SaleMOPTMOT As String
            Dim SaleBillPaymentCurrencyStr, ToutBillPaymentCurrencyStr, TransBillPaymentCurrencyStr, SaleBillPaymentAdvanceStr, ToutBillPaymentAdvanceStr, BillPaymentSaleAdvString, BillPaymentToutSaleFinalStr, BillPaymentToutAdvanceString, BillPaymentSaleFinalStr As String
            Dim TransBillPaymentAdvanceStr, TransBillPaymentFinalStr, BillPaymentTransFinalStr, TransBillPaymentAdvanceString, BillPaymentTransFinalString, BillPaymentFinalString As String
            Dim HQRWiseSalesPersonsName As String
            Rptno1 = 1 : Rptno2 = 1 : Ccheck2 = 1 : Ccheck3 = 1
            ' Pipe-separated entries for the first dialog's type grid; the code below treats grid
            ' row 1 as the sale entry and row 2 as the transfer-out entry when it reads ticks from
            ' column 1.
            strtitle = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
            HeadingMain1 = "SELECT"
            Head1 = "3000"
            FW1 = "1"

            ' The other three picker lists are salesmen (Party rows with accounttype 30),
            ' districts used as HQ, and bill series, read back later from MSHFlexGrid2,
            ' MSHFlexGrid3 and MSHFlexGrid4 in that order.
            str14 = "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname"
            Head2 = "SALESMAN"
            Wd2 = "3500"
            FW2 = "1"
            str16 = "Select Districtname From District Order By Districtname"  'Order By HQ Wise
            Head3 = "HQtr"
            Wd3 = "3500"
            FW3 = "1"
            str17 = "Select SeriesName From BillSeries Order By SeriesName"
            HeadingMain2 = "BILL SERIES"
            Wd1 = "3500"
            Field1 = "1"
            HeadingMain = "Select Invoice Type / SalesMan / HQtr / Bill Series Wise "
            ' Every choice below is read from SK_FrmCusparty after this call returns, so the form
            ' must still hold the user's ticks; in each grid column 1 holds the tick, compared
            ' with 1, and column 2 the listed name.
            Call Sk_LoadCusparty(strtitle, 1, HeadingMain1, Head1, FW1, 1, objdb, 0, "", "SHOW PARTY WISE REPORT", str14, 0, Head2, Wd2, FW2, 1, objdb, str16, 0, Head3, Wd3, FW3, 1, objdb, str17, 0, HeadingMain2, Wd1, Field1, 1, objdb, "", 0, 0, 0, 0, 0, 0, 0, False, HeadingMain, "", "", False)

            ' A checked reject box skips the whole Else block, so the function returns Nothing
            ' without running a report or touching DispRecord.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Else
                ' A grid holding only its header row offers nothing to choose, so the report stops
                ' here.
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    Exit Function
                End If
                ' Ticks on the two type rows map to InvType: sale only gives 1, transfer-out only
                ' gives 2, and both ticked or neither ticked gives 3, so leaving both blank
                ' reports both types.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        InvType = 3
                    Else
                        InvType = 1
                    End If
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        InvType = 2
                    Else
                        InvType = 3
                    End If
                End If
                ' X becomes 5 when any salesman is ticked; with no ticks X stays 0 and the next
                ' loop takes every row, so an untouched list means all salesmen. The invoice and
                ' customer grids later follow the same rule.
                X = 0
                Dim K As Integer
                For K = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(K, 1) = 1 Then
                        X = 5
                        Exit For
                    End If
                Next
                BillWiseInvNo = ""
                HQR11 = ""
                ' Salesman names become a quoted, comma-separated IN list with apostrophes
                ' doubled, so ticking A and O'B gives 'A','O''B'.
                For K = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If X = 0 Or SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(K, 1) = 1 Then
                        If BillWiseInvNo = "" Then
                            BillWiseInvNo = "'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(K, 2), "'", "''") & "'"
                        Else
                            BillWiseInvNo = BillWiseInvNo & ",'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(K, 2), "'", "''") & "'"
                        End If
                        If HQR11 = "" Then
                            HQR11 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(K, 2)
                        Else
                            HQR11 = HQR11 & "::" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(K, 2)
                        End If
                    End If
                Next
                ' HQ districts have no select-all fallback: only ticked rows are taken, and an
                ' empty result drops the district condition from the filters instead of matching
                ' nothing.
                HQRWiseSalesPersonsName = ""
                For K = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(K, 1) = 1 Then
                        If HQRWiseSalesPersonsName = "" Then
                            HQRWiseSalesPersonsName = "'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(K, 2), "'", "''") & "'"
                        Else
                            HQRWiseSalesPersonsName = HQRWiseSalesPersonsName & ",'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(K, 2), "'", "''") & "'"
                        End If
                    End If
                Next
                ' Series names are joined without quotes because they are split on commas again
                ' below and each is wrapped as a LIKE prefix, not used as an IN entry.
                Series1 = ""
                For K = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(K, 1) = 1 Then
                        If Series1 = "" Then
                            Series1 = VB.Replace(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(K, 2), "'", "''")
                        Else
                            Series1 = Series1 & "," & VB.Replace(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(K, 2), "'", "''")
                        End If
                    End If
                Next

                ' Check1 on this dialog picks the mode: ticked gives billseries1 = 2, the
                ' party-wise total path, and unticked gives 1, the invoice detail path.
                If SK_FrmCusparty.Check1.Checked = True Then
                    billseries1 = 2
                Else
                    billseries1 = 1
                End If

                ' The form is closed only after every grid and check box has been read; the later
                ' Sk_LoadCusparty calls fill SK_FrmCusparty again for the next picker.
                SK_FrmCusparty.Close()

                ' The filter shape depends on whether any series and any HQ were picked; Sale and
                ' Transferout versions are built side by side so the query chosen by InvType can
                ' use either.
                If LTrim(RTrim(Series1)) <> "" Then
                    If LTrim(RTrim(HQRWiseSalesPersonsName)) <> "" Then
                        BillSeries = VB.Split(Series1, ",")
                        For K = LBound(BillSeries) To UBound(BillSeries)
                            Prefix2 = BillSeries(K) & "%"
                            ' Each series yields a complete clause that repeats the salesman, HQ
                            ' and date conditions, because AND binds tighter than OR; two series P
                            ' and Q give Sale.Invno Like 'P%' And ... OR Sale.Invno Like 'Q%' And
                            ' ..., with each side standing alone without brackets.
                            SaleBillWiseInvStr = "Sale.Invno Like '" & Prefix2 & "' And Party.Pname In (" & BillWiseInvNo & ") And district.districtname In (" & HQRWiseSalesPersonsName & ") And Sale.Invdate Between #" & StartDate & "# And #" & EndDate & "#"
                            TransBillWiseInvStr = "Transferout.Invno Like '" & Prefix2 & "' And Party.Pname In (" & BillWiseInvNo & ") And district.districtname In (" & HQRWiseSalesPersonsName & ") And Transferout.Invdate Between #" & StartDate & "# And #" & EndDate & "#"
                            ' SaleInvStr and TransInvStr start unassigned, and in VB Nothing
                            ' compares equal to "", so the first series starts the string and
                            ' later ones are joined with OR.
                            If SaleInvStr = "" Then
                                SaleInvStr = SaleBillWiseInvStr
                            Else
                                SaleInvStr = SaleInvStr & " OR " & SaleBillWiseInvStr
                            End If
                            If TransInvStr = "" Then
                                TransInvStr = TransBillWiseInvStr
                            Else
                                TransInvStr = TransInvStr & " OR " & TransBillWiseInvStr
                            End If
                        Next K
                    Else
                        BillSeries = VB.Split(Series1, ",")
                        For K = LBound(BillSeries) To UBound(BillSeries)
                            Prefix2 = BillSeries(K) & "%"
                            SaleBillWiseInvStr = "Sale.Invno Like '" & Prefix2 & "' And Party.Pname In (" & BillWiseInvNo & ") And Sale.Invdate Between #" & StartDate & "# And #" & EndDate & "#"
                            TransBillWiseInvStr = "Transferout.Invno Like '" & Prefix2 & "' And Party.Pname In (" & BillWiseInvNo & ") And Transferout.Invdate Between #" & StartDate & "# And #" & EndDate & "#"
                            If SaleInvStr = "" Then
                                SaleInvStr = SaleBillWiseInvStr
                            Else
                                SaleInvStr = SaleInvStr & " OR " & SaleBillWiseInvStr
                            End If
                            If TransInvStr = "" Then
                                TransInvStr = TransBillWiseInvStr
                            Else
                                TransInvStr = TransInvStr & " OR " & TransBillWiseInvStr
                            End If
                        Next K
                    End If
                Else
                    ' Without a series list no invoice-number condition is added, so every invoice
                    ' of the picked salesmen in the range qualifies.
                    If LTrim(RTrim(HQRWiseSalesPersonsName)) <> "" Then
                        SaleInvStr = "Party.Pname In (" & BillWiseInvNo & ") And district.districtname In (" & HQRWiseSalesPersonsName & ") And Sale.Invdate Between #" & StartDate & "# And #" & EndDate & "#"
                        TransInvStr = "Party.Pname In (" & BillWiseInvNo & ") And district.districtname In (" & HQRWiseSalesPersonsName & ") And Transferout.Invdate Between #" & StartDate & "# And #" & EndDate & "#"
                    Else
                        ' With no HQ ticked, customers without a district still qualify, because
                        ' the district join is a LEFT JOIN and no district condition is applied.
                        SaleInvStr = "Party.Pname In (" & BillWiseInvNo & ") And Sale.Invdate Between #" & StartDate & "# And #" & EndDate & "#"
                        TransInvStr = "Party.Pname In (" & BillWiseInvNo & ") And Transferout.Invdate Between #" & StartDate & "# And #" & EndDate & "#"
                    End If
                End If

                ' Detail path: list the matching invoices for the user to pick, then report
                ' receipts against the picked invoices, including picked invoices that have no
                ' receipt at all.
                If billseries1 = 1 Then 'Detail
                    If InvType = 1 Then
                        ' Party is joined on Salespersonno, so it is the salesman matched against
                        ' the salesman IN list, while Party_1 is the customer whose district
                        ' supplies the HQ; sorting on Len before Invno puts number-like invoice
                        ' numbers in numeric order, for example 9 before 10.
                        str11 = "Select " & SRWord & " + Sale.Invno As Invno,Format(Sale.Invdate,'dd/MM/yy') As Invdate," _
                                    & "Party_1.Pname As Party,Format(Sale.Gross,'########0.00') As Gross,Sale.Invno As Invno1,'SALE' AS Type,Len(Sale.Invno) As Linv,Sale.Invdate As Invdate1 From ((Sale INNER JOIN Party On Sale.Salespersonno = Party.Pcode) INNER JOIN " _
                                    & "Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & SaleInvStr & " Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno"
                    ElseIf InvType = 2 Then
                        ' The transfer-out list mirrors the sale list, with TRWord as prefix and
                        ' TOUT in the Type column.
                        str11 = "Select " & TRWord & " + Transferout.Invno As Invno,Format(Transferout.Invdate,'dd/MM/yy') As Invdate," _
                                    & "Party_1.Pname As Party,Format(Transferout.Gross,'########0.00') As Gross,Transferout.Invno As Invno1,'TOUT' AS Type,Len(Transferout.Invno) As Linv,Transferout.Invdate As Invdate1 From ((Transferout INNER JOIN Party On Transferout.Salespersonno = Party.Pcode) INNER JOIN " _
                                    & "Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & TransInvStr & " Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno"
                    ElseIf InvType = 3 Then
                        ' The two halves carry no ORDER BY of their own because one is allowed
                        ' only at the end of a UNION, where it must use the output names Invdate1,
                        ' Linv and Invno.
                        str11 = "Select " & SRWord & "+ Sale.Invno As Invno,Format(Sale.Invdate,'dd/MM/yy') As Invdate," _
                                    & "Party_1.Pname As Party,Format(Sale.Gross,'########0.00') As Gross,Sale.Invno As Invno1,'SALE' AS Type,Len(Sale.Invno) As Linv,Sale.Invdate As Invdate1 From ((Sale INNER JOIN Party On Sale.Salespersonno = Party.Pcode) INNER JOIN " _
                                    & "Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & SaleInvStr & "" _
                                    & ""

                        str14 = "Select " & TRWord & "+ Transferout.Invno As Invno,Format(Transferout.Invdate,'dd/MM/yy') As Invdate," _
                                    & "Party_1.Pname As Party,Format(Transferout.Gross,'########0.00') As Gross,Transferout.Invno As Invno1,'TOUT' AS Type,Len(Transferout.Invno) As Linv,Transferout.Invdate As Invdate1 From ((Transferout INNER JOIN Party On Transferout.Salespersonno = Party.Pcode) INNER JOIN " _
                                    & "Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & TransInvStr & "" _
                                    & ""
                        ' UNION also drops rows repeated across the halves; the Type column, SALE
                        ' or TOUT, keeps a sale and a transfer with the same number apart.
                        str11 = str11 & " UNION " & str14 & " Order By Invdate1,Linv,Invno"
                    End If

                    ' The headings line up with the eight selected fields; widths of 1 keep
                    ' Invno1, Type, Linv and Invdate1 in the grid, where they can be read back,
                    ' while taking almost no room.
                    str12 = "INV NO,DATE,PARTY NAME,GROSS,INVNO1,TYPE,LINV,INVDATE"
                    FW2 = "1800,1000,3000,1500,1,1,1,1"
                    Alignment1 = "1,1,1,7,1,1,1,1"

                    SK_FrmCusparty.Check1.Checked = True

                    HeadingMain = "Select Invoice Type Report"   'Detail
                    Call Sk_LoadCusparty(str11, 0, str12, FW2, Alignment1, 1, objdb, 1, "", "BILL WISE TOTAL", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, True, HeadingMain, "", "", False)

                    ' A checked reject box or an empty invoice list at this second step ends the
                    ' function with no result.
                    If SK_FrmCusparty.cbCheckReject.Checked = True Then
                        Exit Function
                    End If
                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        Exit Function
                    End If
                    X = 0
                    ' Both IN lists are seeded with '0', so the "" branches below never run and a
                    ' type with no picked invoice still yields valid SQL such as Transferout.Invno
                    ' In ('0'); picking sales 12 and 15 gives Sale.Invno In ('0','12','15').
                    SaleBillWiseInvNo = "'0'" : TransBillWiseInvNo = "'0'"

                    For K = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 1) = 1 Then
                            X = 5
                            Exit For
                        End If
                    Next
                    ' With the tick in column 1 and the query fields from column 2 on, column 6 is
                    ' Invno1, the number without the report word, and column 7 is the SALE or TOUT
                    ' type that decides which list the number joins.
                    For K = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If X = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 1) = 1 Then

                            NBType1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 7)
                            Sflag = VB.Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 6), "'", "''")

                            If NBType1 = "SALE" Then
                                If SaleBillWiseInvNo = "" Then
                                    SaleBillWiseInvNo = "'" & Sflag & "'"
                                Else
                                    SaleBillWiseInvNo = SaleBillWiseInvNo & ",'" & Sflag & "'"
                                End If
                            Else
                                If NBType1 = "TOUT" Then
                                    If TransBillWiseInvNo = "" Then
                                        TransBillWiseInvNo = "'" & Sflag & "'"
                                    Else
                                        TransBillWiseInvNo = TransBillWiseInvNo & ",'" & Sflag & "'"
                                    End If
                                End If
                            End If
                        End If
                    Next

                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        Exit Function
                    End If
                    SK_FrmCusparty.Close()

                    ' The correlated subquery counts type 15 adjustvalue rows that point at the
                    ' outer invoice with the matching ToType: Distribution for Sale, Transferout
                    ' for transfer-out.
                    SaleMOPTMOT = "Count(adjustvalue.Fromno)"
                    SaleBillPaymentCurrencyStr = "Select " & SaleMOPTMOT & " From adjustvalue Where adjustvalue.tono = Sale.invno And adjustvalue.ToType = 'Distribution' And adjustvalue.type = (15)"

                    ToutBillPaymentCurrencyStr = "Select " & SaleMOPTMOT & " From adjustvalue Where adjustvalue.tono = Transferout.invno And adjustvalue.ToType = 'Transferout' And adjustvalue.type = (15)"

                    ' Picked invoices with no such adjustment come out once, with blank receipt
                    ' fields and Amount '0', so unpaid picked invoices still appear; the iif turns
                    ' a null count into 0.
                    SaleBillPaymentAdvanceStr = "SELECT '1' As Type,party_1.pname As Salesman, '' As Mno, '' As mdate, " & SRWord & " + sale.invno As Invno, sale.invdate As Invdate, sale.Duedate As Duedate,Sale.Gross As Gross,'0' As Amount, '' As Mop, '' As mopno, '' As mopdate, " _
                        & "party.pname As party, party.city As City, district.districtname As HQR,'' As Narration,Len(Sale.Invno) As Linv  FROM ((sale INNER JOIN Party On Sale.Pcode = Party.Pcode) INNER JOIN party AS party_1 ON Sale.SalesPersonNo = party_1.pcode) LEFT JOIN district ON " _
                        & "party.partydistrict = district.districtno  WHERE Sale.Invno In (" & SaleBillWiseInvNo & ") And iif((" & SaleBillPaymentCurrencyStr & ")Is Not Null,(" & SaleBillPaymentCurrencyStr & "),0) = (0)"

                    ' Each receipt line with cramount above 0 that is adjusted against a picked
                    ' sale gives one row. Here party is the paying customer from moneydetail and
                    ' party_1 the salesman, and Mno is shown with an MRT- prefix.
                    BillPaymentSaleAdvString = "SELECT '1' As Type,party_1.pname As Salesman, 'MRT-' + moneydetail.mno As Mno, moneydetail.mdate As mdate, " & SRWord & " + sale.invno As Invno, sale.invdate As Invdate, sale.Duedate As Duedate,Sale.Gross As Gross,adjustvalue.amount As Amount, money.mop As Mop, money.mopno As mopno, money.mopdate As mopdate, " _
                        & "party.pname As party, party.city As City, district.districtname As HQR,[Money].Narration As Narration,Len(Sale.Invno) As Linv  FROM ((((([money] INNER JOIN moneydetail ON money.mno = moneydetail.mno) INNER JOIN adjustvalue ON moneydetail.mno = adjustvalue.fromno) INNER JOIN party ON moneydetail.pcode = party.pcode) INNER JOIN " _
                        & "sale ON adjustvalue.tono = sale.invno) INNER JOIN party AS party_1 ON Sale.SalesPersonNo = party_1.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  WHERE Sale.Invno In (" & SaleBillWiseInvNo & ") And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Distribution' And adjustvalue.type = (15)"

                    ' Transfer-out counterpart of the unpaid-invoice query, tagged Type '2' and
                    ' prefixed with TRWord.
                    BillPaymentToutSaleFinalStr = "SELECT '2' As Type,party_1.pname As Salesman, '' As Mno, '' As mdate, " & TRWord & " + Transferout.invno As Invno, Transferout.invdate As Invdate, Transferout.Duedate As Duedate,Transferout.Gross As Gross,'0' As Amount, '' As Mop, '' As mopno, '' As mopdate, " _
                        & "party.pname As party, party.city As City, district.districtname As HQR,'' As Narration,Len(Transferout.Invno) As Linv  FROM ((Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode) INNER JOIN party AS party_1 ON Transferout.SalesPersonNo = party_1.pcode) LEFT JOIN district ON " _
                        & "party.partydistrict = district.districtno  WHERE Transferout.Invno In (" & TransBillWiseInvNo & ") And iif((" & ToutBillPaymentCurrencyStr & ")Is Not Null,(" & ToutBillPaymentCurrencyStr & "),0) = (0)"

                    ' Transfer-out counterpart of the receipt query, tagged Type '2' and matching
                    ' adjustvalue.ToType 'Transferout'.
                    BillPaymentSaleFinalStr = "SELECT '2' As Type,party_1.pname As Salesman, 'MRT-' + moneydetail.mno As Mno, moneydetail.mdate As mdate, " & TRWord & " + Transferout.invno As Invno, Transferout.invdate As Invdate, Transferout.Duedate As Duedate,Transferout.Gross As Gross, adjustvalue.amount As Amount, money.mop As Mop, money.mopno As mopno, money.mopdate As mopdate, " _
                        & "party.pname As party, party.city As City, district.districtname As HQR,[Money].Narration As Narration,Len(Transferout.Invno) As Linv  FROM ((((([money] INNER JOIN moneydetail ON money.mno = moneydetail.mno) INNER JOIN adjustvalue ON moneydetail.mno = adjustvalue.fromno) INNER JOIN party ON moneydetail.pcode = party.pcode) INNER JOIN " _
                        & "Transferout ON adjustvalue.tono = Transferout.invno) INNER JOIN party AS party_1 ON Transferout.SalesPersonNo = party_1.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  WHERE Transferout.Invno In (" & TransBillWiseInvNo & ") And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Transferout' And adjustvalue.type = (15)"

                    ' Every part selects the same 17 columns in the same order, as UNION requires;
                    ' the final sort groups rows by salesman, then HQ, then invoice date, with
                    ' Linv putting shorter invoice numbers first.
                    If InvType = 1 Then
                        BillPaymentFinalString = SaleBillPaymentAdvanceStr & " UNION " & BillPaymentSaleAdvString & " Order By Salesman,HQR,Invdate,Linv,Invno"
                    ElseIf InvType = 2 Then
                        BillPaymentFinalString = BillPaymentToutSaleFinalStr & " UNION " & BillPaymentSaleFinalStr & " Order By Salesman,HQR,Invdate,Linv,Invno"
                    ElseIf InvType = 3 Then
                        ' InvType 3 joins all four parts, so sales and transfer-outs interleave
                        ' within one salesman and HQ group.
                        BillPaymentFinalString = SaleBillPaymentAdvanceStr & " UNION " & BillPaymentSaleAdvString & " UNION " & BillPaymentToutSaleFinalStr & " UNION " & BillPaymentSaleFinalStr & " Order By Salesman,HQR,Invdate,Linv,Invno"
                    End If
                ElseIf billseries1 = 2 Then 'Total
                    ' Total path: list the customers on matching invoices for the user to pick,
                    ' then report only receipts from those customers.
                    If InvType = 1 Then
                        ' As in the detail lists, Party here is the salesman and Party_1 the
                        ' customer, so the listed pcode, name, district and address are the
                        ' customer's.
                        str11 = "Select party_1.pcode, party_1.pname, district.districtname, party_1.address1, party_1.address2, party_1.city, party_1.state From ((Sale INNER JOIN Party On Sale.Salespersonno = Party.Pcode) INNER JOIN " _
                                    & "Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & SaleInvStr & " Order By party_1.pname"
                    ElseIf InvType = 2 Then
                        str11 = "Select party_1.pcode, party_1.pname, district.districtname, party_1.address1, party_1.address2, party_1.city, party_1.state From ((Transferout INNER JOIN Party On Transferout.Salespersonno = Party.Pcode) INNER JOIN " _
                                    & "Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & TransInvStr & " Order By party_1.pname"
                    ElseIf InvType = 3 Then
                        ' The customer name is aliased Party only in the union form, because the
                        ' closing ORDER BY of a UNION has to name an output column.
                        str11 = "Select party_1.pcode, party_1.pname As Party, district.districtname, party_1.address1, party_1.address2, party_1.city, party_1.state From ((Sale INNER JOIN Party On Sale.Salespersonno = Party.Pcode) INNER JOIN " _
                                    & "Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & SaleInvStr & "" _
                                    & ""

                        str14 = "Select party_1.pcode, party_1.pname As Party, district.districtname, party_1.address1, party_1.address2, party_1.city, party_1.state From ((Transferout INNER JOIN Party On Transferout.Salespersonno = Party.Pcode) INNER JOIN " _
                                    & "Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & TransInvStr & "" _
                                    & ""
                        ' The UNION collapses a customer who has both sales and transfer-outs into
                        ' one row, since every selected field is a customer detail.
                        str11 = str11 & " UNION " & str14 & " Order By Party"
                    End If

                    ' Seven headings for the seven selected fields; grid column 3, the second
                    ' field, is the customer name read back below.
                    str12 = "NO,PARTY NAME,HQtr,ADDRESS1,ADDRESS2,CITY,STATE"
                    FW2 = "1000,3000,2000,3000,3000,2000,2000"
                    Alignment1 = "1,1,1,1,1,1,1"

                    HeadingMain = "Select Party Wise Report "  'Total
                    Call Sk_LoadCusparty(str11, 0, str12, FW2, Alignment1, 1, objdb, 1, "", "BILL WISE TOTAL", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, HeadingMain, "", "", False)

                    If SK_FrmCusparty.cbCheckReject.Checked = True Then
                        Exit Function
                    End If

                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        Exit Function
                    End If
                    ' The same rule applies as before: with no customer ticked, every listed
                    ' customer goes into Series11.
                    X = 0
                    For K = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 1) = 1 Then
                            X = 5
                            Exit For
                        End If
                    Next
                    Series11 = ""
                    For K = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If X = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 1) = 1 Then
                            If Series11 = "" Then
                                Series11 = "'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 3), "'", "''") & "'"
                            Else
                                Series11 = Series11 & ",'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 3), "'", "''") & "'"
                            End If
                        End If
                    Next
                    ' Ccheck1 records this dialog's Check1 for the report call; on the detail path
                    ' it keeps its initial 0, and Series11 is never assigned there.
                    If SK_FrmCusparty.Check1.Checked = True Then
                        Ccheck1 = 1
                    Else
                        Ccheck1 = 0
                    End If
                    SK_FrmCusparty.Close()
                    ' The filters are rebuilt from scratch because the payment query joins the
                    ' tables differently: party is the payer from moneydetail and party_1 the
                    ' salesman, so the customer picks go on Party.Pname and the salesman picks on
                    ' Party_1.Pname.
                    SaleInvStr = ""
                    TransInvStr = ""
                    If LTrim(RTrim(Series1)) <> "" Then
                        If LTrim(RTrim(HQRWiseSalesPersonsName)) <> "" Then
                            BillSeries = VB.Split(Series1, ",")
                            For K = LBound(BillSeries) To UBound(BillSeries)
                                Prefix2 = BillSeries(K) & "%"

                                ' These clauses also test moneydetail, adjustvalue and the receipt
                                ' amount, so they are valid only inside a query that joins money,
                                ' moneydetail and adjustvalue, such as the ones built below.
                                SaleBillWiseInvStr = "Sale.Invno Like '" & Prefix2 & "' And Party.Pname In (" & Series11 & ") And Party_1.Pname In (" & BillWiseInvNo & ") And district.districtname In (" & HQRWiseSalesPersonsName & ") And Sale.Invdate Between #" & StartDate & "# And #" & EndDate & "# And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Distribution' And adjustvalue.type = (15)"
                                TransBillWiseInvStr = "Transferout.Invno Like '" & Prefix2 & "' And Party.Pname In (" & Series11 & ") And Party_1.Pname In (" & BillWiseInvNo & ") And district.districtname In (" & HQRWiseSalesPersonsName & ") And Transferout.Invdate Between #" & StartDate & "# And #" & EndDate & "# And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Transferout' And adjustvalue.type = (15)"

                                If SaleInvStr = "" Then
                                    SaleInvStr = SaleBillWiseInvStr
                                Else
                                    SaleInvStr = SaleInvStr & " OR " & SaleBillWiseInvStr
                                End If
                                If TransInvStr = "" Then
                                    TransInvStr = TransBillWiseInvStr
                                Else
                                    TransInvStr = TransInvStr & " OR " & TransBillWiseInvStr
                                End If
                            Next K
                        Else
                            BillSeries = VB.Split(Series1, ",")
                            For K = LBound(BillSeries) To UBound(BillSeries)
                                Prefix2 = BillSeries(K) & "%"

                                SaleBillWiseInvStr = "Sale.Invno Like '" & Prefix2 & "' And Party.Pname In (" & Series11 & ") And Party_1.Pname In (" & BillWiseInvNo & ") And Sale.Invdate Between #" & StartDate & "# And #" & EndDate & "# And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Distribution' And adjustvalue.type = (15)"
                                TransBillWiseInvStr = "Transferout.Invno Like '" & Prefix2 & "' And Party.Pname In (" & Series11 & ") And Party_1.Pname In (" & BillWiseInvNo & ") And Transferout.Invdate Between #" & StartDate & "# And #" & EndDate & "# And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Transferout' And adjustvalue.type = (15)"

                                If SaleInvStr = "" Then
                                    SaleInvStr = SaleBillWiseInvStr
                                Else
                                    SaleInvStr = SaleInvStr & " OR " & SaleBillWiseInvStr
                                End If
                                If TransInvStr = "" Then
                                    TransInvStr = TransBillWiseInvStr
                                Else
                                    TransInvStr = TransInvStr & " OR " & TransBillWiseInvStr
                                End If
                            Next K
                        End If
                    Else
                        ' Without a series list, the customer, salesman, date and receipt
                        ' conditions apply to all invoice numbers.
                        If LTrim(RTrim(HQRWiseSalesPersonsName)) <> "" Then
                            SaleInvStr = "Party.Pname In (" & Series11 & ") And Party_1.Pname In (" & BillWiseInvNo & ") And district.districtname In (" & HQRWiseSalesPersonsName & ") And Sale.Invdate Between #" & StartDate & "# And #" & EndDate & "# And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Distribution' And adjustvalue.type = (15)"
                            TransInvStr = "Party.Pname In (" & Series11 & ") And Party_1.Pname In (" & BillWiseInvNo & ") And district.districtname In (" & HQRWiseSalesPersonsName & ") And Transferout.Invdate Between #" & StartDate & "# And #" & EndDate & "# And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Transferout' And adjustvalue.type = (15)"
                        Else
                            SaleInvStr = "Party.Pname In (" & Series11 & ") And Party_1.Pname In (" & BillWiseInvNo & ") And Sale.Invdate Between #" & StartDate & "# And #" & EndDate & "# And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Distribution' And adjustvalue.type = (15)"
                            TransInvStr = "Party.Pname In (" & Series11 & ") And Party_1.Pname In (" & BillWiseInvNo & ") And Transferout.Invdate Between #" & StartDate & "# And #" & EndDate & "# And (((moneydetail.cramount)>0)) And adjustvalue.ToType = 'Transferout' And adjustvalue.type = (15)"
                        End If
                    End If
                    ' Unlike the detail path, there is no unpaid-invoice part, so only invoices
                    ' with at least one receipt line above zero are reported; rows sort by
                    ' salesman, customer and HQ before date.
                    If InvType = 1 Then
                        BillPaymentFinalString = "SELECT '1' As Type,party_1.pname As Salesman, 'MRT-' + moneydetail.mno As Mno, moneydetail.mdate As mdate, " & SRWord & " + sale.invno As Invno, sale.invdate As Invdate, sale.Duedate As Duedate,Sale.Gross As Gross,adjustvalue.amount As Amount, money.mop As Mop, money.mopno As mopno, money.mopdate As mopdate, " _
                        & "party.pname As party, party.city As City, district.districtname As HQR,[Money].Narration As Narration,Len(Sale.Invno) As Linv  FROM ((((([money] INNER JOIN moneydetail ON money.mno = moneydetail.mno) INNER JOIN adjustvalue ON moneydetail.mno = adjustvalue.fromno) INNER JOIN party ON moneydetail.pcode = party.pcode) INNER JOIN " _
                        & "sale ON adjustvalue.tono = sale.invno) INNER JOIN party AS party_1 ON Sale.SalesPersonNo = party_1.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  WHERE " & SaleInvStr & " Order By party_1.pname,party.pname,district.districtname,Sale.invdate,Len(Sale.Invno),Sale.Invno"
                    ElseIf InvType = 2 Then
                        BillPaymentFinalString = "SELECT '2' As Type,party_1.pname As Salesman, 'MRT-' + moneydetail.mno As Mno, moneydetail.mdate As mdate, " & TRWord & " + Transferout.invno As Invno, Transferout.invdate As Invdate, Transferout.Duedate As Duedate,Transferout.Gross As Gross, adjustvalue.amount As Amount, money.mop As Mop, money.mopno As mopno, money.mopdate As mopdate, " _
                        & "party.pname As party, party.city As City, district.districtname As HQR,[Money].Narration As Narration,Len(Transferout.Invno) As Linv  FROM ((((([money] INNER JOIN moneydetail ON money.mno = moneydetail.mno) INNER JOIN adjustvalue ON moneydetail.mno = adjustvalue.fromno) INNER JOIN party ON moneydetail.pcode = party.pcode) INNER JOIN " _
                        & "Transferout ON adjustvalue.tono = Transferout.invno) INNER JOIN party AS party_1 ON Transferout.SalesPersonNo = party_1.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  WHERE " & TransInvStr & "  Order By party_1.pname,party.pname,district.districtname,Transferout.invdate,Len(Transferout.Invno),Transferout.Invno"
                    ElseIf InvType = 3 Then
                        ' SaleBillPaymentAdvanceStr and BillPaymentSaleFinalStr are reused here to
                        ' hold the two receipt queries; neither carries its own ORDER BY, because
                        ' the union's sort comes last.
                        SaleBillPaymentAdvanceStr = "SELECT '1' As Type,party_1.pname As Salesman, 'MRT-' + moneydetail.mno As Mno, moneydetail.mdate As mdate, " & SRWord & " + sale.invno As Invno, sale.invdate As Invdate, sale.Duedate As Duedate,Sale.Gross As Gross,adjustvalue.amount As Amount, money.mop As Mop, money.mopno As mopno, money.mopdate As mopdate, " _
                        & "party.pname As party, party.city As City, district.districtname As HQR,[Money].Narration As Narration,Len(Sale.Invno) As Linv  FROM ((((([money] INNER JOIN moneydetail ON money.mno = moneydetail.mno) INNER JOIN adjustvalue ON moneydetail.mno = adjustvalue.fromno) INNER JOIN party ON moneydetail.pcode = party.pcode) INNER JOIN " _
                        & "sale ON adjustvalue.tono = sale.invno) INNER JOIN party AS party_1 ON Sale.SalesPersonNo = party_1.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  WHERE " & SaleInvStr & " "

                        BillPaymentSaleFinalStr = "SELECT '2' As Type,party_1.pname As Salesman, 'MRT-' + moneydetail.mno As Mno, moneydetail.mdate As mdate, " & TRWord & " + Transferout.invno As Invno, Transferout.invdate As Invdate, Transferout.Duedate As Duedate,Transferout.Gross As Gross, adjustvalue.amount As Amount, money.mop As Mop, money.mopno As mopno, money.mopdate As mopdate, " _
                        & "party.pname As party, party.city As City, district.districtname As HQR,[Money].Narration As Narration,Len(Transferout.Invno) As Linv  FROM ((((([money] INNER JOIN moneydetail ON money.mno = moneydetail.mno) INNER JOIN adjustvalue ON moneydetail.mno = adjustvalue.fromno) INNER JOIN party ON moneydetail.pcode = party.pcode) INNER JOIN " _
                        & "Transferout ON adjustvalue.tono = Transferout.invno) INNER JOIN party AS party_1 ON Transferout.SalesPersonNo = party_1.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  WHERE " & TransInvStr & " "

                        ' The union's sort uses output names, so Party here is the paying customer
                        ' and Salesman the party_1 name.
                        BillPaymentFinalString = SaleBillPaymentAdvanceStr & " UNION " & BillPaymentSaleFinalStr & " Order By Salesman,Party,HQR,Invdate,Linv,Invno"
                    End If
                End If

            ' DispStack is passed ByVal, so the caller's copy does not change and the new count
            ' goes back through retval11. DispRecord is an array, so the row written here is
            ' visible to the caller, which must size it for row DispStack+1 and columns 0 to 13.
            DispStack = DispStack + 1
            ' Slot 0 holds a pipe-separated tag made of the report title, PMS and 5.
            DispRecord(DispStack, 0) = "SALES MAN BILL PAYMENT DETAIL|PMS|" & 5
            ' Slots 1 to 13 hold the arguments later passed to Sk_HQRWiseSalesmanPayment_250310,
            ' in the same order and without LoginOperator, with the dates and flags stored as
            ' text.
            DispRecord(DispStack, 1) = Myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = StartDate
            DispRecord(DispStack, 4) = EndDate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)

            ' On the detail path Series11 is unassigned and SaleInvStr/TransInvStr hold the
            ' invoice-list filters; on the total path they hold the receipt filters. A reader of
            ' this row must therefore check billseries1 in slot 11.
            DispRecord(DispStack, 7) = Series11
            DispRecord(DispStack, 8) = BillPaymentFinalString
            DispRecord(DispStack, 9) = TransInvStr
            DispRecord(DispStack, 10) = SaleInvStr
            DispRecord(DispStack, 11) = CStr(billseries1)
            DispRecord(DispStack, 12) = CStr(InvType)
            DispRecord(DispStack, 13) = CStr(Ccheck1)

            ' The finished query and filters go to Sk_HQRWiseSalesmanPayment_250310. On the detail
            ' path BillPaymentFinalString already restricts rows by picked invoice numbers; on the
            ' total path it restricts them through the rebuilt filters.
            Call Sk_HQRWiseSalesmanPayment_250310(Myform, constring, StartDate, EndDate, cdt1, cdt2, Series11, BillPaymentFinalString, TransInvStr, SaleInvStr, billseries1, InvType, Ccheck1, LoginOperator)

            ' retval11 is cleared first so it carries only the two entries added here: "1" paired
            ' with the new stack count and "2" with the record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            objdb.Close()
            ' With no As clause the function returns Object; this path returns retval11, while
            ' every earlier Exit Function returns Nothing.
            Sk_HQRWiseSalesmanPayment_250310_Main = retval11
            Exit Function
            End If
    End Function
End Class
