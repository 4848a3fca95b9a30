' Fills a flex grid on the passed form with a purchase register, one row per purchase or
' transfer-in invoice in a date range that has a detail line whose tax plan posts to one of the
' chosen tax accounts. For each invoice it writes party details and header amounts. It then runs
' every detail line through its tax plan rows to split taxable value, tax and amount among the
' chosen accounts, which appear as repeating column blocks after column 18. The same figures feed
' three tiers of totals: per invoice, per purchase-type group in bold subtotal rows, and for the
' whole report in a yellow grand total row. Optional day totals are built by summing grid cells
' already written.
Partial Public Class EvneVex

    ''' <summary>
    ''' Builds the report in one pass and returns the grid row index just below the grand total row.
    ''' P_Tax is a comma-separated list of account codes and pType a list of purchase type numbers;
    ''' both are pasted into SQL IN lists. choicedate names the date column used for filtering and
    ''' day breaks. qtype 1 reads purchases, 2 transfer-ins and 3 both. calon picks the per-account
    ''' amount formula, and t_qty_c = 1 adds a quantity column to each account block.
    ''' </summary>
    Public Function MR_PurchaseRegisterR(ByVal myform As Object, ByVal constring As String, ByVal paz As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal choicedate As Object, ByVal calon As Object, ByVal pType As Object, ByVal daytotal As Object, ByVal h_cdt1 As Object, ByVal P_Tax As Object, ByVal t_qty_c As Integer, ByVal LoginOperator As String, ByVal JS As Long, Optional ByVal multi As Boolean = False, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "") As Long

        ' Any failing statement is skipped and execution goes on with the next one, whether it is
        ' a query error, a null field assigned to a Double or an array index above paz. A bad
        ' value therefore leaves a blank or unchanged cell instead of stopping the report.
        On Error Resume Next

        Dim err0 As New clsPmsErrorLog

        Dim my1Connection As ADODB.Connection = New ADODB.Connection

        ' Every recordset below shares this one connection, which stays open until the grid is
        ' complete and is closed just before the return value is set.
        my1Connection.Open(constring)

        Dim tmpstring As String

        ' Each of these slots is set to Nothing and recreated before each query, so one variable
        ' holds a different result set per invoice or per detail line.
        Dim purchaseset As ADODB.Recordset = New ADODB.Recordset
        Dim paraset As ADODB.Recordset = New ADODB.Recordset
        Dim PartySet As ADODB.Recordset = New ADODB.Recordset
        Dim purchasedetailset As ADODB.Recordset = New ADODB.Recordset
        Dim TaxpartySet As ADODB.Recordset = New ADODB.Recordset
        Dim TaxPlanSet As ADODB.Recordset = New ADODB.Recordset
        Dim Bill_Set As ADODB.Recordset = New ADODB.Recordset

        ' Running totals come in two groups. Those written to the yellow grand row, such as
        ' totalgross, totaldisc, totalCD, totalfreet and totalacbal, run over the whole report.
        ' Those written to the bold type subtotal row, such as tCTaxValue, tcAmountTot,
        ' ctotalgross, tmptotalqty and totCKASUMtot, are cleared after a subtotal row is written.
        Dim totalacbal As Double
        Dim pasmt As Double
        Dim totalcacbal As Double
        Dim TotalFrt As Double
        Dim totalCD As Double
        Dim totalOther As Double
        Dim billgtotalCS As Double
        Dim totalround As Double
        Dim totaldisc As Double
        Dim totalbillqty As Double
        Dim tkhasTaxValue As Double
        Dim tkhasgMaxAmntVal As Double
        Dim cAmountTotal_qty As Double
        Dim tcAmountTot As Double
        Dim totvatgMaxAmntVal As Double
        Dim ctotalgross As Double
        Dim vattotalqty_c As Double
        Dim tVATTaxValue As Double
        Dim tmptotalqty As Double
        Dim tvatAmountTot As Double
        Dim vattotalgross As Double
        Dim vattotalbillqty_c As Double
        Dim totCKASUMtot As Double
        Dim tvatAmountValue As Double
        Dim tmrp As Double

        Dim colno As Integer
        Dim colno2 As Integer
        Dim ccl As Integer
        Dim pmode As Integer
        Dim pval As Object

        Dim totkasintax As Double
        Dim totakb As Double
        Dim randtext As String
        Dim numb As Object
        Dim rrate As Object
        Dim crate As Object
        Dim RandQty As Object
        Dim RandRate As Object

        Dim todisptotal As Double
        ' Despite its name, PurchaseRate sums the value of free quantity at purchase rate over one
        ' invoice's lines. It is written to column 18 and then cleared for the next invoice.
        Dim PurchaseRate As Double
        Dim saleRate As Double
        Dim tcd As Double
        Dim taxratenew As Double
        Dim tdiscount As Double
        Dim trate As Double
        Dim tfreeqty As Double
        Dim taxper As Double
        Dim tedisp As Double
        Dim tbilledqty As Double
        Dim kbtot As Double

        Dim cnt As Integer
        Dim RecNoSpace As Integer
        Dim scm As Integer
        Dim curow As Integer
        Dim prd As Long
        Dim aa As Long

        Dim tpdisp As Double
        Dim teddisp As Double
        Dim myadd As Double
        Dim tsur As Double
        Dim ttax As Double
        Dim tsched As Double
        Dim KTax As Double
        Dim Temoda As Double
        Dim Temr As Double
        Dim Temf As Double
        Dim Temod As Double
        Dim tlessper As Double
        Dim rowtemp As Double
        Dim TotalQtyWithValue As Double

        ' mybatch is the text shown in the batch column: either the fixed parameter text or a
        ' comma list of product packs built per invoice.
        Dim mybatch As String
        Dim d_ord As String
        Dim tsql As String
        Dim Psql As String
        Dim tempstr As String
        Dim pcodecon As String

        Dim scol As Integer
        Dim rasd As Integer
        Dim ccnt As Integer

        Dim tOrgMrp As Double
        Dim tspl As Double
        Dim tbasic As Double
        Dim ttotal As Double
        Dim tquanreduce_a As Double

        Dim currentdate As String

        ' purch is the sum of qtybilled over the invoice's detail lines, shown in a trailing
        ' column.
        Dim purch As Double
        Dim totalfreet As Double
        Dim billgkhastotalgross As Double
        Dim AccountValue As Double
        Dim billgvattotalgross As Double
        Dim totalgross As Double
        Dim tcAmountValue As Double
        Dim khastotalgross As Double
        Dim tCTaxValue As Double
        Dim TotalTax As Double
        Dim AmountTotal As Double
        Dim maintotal As Double
        Dim totalqty As Double
        Dim totvatAmountValue As Double

        Dim needno As Integer
        Dim rpttitle As String
        Dim printmode As Integer

        ' printmode is a local left at its default of 0, so the form is shown and the progress
        ' indicator further down is started.
        If printmode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.text = "|| Purchase Register A/c MultiHead ||"

        ' A Font object cannot be changed in place, so bolding Label3 means building a new Font
        ' with the same name and size.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' The caption carries the chosen range and today's date. It is later passed, cut to 200
        ' characters, to the user log.
        If cdt1 = h_cdt1 Then
            myform.Label3.text = "Purchase Register MultiHead From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On : " & Format(Today, "dd/MM/yy")
        Else
            myform.Label3.text = "Purchase Register MultiHead From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On : " & Format(Today, "dd/MM/yy")
        End If

        paraset = Nothing
        paraset = New ADODB.Recordset
        ' The parameter row supplies medicinecode, a fixed text for the batch column, and
        ' tinreportword, the voucher prefix used on transfer-in rows.
        paraset.Open("Select * from parameter", my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        TaxpartySet = Nothing
        TaxpartySet = New ADODB.Recordset
        TaxpartySet.Open("select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & P_Tax & ")", my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        purchaseset = Nothing
        purchaseset = New ADODB.Recordset
        purchaseset.Open("select count(*) as tt from purchase where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )", my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        TaxpartySet = Nothing
        TaxpartySet = New ADODB.Recordset
        ' The selected tax accounts, ordered by pcode. Their row order defines index 1..n in every
        ' per-account array and the left-to-right order of the account column blocks. Every loop
        ' over this recordset must therefore start from MoveFirst to stay aligned with the arrays.
        TaxpartySet.Open("select party.* from party where accounttype=20 AND PARTY.PCODE IN(" & P_Tax & ") order by pcode", my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' With day totals, rows are sorted by date first, so invoices of one date are adjacent and
        ' a date change marks a day break; purchase types then interleave, and a type header
        ' appears at each change. Otherwise sorting by purchase type first keeps each type in one
        ' contiguous group.
        If daytotal = True Then
            d_ord = "order by invdate,purchasetype,invno"
        Else
            d_ord = "order by purchasetype,invdate,invno"
        End If

        ' Subquery of purchase serial numbers having at least one detail line whose taxper names a
        ' tax plan posting to a chosen account; invoices without such a line are left out. tsql
        ' does the same for transfer-ins.
        pcodecon = "SELECT DISTINCT purchasedetail.sno FROM taxplan INNER JOIN purchasedetail ON taxplan.taxname = purchasedetail.taxper WHERE taxplan.account in (" & P_Tax & ")"

        tsql = "SELECT DISTINCT transferindetail.sno FROM taxplan INNER JOIN transferindetail ON taxplan.taxname = transferindetail.taxper WHERE taxplan.account in (" & P_Tax & ")"

        ' The queries use Jet-style # date literals and IIf, so p_Dt1 and p_Dt2 must be text the
        ' database reads as dates. invoicetype 1 shows as CASH and any other value as CREDIT. The
        ' union lists purchases and transfer-ins, applies d_ord to the combined set, and takes
        ' transfer-ins only when postinginaccount is true.
        If qtype = 3 Then
            Psql = "select purchase.sno,sdate,invno,invdate,pcode,total,kotamt,gross,proddis,frieght,remarks,type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,purchasetype.purchasetype,iif(purchase.invoicetype=1,'CASH','CREDIT')  as invtype from purchase left join purchasetype on purchase.purtype = purchasetype.sno where (" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and  Purchase.sno in (" & pcodecon & ")   and purchase.purtype in(" & LTrim(pType) & ")) union all " & "(select transferin.sno,sdate,invno,invdate,pcode,total,kotamt,gross,proddis,frieght,remarks,type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,purchasetype.purchasetype,iif(transferin.invoicetype=1,'CASH','CREDIT')  as invtype from transferin left join purchasetype on transferin.purtype = purchasetype.sno where (" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and Transferin.sno in (" & tsql & ")    and postinginaccount=true)and transferin.purtype in (" & LTrim(pType) & ")) " & d_ord & ""

            purchaseset = Nothing
            purchaseset = New ADODB.Recordset
            purchaseset.Open(Psql, my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf qtype = 1 Then
            Psql = "select Purchase.sno,sdate,invno,invdate,pcode,gross,total,kotamt,proddis,frieght,remarks,roundedoff,type,cashdiscountamount,exciseamt,otheradj,noitem,PurchaseType.PurchaseType,iif(purchase.invoicetype=1,'CASH','CREDIT')  as invtype from purchase left Join PurchaseType on Purchase.PurType = PurchaseType.sno where (" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) And purchase.Purtype in(" & LTrim(pType) & ") and  Purchase.sno in (" & pcodecon & ") " & d_ord & ""

            purchaseset = Nothing
            purchaseset = New ADODB.Recordset
            purchaseset.Open(Psql, my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf qtype = 2 Then
            Psql = "select transferin.sno,sdate,invno,invdate,pcode,gross,total,kotamt ,proddis,frieght,remarks,roundedoff,type,cashdiscountamount,exciseamt,otheradj,noitem,purchasetype.purchasetype,iif(transferin.invoicetype=1,'CASH','CREDIT')  as invtype from transferin left join PurchaseType on Transferin.PurType = PurchaseType.Sno where (" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) And Transferin.purtype in (" & LTrim(pType) & ") and postinginaccount=true  and Transferin.sno in (" & tsql & ")  " & d_ord & ""

            purchaseset = Nothing
            purchaseset = New ADODB.Recordset
            purchaseset.Open(Psql, my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Else
            ' Any other qtype only shows a message; no invoice query is opened for it.
            MsgBox("No Selection !!!!")
        End If

        ' MoveFirst on an empty recordset raises an error, hence the RecordCount guard here and
        ' wherever a recordset is rewound.
        If purchaseset.RecordCount > 0 Then
            purchaseset.MoveFirst()
        End If

        tempstr = ""
        mybatch = ""
        ccnt = 0

        ' When the parameter row holds a non-empty medicinecode, that trimmed text is printed in
        ' the batch column of every invoice. In that case ccnt = 1 stops the pack list from being
        ' rebuilt per invoice.
        If Not IsDBNull(paraset.Fields("medicinecode").Value) Then
            If Len(paraset.Fields("medicinecode").Value) > 0 Then
                mybatch = LTrim(RTrim(paraset.Fields("medicinecode").Value))
                ccnt = 1
            End If
        End If

        Dim tBilledRst As Double
        Dim dcol As Integer
        Dim totald As Double
        Dim drow As Integer
        Dim totkhasgMaxAmntVal As Double
        Dim totkhasTaxValue As Double
        Dim totkhasAmountTot As Double
        Dim totvatAmountTot As Double

        ' Per-account arrays are indexed 1..n in TaxpartySet order, and each figure has three
        ' tiers. tot*, tax_c and curamount hold one invoice and are zeroed per invoice. sub* hold
        ' the current purchase-type group, and g* hold the whole report. The invoice row loop
        ' reads index n + 1, so paz must be at least n + 1.
        Dim curpname(paz) As Object
        Dim totdis_c(paz) As Object
        Dim gdis_c(paz) As Object
        Dim subdis_c(paz) As Object
        Dim totcAmount_c(paz) As Object
        Dim gcAmount_c(paz) As Object
        Dim subcAmount_c(paz) As Object
        Dim totqty_c(paz) As Object
        Dim totvat_c(paz) As Object
        Dim gvat_c(paz) As Object
        Dim subvat_c(paz) As Object
        Dim tax_c(paz) As Object
        Dim gtax_c(paz) As Object
        Dim subtax_c(paz) As Object
        Dim curamount(paz) As Object
        Dim gamount_c(paz) As Object
        Dim subamount_c(paz) As Object

        scol = JS
        rasd = 0
        tmpstring = ""

        totalacbal = 0
        totalbillqty = 0
        totalqty = 0
        totalgross = 0
        khastotalgross = 0
        TotalTax = 0
        AmountTotal = 0
        maintotal = 0
        totaldisc = 0
        totalround = 0
        billgtotalCS = 0
        totalOther = 0
        totalCD = 0
        TotalFrt = 0
        totvatAmountValue = 0
        totalcacbal = 0
        pasmt = 0
        needno = 0

        tCTaxValue = 0
        tcAmountValue = 0
        tVATTaxValue = 0
        tvatAmountValue = 0
        tkhasTaxValue = 0
        tkhasTaxValue = 0
        tkhasgMaxAmntVal = 0
        tcAmountTot = 0
        tvatAmountTot = 0
        ctotalgross = 0
        cAmountTotal_qty = 0
        vattotalgross = 0
        totvatgMaxAmntVal = 0
        tmptotalqty = 0
        vattotalqty_c = 0
        vattotalbillqty_c = 0
        totCKASUMtot = 0
        curow = 0

        If purchaseset.RecordCount > 0 Then
            purchaseset.MoveFirst()
        End If

        ' duno is the purchase type of the current group and kk counts groups seen. firstd is the
        ' first grid row of the current day range, and currentdnt the current day as dd/MM/yy
        ' text.
        Dim duno As String = ""
        Dim kk As Double = 0
        Dim firstd As Long = 0
        Dim currentdnt As String = ""

        If printmode = 0 Then
            rpttitle = "Purchase Register MultiHead From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' pmsSetProcess returns a handle kept in scm, which is handed to pmsCloseProcess once
            ' the report is done.
            scm = pmsSetProcess("Please Wait !!! Preparing Report.....", rpttitle)
        End If

        Dim gross As Double
        Dim billgtotalgross As Double

        ' One pass per invoice. Each pass may first write a day total, a subtotal and a type
        ' header, then writes the invoice row, and finally leaves a new blank row at the bottom of
        ' the grid for the next pass.
        While Not purchaseset.EOF
            ' prd counts invoices for the G TOTAL label; cnt counts invoices in the current day.
            prd = prd + 1
            If daytotal = True Then
                ' A day break happens when this row's formatted choicedate differs from the
                ' previous one. Nothing is written for the very first row, because currentdnt is
                ' still empty.
                If currentdnt = "" Or currentdnt <> Format(CDate(purchaseset.Fields(choicedate).Value), "dd/MM/yy") Then
                    If currentdnt <> "" Then
                        ' A day total is written only when the day had more than one invoice. It
                        ' goes into the blank row left by the last pass and sums each column from
                        ' 11 to Cols - 2 over rows firstd to aa, skipping column Cols - 6. Cells
                        ' are read with Val, so blank or text cells add 0, and column Cols - 2 is
                        ' written unformatted.
                        If cnt > 1 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            scol = myform.MSHFlexGrid1.Rows - 2
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 0, "DAY TOTAL : " & cnt)
                            For dcol = 11 To (myform.MSHFlexGrid1.get_Cols - 2)
                                totald = 0
                                If (dcol <> myform.MSHFlexGrid1.get_Cols - 6) Then
                                    For drow = firstd To aa
                                        totald = totald + Val(myform.MSHFlexGrid1.get_TextMatrix(drow, dcol))
                                    Next
                                    If (dcol <> myform.MSHFlexGrid1.get_Cols - 2) Then
                                        myform.MSHFlexGrid1.set_TextMatrix(scol, dcol, Format(totald, "#######0.00"))
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(scol, dcol, totald)
                                    End If
                                End If
                            Next
                        End If
                        ' firstd moves past the day total, and one more blank row separates days.
                        ' Example: with the last invoice on row 20 (aa = 20), the day total goes
                        ' on row 21, row 22 stays blank, firstd becomes 22 and the next invoice
                        ' lands on row 23.
                        firstd = aa + 2
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    End If
                    currentdnt = Format(CDate(purchaseset.Fields(choicedate).Value), "dd/MM/yy")
                    cnt = 0
                End If
            End If
            cnt = cnt + 1

            ' The invoice goes on the grid's last row, the blank one left by the previous pass. aa
            ' keeps this start row as the end of the next day total range.
            scol = myform.MSHFlexGrid1.Rows - 1

            RecNoSpace = RecNoSpace + 1
            aa = scol
            ' A purchase-type change closes the previous group. When that group had more than one
            ' invoice (pmode > 1), a bold TOTAL row with its count and subtotals is added. The new
            ' type name is then written as a header in column 0. Because kk counts groups, the
            ' first group gets a header but no preceding subtotal.
            If Not IsDBNull(pType) Then
                If duno <> IIf(Not IsDBNull(purchaseset.Fields("purchasetype").Value), purchaseset.Fields("purchasetype").Value, "") Then
                    If kk > 0 Then
                        If pmode > 1 Then
                            scol = scol + 1
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            ' Cell formatting such as Cellfontbold acts on the grid's current
                            ' cell, so Row and col are set before each bolded cell is written.
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = 1
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 1, "TOTAL : " & LTrim(RTrim(Str(pmode))))
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = 11
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 11, Format(tCTaxValue, "########0.00"))
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = 12
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 12, Format(tcAmountValue, "########0.00"))
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = 13
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 13, Format(tVATTaxValue, "########0.00"))
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = 14
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 14, Format(tvatAmountValue, "########0.00"))
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = 15
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 15, Format(tkhasTaxValue, "########0.00"))
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = 16
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 16, Format(tkhasgMaxAmntVal, "########0.00"))
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = 17
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 17, Format(tcAmountTot, "########0.00"))
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = 18
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, 18, Format(tvatAmountTot, "########0.00"))

                            ' Subtotal account blocks use the invoice row layout: starting at
                            ' column ccl + 1, with five columns per account, or six when t_qty_c =
                            ' 1, leaving the quantity column empty here. ccl still holds 18 from
                            ' the previous invoice.
                            If TaxpartySet.RecordCount > 0 Then
                                TaxpartySet.MoveFirst()
                            End If

                            colno = 1
                            colno2 = 1

                            While Not TaxpartySet.EOF
                                myform.MSHFlexGrid1.Row = scol
                                myform.MSHFlexGrid1.col = (ccl + colno)
                                myform.MSHFlexGrid1.Cellfontbold = True
                                myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno), Format(subtax_c(colno2), "########0.00"))
                                myform.MSHFlexGrid1.Row = scol
                                myform.MSHFlexGrid1.col = (ccl + colno + 1)
                                myform.MSHFlexGrid1.Cellfontbold = True
                                myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno + 1), Format(subvat_c(colno2), "########0.00"))
                                myform.MSHFlexGrid1.Row = scol
                                myform.MSHFlexGrid1.col = (ccl + colno + 2)
                                myform.MSHFlexGrid1.Cellfontbold = True
                                myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno + 2), Format(subcAmount_c(colno2), "########0.00"))
                                myform.MSHFlexGrid1.Row = scol
                                myform.MSHFlexGrid1.col = (ccl + colno + 3)
                                myform.MSHFlexGrid1.Cellfontbold = True
                                myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno + 3), Format(subdis_c(colno2), "########0.00"))
                                myform.MSHFlexGrid1.Row = scol
                                myform.MSHFlexGrid1.col = (ccl + colno + 4)
                                myform.MSHFlexGrid1.Cellfontbold = True
                                myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno + 4), Format(subamount_c(colno2), "########0.00"))
                                TaxpartySet.MoveNext()
                                If t_qty_c = 1 Then
                                    colno = colno + 6
                                Else
                                    colno = colno + 5
                                End If
                                colno2 = colno2 + 1
                            End While

                            ' After the account blocks, colno points at the cash discount column,
                            ' so these subtotals line up under cash discount, freight, other
                            ' adjustment, round off and gross. The step of 2 skips remarks, and
                            ' the last value lands under the invoice's combined taxable-plus-tax
                            ' column.
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = (colno + ccl)
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(ctotalgross, "########0.00"))
                            colno = colno + 1
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = (colno + ccl)
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(cAmountTotal_qty, "########0.00"))
                            colno = colno + 1
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = (colno + ccl)
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(vattotalgross, "########0.00"))
                            colno = colno + 1
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = (colno + ccl)
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(totvatgMaxAmntVal, "########0.00"))
                            colno = colno + 1
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = (colno + ccl)
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(tmptotalqty, "########0.00"))
                            colno = colno + 2
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = (colno + ccl)
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(vattotalqty_c, "########0.00"))
                            colno = colno + 1
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = (colno + ccl)
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(vattotalbillqty_c, "########0.00"))
                            colno = colno + 1
                            myform.MSHFlexGrid1.Row = scol
                            myform.MSHFlexGrid1.col = (colno + ccl)
                            myform.MSHFlexGrid1.Cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(totCKASUMtot, "########0.00"))
                            scol = scol + 1
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            ' The group accumulators and the sub* arrays restart for the next
                            ' purchase type.
                            tCTaxValue = 0
                            tcAmountValue = 0
                            tVATTaxValue = 0
                            tvatAmountValue = 0
                            tkhasTaxValue = 0
                            tkhasTaxValue = 0
                            tkhasgMaxAmntVal = 0
                            tcAmountTot = 0
                            tvatAmountTot = 0
                            ctotalgross = 0
                            cAmountTotal_qty = 0
                            vattotalgross = 0
                            totvatgMaxAmntVal = 0
                            tmptotalqty = 0
                            vattotalqty_c = 0
                            vattotalbillqty_c = 0
                            totCKASUMtot = 0

                            pval = 1
                            If TaxpartySet.RecordCount > 0 Then
                                TaxpartySet.MoveFirst()
                                While Not TaxpartySet.EOF
                                    subtax_c(pval) = 0
                                    subvat_c(pval) = 0
                                    subcAmount_c(pval) = 0
                                    subdis_c(pval) = 0
                                    subamount_c(pval) = 0
                                    pval = pval + 1
                                    TaxpartySet.MoveNext()
                                End While
                            End If
                        End If
                    End If

                    myform.MSHFlexGrid1.set_TextMatrix(scol, 0, purchaseset.Fields("purchasetype").Value)

                    scol = scol + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    duno = purchaseset.Fields("purchasetype").Value
                    kk = kk + 1
                    pmode = 0
                End If
            End If

            ' Each invoice's account figures restart at zero. After this loop pval equals n + 1.
            pval = 1
            If TaxpartySet.RecordCount > 0 Then
                TaxpartySet.MoveFirst()

                While Not TaxpartySet.EOF
                    curpname(pval) = TaxpartySet.Fields("pname").Value
                    totdis_c(pval) = 0
                    totcAmount_c(pval) = 0
                    totvat_c(pval) = 0
                    totqty_c(pval) = 0
                    tax_c(pval) = 0
                    curamount(pval) = 0
                    pval = pval + 1
                    TaxpartySet.MoveNext()
                End While
            End If

            ' pmode counts invoices in the current purchase-type group.
            pmode = pmode + 1
            myform.MSHFlexGrid1.set_TextMatrix(scol, 0, LTrim(purchaseset.Fields("invno").Value))
            ' currentdate holds the invoice serial number, not a date. It is the key for the
            ' detail and billed-quantity queries below, compared as quoted text.
            currentdate = purchaseset.Fields("sno").Value

            myform.MSHFlexGrid1.set_TextMatrix(scol, 1, Format(purchaseset.Fields("invdate").Value, "dd/MM/yy"))
            ' The voucher column joins a prefix to the serial number. Str puts a leading space
            ' before positive numbers, which the trims remove, so serial 145 gives PUR-145 while
            ' tmpstring is empty.
            If purchaseset.Fields("type").Value = "PUR" Then
                myform.MSHFlexGrid1.set_TextMatrix(scol, 2, "PUR-" & LTrim(RTrim(tmpstring)) & RTrim(LTrim(Str(purchaseset.Fields("sno").Value))))
            ElseIf purchaseset.Fields("type").Value = "TIN" Then
                myform.MSHFlexGrid1.set_TextMatrix(scol, 2, paraset.Fields("tinreportword").Value + "-" + RTrim(LTrim(Str(purchaseset.Fields("sno").Value))))
            End If

            myform.MSHFlexGrid1.set_TextMatrix(scol, 3, Format(purchaseset.Fields("sdate").Value, "dd/MM/yy"))

            ' ccl briefly holds the party code for the lookup. It is set to 18 further down before
            ' serving as the account column base.
            ccl = purchaseset.Fields("pcode").Value
            PartySet = Nothing
            PartySet = New ADODB.Recordset
            PartySet.Open("select * from party where pcode=" & ccl, my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' When no party matches the code, columns 4 to 10 other than 7 get two-space
            ' placeholders instead of party details.
            If PartySet.RecordCount > 0 Then

                myform.MSHFlexGrid1.set_TextMatrix(scol, 4, PartySet.Fields("pname").Value)

                myform.MSHFlexGrid1.set_TextMatrix(scol, 5, PartySet.Fields("Address1").Value)

                myform.MSHFlexGrid1.set_TextMatrix(scol, 6, PartySet.Fields("city").Value)

                myform.MSHFlexGrid1.set_TextMatrix(scol, 8, PartySet.Fields("dlno").Value)

                myform.MSHFlexGrid1.set_TextMatrix(scol, 9, PartySet.Fields("bstno").Value)

                myform.MSHFlexGrid1.set_TextMatrix(scol, 10, PartySet.Fields("cstno").Value)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(scol, 4, "  ")

                myform.MSHFlexGrid1.set_TextMatrix(scol, 5, "  ")

                myform.MSHFlexGrid1.set_TextMatrix(scol, 6, "  ")

                myform.MSHFlexGrid1.set_TextMatrix(scol, 8, "  ")

                myform.MSHFlexGrid1.set_TextMatrix(scol, 9, "  ")

                myform.MSHFlexGrid1.set_TextMatrix(scol, 10, "  ")
            End If

            myform.MSHFlexGrid1.set_TextMatrix(scol, 7, purchaseset.Fields("invtype").Value)
            gross = 0
            billgtotalgross = 0

            ' gross is total plus kotamt. Purchases put it in column 12 with 0.00 in column 11 and
            ' feed totalgross; transfer-ins do the reverse and feed khastotalgross. Example: total
            ' 1000 and kotamt 50 on a purchase give 1050.00 in column 12.
            If purchaseset.Fields("type").Value = "PUR" Then
                gross = purchaseset.Fields("total").Value + purchaseset.Fields("kotamt").Value
                myform.MSHFlexGrid1.set_TextMatrix(scol, 12, Format(gross, "########0.00"))
                billgtotalgross = 0
                myform.MSHFlexGrid1.set_TextMatrix(scol, 11, Format((billgtotalgross), "#######0.00"))
                totalgross = totalgross + gross
                tcAmountValue = tcAmountValue + gross
            ElseIf purchaseset.Fields("type").Value = "TIN" Then
                gross = purchaseset.Fields("total").Value + purchaseset.Fields("kotamt").Value
                myform.MSHFlexGrid1.set_TextMatrix(scol, 11, Format(gross, "########0.00"))

                khastotalgross = khastotalgross + gross
                tCTaxValue = tCTaxValue + gross
                billgtotalgross = 0
                myform.MSHFlexGrid1.set_TextMatrix(scol, 12, Format(billgtotalgross, "#######0.00"))
            End If

            ' Column 13 starts as proddis and column 14 as zero; both are replaced after the
            ' detail loop when batchtoprint text is present. Column 16 is gross less proddis: 1050
            ' with proddis 30 gives 1020.00, which is added to totaldisc and the group sum.
            myform.MSHFlexGrid1.set_TextMatrix(scol, 13, Format(purchaseset.Fields("proddis").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(scol, 14, Format(0, "########0.00"))

            myform.MSHFlexGrid1.set_TextMatrix(scol, 15, Format(purchaseset.Fields("proddis").Value, "########0.00"))
            pasmt = pasmt + purchaseset.Fields("proddis").Value

            myform.MSHFlexGrid1.set_TextMatrix(scol, 16, Format((gross - purchaseset.Fields("proddis").Value), "########0.00"))

            totaldisc = totaldisc + ((gross) - purchaseset.Fields("proddis").Value)

            tkhasgMaxAmntVal = tkhasgMaxAmntVal + ((gross) - purchaseset.Fields("proddis").Value)

            myform.MSHFlexGrid1.set_TextMatrix(scol, 17, Format(purchaseset.Fields("exciseamt").Value, "########0.00"))
            totalCD = totalCD + purchaseset.Fields("exciseamt").Value
            tcAmountTot = tcAmountTot + purchaseset.Fields("exciseamt").Value

            ' purch stays 0 when the SUM over an invoice with no detail lines returns null.
            ccl = 18
            purch = 0
            If purchaseset.Fields("type").Value = "PUR" Then
                purchasedetailset = Nothing
                purchasedetailset = New ADODB.Recordset
                ' Detail lines are joined to product for prodpack and ordered by pno1; that order
                ' drives the pack list built below.
                purchasedetailset.Open("select purchasedetail.*, product.prodpack from purchasedetail left join product on purchasedetail.pno1=product.pno1 where sno ='" & LTrim(RTrim(currentdate)) & "' order by purchasedetail.pno1", my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Bill_Set = Nothing
                Bill_Set = New ADODB.Recordset
                Bill_Set.Open("select sum(qtybilled) as qtbill from purchasedetail where sno ='" & LTrim(RTrim(currentdate)) & "'", my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                If Not IsDBNull(Bill_Set.Fields("qtbill").Value) Then
                    purch = Bill_Set.Fields("qtbill").Value
                End If
            ElseIf purchaseset.Fields("type").Value = "TIN" Then
                purchasedetailset = Nothing
                purchasedetailset = New ADODB.Recordset
                purchasedetailset.Open("select transferindetail.*,product.prodpack from transferindetail left join product on transferindetail.pno1=product.pno1 where sno ='" & LTrim(RTrim(currentdate)) & "' order by transferindetail.pno1", my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Bill_Set = Nothing
                Bill_Set = New ADODB.Recordset
                Bill_Set.Open("select  sum(qtybilled) as qtbill from transferindetail where sno ='" & LTrim(RTrim(currentdate)) & "'", my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If (Not IsDBNull(Bill_Set.Fields("qtbill").Value)) Then
                    purch = Bill_Set.Fields("qtbill").Value
                End If
            End If

            ' The billed-quantity recordset is closed right after use, since it is reopened for
            ' every invoice.
            If Not IsNothing(Bill_Set) Then

                If Bill_Set.State = ADODB.ObjectStateEnum.adStateOpen Then Bill_Set.Close()

                Bill_Set = Nothing

            End If
            If purchasedetailset.RecordCount > 0 Then

                purchasedetailset.MoveFirst()

            End If

            totakb = 0
            totkasintax = 0
            randtext = ""

            ' Without a parameter medicinecode, the pack list and its last-seen pack restart for
            ' each invoice.
            If ccnt = 0 Then
                tempstr = ""
                mybatch = ""
            End If
            While Not purchasedetailset.EOF

                ' batchtoprint of the form a+b is read as two percentages: a on billed value and b
                ' on what remains. Example: 10 billed at 50 with 10+5 gives 50.00 and (500 - 50) ×
                ' 5 / 100 = 22.50. Format rounds each to two decimals before summing into totakb
                ' and totkasintax. Text without + adds nothing.
                randtext = purchasedetailset.Fields("batchtoprint").Value

                If randtext <> "" Then

                    numb = InStr(randtext, "+")

                    If numb > 0 Then

                        RandRate = Mid(randtext, 1, numb - 1)
                        RandQty = Mid(randtext, numb + 1)

                        rrate = 0
                        rrate = Format((purchasedetailset.Fields("Qtybilled").Value * purchasedetailset.Fields("purchaserate").Value * RandRate) / 100, "########0.00")
                        totakb = totakb + rrate

                        crate = 0
                        crate = Format(((purchasedetailset.Fields("Qtybilled").Value * purchasedetailset.Fields("purchaserate").Value - rrate) * RandQty / 100), "#########0.00")
                        totkasintax = totkasintax + crate
                    End If

                End If

                ' prodpack is appended only when it differs from the previous line's pack. Lines
                ' are ordered by pno1 rather than by pack, so only adjacent repeats are dropped:
                ' packs A, A, B, A give A,B,A.
                If ccnt = 0 Then
                    If tempstr <> IIf(Not IsDBNull(purchasedetailset.Fields("PRODPACK").Value), purchasedetailset.Fields("PRODPACK").Value, "") And Not IsDBNull(purchasedetailset.Fields("PRODPACK").Value) Then
                        If mybatch = "" Then
                            mybatch = mybatch + purchasedetailset.Fields("PRODPACK").Value
                        Else
                            mybatch = mybatch + "," + purchasedetailset.Fields("PRODPACK").Value
                        End If
                        tempstr = ""
                        tempstr = purchasedetailset.Fields("PRODPACK").Value
                    End If
                End If

                kbtot = purchasedetailset.Fields("total").Value + purchasedetailset.Fields("excisecstamt").Value
                todisptotal = purchasedetailset.Fields("discountamount").Value
                tedisp = 0
                taxper = purchasedetailset.Fields("taxper").Value
                tbilledqty = purchasedetailset.Fields("qtybilled").Value
                tfreeqty = purchasedetailset.Fields("qtyfree").Value
                trate = purchasedetailset.Fields("purchaserate").Value
                tdiscount = purchasedetailset.Fields("discountper").Value
                taxratenew = 0
                ' tmrp is orgmrp when that is non-zero, otherwise mrp. It is the base for MRP-type
                ' tax plan rows.
                taxratenew = purchasedetailset.Fields("orgmrp").Value
                If taxratenew <> 0 Then
                    tmrp = taxratenew
                Else
                    tmrp = purchasedetailset.Fields("mrp").Value
                End If

                ' Per-unit duty that is added to rate-based tax bases after being multiplied by
                ' billed quantity.
                tcd = purchasedetailset.Fields("Excise").Value + purchasedetailset.Fields("CstSuffered").Value

                ' Adds the value of free goods at purchase rate for column 18. This must stay
                ' before the MR_GetSaleRate call, which replaces trate. Example: rate 50 with 2
                ' free adds 100.
                PurchaseRate = PurchaseRate + (trate * tfreeqty)
                TaxPlanSet = Nothing
                TaxPlanSet = New ADODB.Recordset
                ' Fetches all plan rows for this line's taxper in orderby order. The order matters
                ' because later rows can build on tax from earlier rows through tpdisp, tedisp and
                ' teddisp.
                TaxPlanSet.Open("select taxplan.* from taxplan where taxname ='" & LTrim(RTrim(taxper)) & "' order by orderby", my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                saleRate = 0
                If Not IsDBNull(purchasedetailset.Fields("actualrate").Value) Then
                    saleRate = Val(purchasedetailset.Fields("actualrate").Value)
                End If

                ' The rate returned by MR_GetSaleRate from actualrate, the purchase rate and the
                ' plan rows becomes the rate for rate-based bases. The plan recordset is then
                ' rewound so the loop below starts at its first row.
                trate = MR_GetSaleRate(saleRate, purchasedetailset.Fields("purchaserate").Value, TaxPlanSet)

                If TaxPlanSet.RecordCount > 0 Then
                    TaxPlanSet.MoveFirst()
                End If
                ' Per-line tax state. tpdisp sums tax across plan rows, tedisp and teddisp hold
                ' earlier tax for surcharge rows, tsched is the current row's tax and ttax its
                ' taxable amount.
                tsched = 0
                ttax = 0
                tsur = 0
                tpdisp = 0
                teddisp = 0
                tBilledRst = 0
                tedisp = 0
                myadd = 0
                While Not TaxPlanSet.EOF
                    myadd = myadd + tpdisp

                    KTax = TaxPlanSet.Fields("taxsur").Value
                    Temoda = TaxPlanSet.Fields("afterbefore").Value
                    Temr = TaxPlanSet.Fields("taxonrate").Value
                    Temf = TaxPlanSet.Fields("taxonfree").Value

                    Temod = TaxPlanSet.Fields("calculateon").Value
                    tlessper = TaxPlanSet.Fields("lessperonamt").Value
                    ' taxonrate picks the base. 1 is rate × quantity, with a percent discount on
                    ' that value. 2 is MRP × quantity, with no discount. 3 backs tax out of MRP
                    ' using 100 / (100 + percent). Free quantity counts only when taxonfree is
                    ' non-zero. Example for 3: MRP 105, 10 units and 5% give 1000.
                    If Temr = 1 Then

                        If Temf = 0 Then
                            rowtemp = trate * tbilledqty
                            TotalQtyWithValue = trate * tbilledqty
                        Else
                            rowtemp = trate * (tbilledqty + tfreeqty)
                            TotalQtyWithValue = trate * (tbilledqty + tfreeqty)
                        End If

                        If tOrgMrp > 0 Then
                            todisptotal = tOrgMrp
                        Else
                            todisptotal = TotalQtyWithValue * tdiscount / 100
                        End If
                    ElseIf Temr = 2 Then

                        If Temf = 0 Then
                            rowtemp = tmrp * tbilledqty
                        Else
                            rowtemp = tmrp * (tbilledqty + tfreeqty)
                        End If
                        todisptotal = 0

                    ElseIf Temr = 3 Then

                        If Temf = 0 Then
                            rowtemp = 100 / (100 + Val(TaxPlanSet.Fields("percent").Value)) * tmrp * tbilledqty
                        Else
                            rowtemp = 100 / (100 + Val(TaxPlanSet.Fields("percent").Value)) * tmrp * (tbilledqty + tfreeqty)
                        End If

                        todisptotal = 0

                    End If

                    ' A calculateon other than 2 taxes the base plus tax from earlier rows of the
                    ' same line. Example: a first row of 5% on 1000 leaves tpdisp at 50, so a
                    ' second such row works on 1050.
                    If Temod = 2 Then
                        rowtemp = rowtemp
                    Else
                        rowtemp = rowtemp + tpdisp
                    End If

                    ' lessperonamt cuts the base by that percent: 1000 with 20 gives 800.
                    If Not tlessper = 0 Then
                        rowtemp = rowtemp - ((rowtemp * tlessper) / 100)
                    End If

                    If Temr = 1 Then
                        If Not tcd = 0 Then
                            rowtemp = rowtemp + (tcd * tbilledqty)
                        End If
                    End If

                    If tquanreduce_a > 0 Then
                        todisptotal = todisptotal - (todisptotal * tquanreduce_a / 100)
                    End If

                    tsched = 0
                    ttotal = rowtemp
                    tBilledRst = ttotal

                    ' A row with a negative percent is skipped entirely, including the account
                    ' update below. Val of non-numeric text gives 0, which passes.
                    If Val(TaxPlanSet.Fields("percent").Value) >= 0 Then

                        ' taxsur 2 rows tax the tax so far rather than the base. They use teddisp
                        ' when calculateon is 2 and tedisp otherwise.
                        If (TaxPlanSet.Fields("taxsur").Value = 2) Then
                            If (Temod = 2) Then
                                tBilledRst = teddisp
                            Else
                                tBilledRst = tedisp
                            End If
                        End If

                        ' ccl holds the rounded taxable amount here, but it is not read again
                        ' before being reset to 18 as the column base.
                        If TaxPlanSet.Fields("afterbefore").Value = 1 Then
                            ccl = CInt(tBilledRst - todisptotal)
                        Else
                            ccl = CInt(tBilledRst)
                        End If

                        ' afterbefore 1 applies the percent after subtracting the discount;
                        ' otherwise it applies to the full amount. taxsur 3 rows go to tspl and
                        ' tbasic and are subtracted from ttotal. Other rows set tsched to their
                        ' tax and ttax to their taxable amount, and add to tpdisp. Example: 1000
                        ' less 100 at 5% gives ttax 900, tsched 45 and ttotal 1045.
                        If TaxPlanSet.Fields("afterbefore").Value = 1 Then

                            If TaxPlanSet.Fields("taxsur").Value = 3 Then
                                tspl = (tedisp - tspl) + ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100)
                                tbasic = tbasic + ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100)
                                ttotal = ttotal - ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100)
                            Else
                                tedisp = ((tedisp - tspl) + ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100))
                                tpdisp = tpdisp + ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100)
                                tsched = ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100)
                                ttotal = ttotal + ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100)
                                ttax = ((tBilledRst - todisptotal))
                            End If
                        Else
                            If TaxPlanSet.Fields("taxsur").Value = 3 Then
                                tspl = (tedisp - tspl) + ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100)
                                tbasic = tbasic + ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100)
                                ttotal = ttotal - ((tBilledRst - todisptotal) * TaxPlanSet.Fields("percent").Value / 100)
                            Else
                                tedisp = ((tedisp - tspl) + ((tBilledRst * TaxPlanSet.Fields("percent").Value / 100)))
                                tpdisp = tpdisp + (tBilledRst * TaxPlanSet.Fields("percent").Value / 100)
                                tsched = (tBilledRst * TaxPlanSet.Fields("percent").Value / 100)
                                ttotal = ttotal + (tBilledRst * TaxPlanSet.Fields("percent").Value / 100)
                                ttax = tBilledRst
                            End If
                        End If
                        ' teddisp captures the running tax at the first row where it becomes
                        ' non-zero, for later calculateon 2 surcharge rows.
                        If teddisp = 0 Then
                            teddisp = tpdisp
                        End If

                        If TaxPlanSet.Fields("taxsur").Value = 1 Then
                            tBilledRst = ttotal
                        ElseIf TaxPlanSet.Fields("taxsur").Value = 3 Then
                            tBilledRst = ttotal
                        End If
                        ' The plan row's account is matched to the selected accounts by pname, not
                        ' by code, and every selected account with that name receives this row's
                        ' amounts.
                        PartySet = Nothing
                        PartySet = New ADODB.Recordset
                        PartySet.Open("select * from party where pcode=" & TaxPlanSet.Fields("account").Value, my1Connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        AccountValue = 0
                        pval = 1
                        If TaxpartySet.RecordCount > 0 Then
                            TaxpartySet.MoveFirst()
                        End If
                        ' Each figure goes to the invoice, group and report tiers together. These
                        ' are tsched as tax, ttax as taxable amount, the line total, and total
                        ' plus excisecstamt less discountamount. Billed quantity is added for the
                        ' invoice tier only.
                        While Not TaxpartySet.EOF

                            If PartySet.Fields("pname").Value = TaxpartySet.Fields("pname").Value Then

                                totdis_c(pval) = totdis_c(pval) + Val(tsched)
                                gdis_c(pval) = gdis_c(pval) + Val(tsched)
                                subdis_c(pval) = subdis_c(pval) + Val(tsched)

                                totcAmount_c(pval) = totcAmount_c(pval) + Val(ttax)
                                gcAmount_c(pval) = gcAmount_c(pval) + Val(ttax)
                                subcAmount_c(pval) = subcAmount_c(pval) + Val(ttax)

                                tax_c(pval) = Val(tax_c(pval)) + Val(purchasedetailset.Fields("total").Value)
                                gtax_c(pval) = Val(gtax_c(pval)) + Val(purchasedetailset.Fields("total").Value)
                                subtax_c(pval) = Val(subtax_c(pval)) + Val(purchasedetailset.Fields("total").Value)

                                totvat_c(pval) = totvat_c(pval) + (Val(purchasedetailset.Fields("total").Value) + Val(purchasedetailset.Fields("excisecstamt").Value)) - Val(purchasedetailset.Fields("discountamount").Value)
                                gvat_c(pval) = gvat_c(pval) + (Val(purchasedetailset.Fields("total").Value) + Val(purchasedetailset.Fields("excisecstamt").Value)) - Val(purchasedetailset.Fields("discountamount").Value)
                                subvat_c(pval) = subvat_c(pval) + (Val(purchasedetailset.Fields("total").Value) + Val(purchasedetailset.Fields("excisecstamt").Value)) - Val(purchasedetailset.Fields("discountamount").Value)

                                totqty_c(pval) = totqty_c(pval) + purchasedetailset.Fields("qtybilled").Value

                                ' calon picks the account amount. 1 adds tax to the line total, 2
                                ' adds it to total plus excisecstamt less discountamount, and any
                                ' other value adds it to the taxable amount. Example for 2: 1000 +
                                ' 20 - 100 + 45 = 965.
                                If calon = 1 Then
                                    curamount(pval) = curamount(pval) + (purchasedetailset.Fields("total").Value + Val(tsched))
                                    gamount_c(pval) = gamount_c(pval) + (purchasedetailset.Fields("total").Value + Val(tsched))
                                    subamount_c(pval) = subamount_c(pval) + (purchasedetailset.Fields("total").Value + Val(tsched))
                                ElseIf calon = 2 Then
                                    curamount(pval) = curamount(pval) + (purchasedetailset.Fields("total").Value + purchasedetailset.Fields("excisecstamt").Value - purchasedetailset.Fields("discountamount").Value + Val(tsched))
                                    gamount_c(pval) = gamount_c(pval) + Format(purchasedetailset.Fields("total").Value + purchasedetailset.Fields("excisecstamt").Value - purchasedetailset.Fields("discountamount").Value + Val(tsched), "")
                                    subamount_c(pval) = subamount_c(pval) + Format(purchasedetailset.Fields("total").Value + purchasedetailset.Fields("excisecstamt").Value - purchasedetailset.Fields("discountamount").Value + Val(tsched), "")
                                Else
                                    curamount(pval) = curamount(pval) + ttax + Val(tsched)
                                    gamount_c(pval) = gamount_c(pval) + ttax + Val(tsched)
                                    subamount_c(pval) = subamount_c(pval) + ttax + Val(tsched)
                                End If

                            End If

                            pval = pval + 1
                            TaxpartySet.MoveNext()
                        End While

                    End If
                    TaxPlanSet.MoveNext()
                End While
                purchasedetailset.MoveNext()
            End While

            ' The detail and plan recordsets are closed per invoice, since both are reopened for
            ' the next one.
            If Not IsNothing(purchasedetailset) Then

                If purchasedetailset.State = ADODB.ObjectStateEnum.adStateOpen Then purchasedetailset.Close()

                purchasedetailset = Nothing

            End If

            If Not IsNothing(TaxPlanSet) Then

                If TaxPlanSet.State = ADODB.ObjectStateEnum.adStateOpen Then TaxPlanSet.Close()

                TaxPlanSet = Nothing

            End If

            If TaxpartySet.RecordCount > 0 Then
                TaxpartySet.MoveFirst()
            End If

            ' randtext holds the last detail line's batchtoprint, so the column 13 and 14 sums
            ' replace proddis only when that line had text. Otherwise proddis, already in column
            ' 13, feeds the totals and column 14 stays 0.
            If Not randtext = "" Then

                myform.MSHFlexGrid1.set_TextMatrix(scol, 13, Format(totakb, "########0.00"))

                myform.MSHFlexGrid1.set_TextMatrix(scol, 14, Format(totkasintax, "########0.00"))

                totvatAmountValue = totvatAmountValue + totakb
                tVATTaxValue = tVATTaxValue + totakb
                totalcacbal = totalcacbal + totkasintax
                tvatAmountValue = tvatAmountValue + totkasintax

            Else
                totvatAmountValue = totvatAmountValue + purchaseset.Fields("proddis").Value
                tVATTaxValue = tVATTaxValue + purchaseset.Fields("proddis").Value

            End If

            myform.MSHFlexGrid1.set_TextMatrix(scol, 18, Format(PurchaseRate, "########0.00"))
            totalfreet = totalfreet + PurchaseRate
            tvatAmountTot = tvatAmountTot + PurchaseRate
            PurchaseRate = 0

            ' Column base for the account blocks: account k starts at column 19 + (k - 1) × step,
            ' where the step is 5 or 6.
            ccl = 18

            colno = 1
            colno2 = colno
            ' The loop runs to pval = n + 1, one block past the last account. The step back after
            ' it makes cash discount start where that extra block began. Example with 3 accounts
            ' and step 5: blocks at 19, 24 and 29, cash discount at 34.
            While colno2 <= pval
                myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, Format(tax_c(colno2), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno + 1, Format(totvat_c(colno2), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno + 2, Format(totcAmount_c(colno2), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno + 3, Format(totdis_c(colno2), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno + 4, Format(curamount(colno2), "########0.00"))

                If t_qty_c = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno + 5, Format(totqty_c(colno2), "########0.0"))
                End If

                ' These are the invoice's sums across accounts of taxable amount and of tax, shown
                ' in trailing columns and then rolled into group and report totals.
                totkhasgMaxAmntVal = totkhasgMaxAmntVal + totcAmount_c(colno2)

                billgkhastotalgross = billgkhastotalgross + totcAmount_c(colno2)

                totkhasTaxValue = totkhasTaxValue + totdis_c(colno2)

                billgvattotalgross = billgvattotalgross + totdis_c(colno2)

                colno2 = colno2 + 1
                If t_qty_c = 1 Then
                    colno = colno + 6
                Else
                    colno = colno + 5
                End If
            End While

            If t_qty_c = 1 Then
                colno = colno - 6
            Else
                colno = colno - 5
            End If

            ' Each trailing amount is added to the report and group totals through Format, so the
            ' totals sum values already rounded to two decimals: 10.456 adds 10.46.
            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, Format(purchaseset.Fields("cashdiscountamount").Value, "########0.00"))
            colno = colno + 1
            billgtotalCS = billgtotalCS + Format((purchaseset.Fields("cashdiscountamount").Value), "########0.00")
            ctotalgross = ctotalgross + Format((purchaseset.Fields("cashdiscountamount").Value), "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, Format(purchaseset.Fields("frieght").Value, "########0.00"))
            colno = colno + 1
            TotalFrt = TotalFrt + Format((purchaseset.Fields("frieght").Value), "########0.00")
            cAmountTotal_qty = cAmountTotal_qty + Format((purchaseset.Fields("frieght").Value), "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, Format(purchaseset.Fields("otheradj").Value, "########0.00"))
            colno = colno + 1
            totalOther = totalOther + Format((purchaseset.Fields("otheradj").Value), "########0.00")
            vattotalgross = vattotalgross + Format((purchaseset.Fields("otheradj").Value), "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, Format(purchaseset.Fields("roundedoff").Value, "########0.00"))
            colno = colno + 1
            totalround = totalround + Format((purchaseset.Fields("roundedoff").Value), "########0.00")
            totvatgMaxAmntVal = totvatgMaxAmntVal + Format((purchaseset.Fields("roundedoff").Value), "########0.00")

            ' This column shows the stored gross field, not the gross computed earlier from total
            ' and kotamt.
            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, Format(purchaseset.Fields("gross").Value, "########0.00"))
            colno = colno + 1
            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, purchaseset.Fields("remarks").Value)
            colno = colno + 1

            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, Format(totkhasgMaxAmntVal, "########0.00"))
            colno = colno + 1

            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, Format(totkhasTaxValue, "########0.00"))
            colno = colno + 1

            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, Format(totkhasgMaxAmntVal + totkhasTaxValue, "########0.00"))
            colno = colno + 1

            myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, purch)
            colno = colno + 1

            myform.MSHFlexGrid1.set_TextMatrix(scol, colno + ccl, mybatch)
            colno = colno + 1

            If Not IsDBNull(purchaseset.Fields("purchasetype").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(scol, ccl + colno, LTrim(RTrim(purchaseset.Fields("purchasetype").Value)))
            End If

            ' The invoice's taxable plus tax feeds the report and group totals, and the invoice
            ' sums are then cleared for the next pass.
            totalacbal = totalacbal + totkhasgMaxAmntVal + totkhasTaxValue
            totCKASUMtot = totCKASUMtot + totkhasgMaxAmntVal + totkhasTaxValue
            totkhasAmountTot = totkhasAmountTot + totkhasgMaxAmntVal
            totvatAmountTot = totvatAmountTot + totkhasTaxValue

            totkhasgMaxAmntVal = 0
            totkhasTaxValue = 0

            ' totalqty and tmptotalqty sum the gross field and are shown under the gross column in
            ' the grand and subtotal rows.
            totalqty = totalqty + purchaseset.Fields("gross").Value
            tmptotalqty = tmptotalqty + purchaseset.Fields("gross").Value

            purchaseset.MoveNext()

            ' Keeping a blank row at the bottom lets the next pass, the day total and the grand
            ' total write into Rows - 1 or Rows - 2.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            scol = scol + 1
        End While

        ' Closes the last day the same way as inside the loop. When a day total row was written,
        ' the grand total goes two rows below it. Without day totals, one blank row is left after
        ' the last invoice.
        If daytotal = True Then
            If cnt > 1 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                scol = myform.MSHFlexGrid1.Rows - 2
                myform.MSHFlexGrid1.set_TextMatrix(scol, 0, "DAY TOTAL : " & cnt)
                For dcol = 11 To (myform.MSHFlexGrid1.get_Cols - 2)
                    totald = 0
                    If (dcol <> myform.MSHFlexGrid1.get_Cols - 6) Then
                        For drow = firstd To aa
                            totald = totald + Val(myform.MSHFlexGrid1.get_TextMatrix(drow, dcol))
                        Next
                        If (dcol <> myform.MSHFlexGrid1.get_Cols - 2) Then
                            myform.MSHFlexGrid1.set_TextMatrix(scol, dcol, Format(totald, "#######0.00"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(scol, dcol, totald)
                        End If
                    End If
                Next
            End If
            scol = scol + 2
        Else
            scol = scol + 1
        End If

        ' The grand total row is yellow, and its label shows the invoice count. CellBackColor,
        ' like bold, acts on the current cell, so Row and col are set before each cell.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(scol, 1, "G TOTAL : " & prd)

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = 11
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, 11, Format(khastotalgross, "########0.00"))

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = 12
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, 12, Format(totalgross, "########0.00"))

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = 13
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, 13, Format(totvatAmountValue, "########0.00"))

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = 14
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, 14, Format(totalcacbal, "########0.00"))

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = 15
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, 15, Format(pasmt, "########0.00"))

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = 16
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, 16, Format(totaldisc, "########0.00"))

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = 17
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, 17, Format(totalCD, "########0.00"))

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = 18
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, 18, Format(totalfreet, "########0.00"))

        ' Grand account blocks use the g* arrays in the same column layout; ccl is still 18 from
        ' the last invoice.
        If TaxpartySet.RecordCount > 0 Then TaxpartySet.MoveFirst()

        colno = 1
        colno2 = 1
        While Not TaxpartySet.EOF

            myform.MSHFlexGrid1.Row = scol
            myform.MSHFlexGrid1.col = (ccl + colno)
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno), Format(gtax_c(colno2), "########0.00"))

            myform.MSHFlexGrid1.Row = scol
            myform.MSHFlexGrid1.col = (ccl + colno + 1)
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno + 1), Format(gvat_c(colno2), "########0.00"))

            myform.MSHFlexGrid1.Row = scol
            myform.MSHFlexGrid1.col = (ccl + colno + 2)
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno + 2), Format(gcAmount_c(colno2), "########0.00"))

            myform.MSHFlexGrid1.Row = scol
            myform.MSHFlexGrid1.col = (ccl + colno + 3)
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno + 3), Format(gdis_c(colno2), "########0.00"))

            myform.MSHFlexGrid1.Row = scol
            myform.MSHFlexGrid1.col = (ccl + colno + 4)
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(scol, (ccl + colno + 4), Format(gamount_c(colno2), "########0.00"))

            TaxpartySet.MoveNext()

            If t_qty_c = 1 Then
                colno = colno + 6
            Else
                colno = colno + 5
            End If
            colno2 = colno2 + 1

        End While

        ' The recordsets are closed once their data is in the grid; the report totals below use
        ' only local sums.
        If Not IsNothing(purchaseset) Then

            If purchaseset.State = ADODB.ObjectStateEnum.adStateOpen Then purchaseset.Close()

            purchaseset = Nothing

        End If

        If Not IsNothing(TaxpartySet) Then

            If TaxpartySet.State = ADODB.ObjectStateEnum.adStateOpen Then TaxpartySet.Close()

            TaxpartySet = Nothing

        End If

        If Not IsNothing(paraset) Then

            If paraset.State = ADODB.ObjectStateEnum.adStateOpen Then paraset.Close()

            paraset = Nothing

        End If

        'REPORT TOTAL
        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = (colno + ccl)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(billgtotalCS, "########0.00"))
        colno = colno + 1

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = (colno + ccl)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(TotalFrt, "########0.00"))
        colno = colno + 1

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = (colno + ccl)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(totalOther, "########0.00"))
        colno = colno + 1

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = (colno + ccl)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(totalround, "########0.00"))
        colno = colno + 1

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = (colno + ccl)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(totalqty, "########0.00"))
        colno = colno + 2

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = (colno + ccl)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(totkhasAmountTot, "########0.00"))
        colno = colno + 1

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = (colno + ccl)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(totvatAmountTot, "########0.00"))
        colno = colno + 1

        myform.MSHFlexGrid1.Row = scol
        myform.MSHFlexGrid1.col = (colno + ccl)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(scol, (colno + ccl), Format(totalacbal, "########0.00"))
        colno = colno + 1

        ' A fresh row is added below the grand total, and its index becomes the return value.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        scol = scol + 1

        If my1Connection.State = ADODB.ObjectStateEnum.adStateOpen Then
            my1Connection.Close()
        End If
        MR_PurchaseRegisterR = scol
        ' The user log receives the form title and at most the first 200 characters of the
        ' caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Ends the progress indicator opened with the handle in scm.
        Call pmsCloseProcess(scm)

        ' Dropping the references and forcing a collection lets the released ADO objects be
        ' reclaimed now rather than at a later collection.
        paraset = Nothing
        purchaseset = Nothing
        purchasedetailset = Nothing
        TaxpartySet = Nothing
        TaxPlanSet = Nothing
        Bill_Set = Nothing
        GC.Collect()
    End Function

End Class
