' Builds a supplier-wise purchase register in the grid of the form passed in, from purchase and
' transfer-in invoice headers, their detail lines and the tax plan each line names. The grid has
' three parts: ten fixed invoice columns, a block of five columns for each party of account type
' 20, and six trailing adjustment and narration columns. Invoices arrive sorted by party name and
' are grouped by it: each supplier gets yellow header rows, one row per invoice, and a bold TOTAL
' row when it has more than one invoice, and a yellow GRAND TOTAL row closes the report. The
' per-party figures come from walking each detail line's tax plan steps in order and adding each
' step's base and tax into invoice, supplier and grand arrays for the party whose name matches the
' step's account. Errors are skipped by On Error Resume Next, and Err is checked by hand only
' after the connection and the main query are opened.
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are pasted between # signs in the SQL, so they must be date text the
    ''' database reads as dates, such as "04/03/2024" month first; cdt1 and cdt2 only feed the
    ''' heading. p_tprod is pasted inside IN ( ), so it must be a comma-separated list of party
    ''' codes, and choicedate is pasted in as the column that is compared with the range. qtype
    ''' picks the source tables. No path assigns the function's result, so it returns Nothing and
    ''' the output is the grid on myform.
    ''' </summary>
    Function PurchaseRegisterSingleCompany(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As Object, ByVal P_TPROD1 As Object, ByVal choicedate As Object, ByVal qtype As Integer, _
                                        ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every failing statement is skipped, so a failure anywhere other than the two explicit
        ' Err checks just passes over that statement while the report carries on.
        On Error Resume Next

        Dim lobjPmsErrorLog As New clsPmsErrorLog
        ' db2 is the one connection for every query here; objprice holds the invoice headers,
        ' objprice1 one invoice's detail lines, objprice2 the account-type-20 parties and
        ' objprice3 one detail line's tax plan steps.
        Dim db2 As New ADODB.Connection
        Dim objprice As New ADODB.Recordset
        Dim objprice1 As New ADODB.Recordset
        Dim objprice2 As New ADODB.Recordset
        Dim objprice3 As New ADODB.Recordset


        db2.Open(constring)
        ' With Resume Next in force, a failed Open does not throw, so Err.Number is read right
        ' after it and the function ends before it touches the form.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        End If
        ' A letterformat of 0 shows the form; any other value hides it, but the grid is still
        ' filled in the same way.
        If letterformat = 0 Then
            myform.Show()

        Else
            myform.Hide()

        End If
        ' The label font is rebuilt from its own name and size, because only the style changes, to
        ' bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Purchase Register (Supplier Detail) Special Report ||"

        If h_cdt1 = cdt1 Then
            ' The heading shows the period day-first with two-digit years, so 1 April 2024 to 31
            ' March 2025 reads "From : 01/04/24 To 31/03/25", followed by today's date in the same
            ' form.
            myform.Label3.Text = "Purchase Register(Supplier Detail) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "  AS ON " & Format(Date.Today, "dd/MM/yy")
        Else
            myform.Label3.Text = "Purchase Register(Supplier Detail) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "  AS ON " & Format(Date.Today, "dd/MM/yy")
        End If
        ' obj1 is the late-bound form that every grid call below goes through; it is dropped only
        ' after the user log has been written.
        Dim obj1 = myform

        Dim ss As String
        Dim s2 As String
        Dim pq As Integer

        Dim aq As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim sadd As String

        ' Each party of account type 20 gets its own block of five columns, in pcode order; tax
        ' plan steps are later matched to these parties by name, and this same order indexes all
        ' the per-party arrays from 1.
        sadd = "select party.* from  party where accounttype=20 order by pcode"
        objprice2 = Nothing
        objprice2 = New ADODB.Recordset
        ' A static cursor is used so that RecordCount gives the real row count, which sizes the
        ' header and accumulator arrays; a forward-only ADO cursor reports -1 instead.
        objprice2.Open(sadd, db2, ADODB.CursorTypeEnum.adOpenStatic)
        pq = objprice2.RecordCount
        ' pq is five columns per party. With 3 parties pq is 15, Rptstr runs from 0 to 36, and the
        ' headers below fill indexes 1 to 31: 10 fixed, 15 per-party and 6 trailing.
        pq = pq * 5
        Dim Rptstr(pq + 21) As String
        ' aq counts headers here, starting at 1; each header's grid column is its index minus 1,
        ' so INV NO is column 0 and FREEVAL is column 9.
        aq = 1
        Rptstr(aq) = "INV NO"
        aq = aq + 1
        Rptstr(aq) = "INVDATE / PARTY"
        aq = aq + 1
        Rptstr(aq) = "REC NO"
        aq = aq + 1
        Rptstr(aq) = "REC DATE"
        aq = aq + 1
        Rptstr(aq) = "STOCK TRS"
        aq = aq + 1
        Rptstr(aq) = "PURCHASE"
        aq = aq + 1
        Rptstr(aq) = "DISC"
        aq = aq + 1
        Rptstr(aq) = "TOTAL"
        aq = aq + 1
        Rptstr(aq) = "EXS & OT"
        aq = aq + 1
        Rptstr(aq) = "FREEVAL"

        If objprice2.RecordCount > 0 Then
            objprice2.MoveFirst()

            ' Each party's five headers are PUR AMT, NET PUR, ON AMT, the party name and ON AMT+
            ' the name; the data loops write their values in exactly this order, five columns
            ' apart per party.
            Do While objprice2.EOF = False
                aq = aq + 1
                Rptstr(aq) = "PUR AMT"
                aq = aq + 1
                Rptstr(aq) = "NET PUR"
                aq = aq + 1
                Rptstr(aq) = "ON AMT"
                aq = aq + 1
                Rptstr(aq) = objprice2.Fields("pname").Value
                aq = aq + 1
                Rptstr(aq) = "ON AMT+" & objprice2.Fields("pname").Value
                objprice2.MoveNext()
            Loop
        End If
        ' The six trailing headers follow the last party block; after NARRATION, aq equals the
        ' total column count, which is 16 plus five per party.
        aq = aq + 1
        Rptstr(aq) = "CASH DISC"
        aq = aq + 1
        Rptstr(aq) = "FREIGHT/OTHER ADJ"
        aq = aq + 1
        Rptstr(aq) = "OTHER ADJ"
        aq = aq + 1
        Rptstr(aq) = "ROUND OFF"
        aq = aq + 1
        Rptstr(aq) = "GROSS"
        aq = aq + 1
        Rptstr(aq) = "NARRATION"
        ' There are three sets of five per-party arrays, indexed 1 to n in party order. pwithp,
        ' qwithq, tpurandtot, qwithp and totwithexc hold the current invoice and are cleared per
        ' invoice. discalc, pwithqs, qwithq0p, qwithq0 and qxwithq hold the current supplier and
        ' are cleared when the supplier changes. pwithexp, texcise, tpurandexc, pwithq and discal
        ' are never cleared and feed the grand total. Sizing by pq gives 5n+1 slots, so the index
        ' n+1 that the per-invoice write loop reaches stays in range.
        Dim sadd00(pq) As String
        Dim pwithp(pq) As Double
        Dim pwithq(pq) As Double
        Dim qwithq(pq) As Double
        Dim tpurandexc(pq) As Double
        Dim tpurandtot(pq) As Double
        Dim texcise(pq) As Double
        Dim qwithp(pq) As Double
        Dim pwithexp(pq) As Double
        Dim totwithexc(pq) As Double
        Dim discal(pq) As Double
        Dim qwithq0(pq) As Double
        Dim pwithq0(pq) As Double
        Dim qwithq0p(pq) As Double
        Dim pwithqc(pq) As Double
        Dim pwithqs(pq) As Double
        Dim qwithqs(pq) As Double
        Dim discalc(pq) As Double
        Dim txwth_dis(pq) As Double
        Dim qxwithq(pq) As Double
        With obj1
            ' Row 0 holds the headers and is the only fixed row. Row 1 stays blank, because data
            ' starts at row 2 once aq is set to 1 and then bumped before the first invoice.
            .MSHFlexGrid1.Rows = 3
            ' The column count is the header count aq, so it grows by five for each party.
            .MSHFlexGrid1.set_Cols(aq)
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.set_ColWidth(0, 1200)
            .MSHFlexGrid1.set_ColWidth(1, 2000)
            .MSHFlexGrid1.set_ColWidth(2, 900)
            .MSHFlexGrid1.set_ColWidth(3, 1100)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColWidth(8, 1500)

            ' In the flex grid, alignment 1 is left-centre and 7 is right-centre, so text columns
            ' 0 to 3 sit left and amount columns from 4 on sit right, in both data and header
            ' cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

            ' Every column from FREEVAL to the last gets the amount width and alignment. This loop
            ' leaves i equal to the column count, but i is assigned again before it is next read.
            For i = 9 To aq - 1
                .MSHFlexGrid1.set_ColWidth(i, 1800)
                .MSHFlexGrid1.set_ColAlignment(i, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            Next
            ' Header text is shifted by one, because Rptstr starts at index 1 while grid columns
            ' start at 0.
            For pc = 0 To aq - 1
                .MSHFlexGrid1.set_TextMatrix(0, pc, Rptstr(pc + 1))
            Next
            ' The last column is NARRATION, so it is made left-aligned and wider than the amount
            ' columns.
            .MSHFlexGrid1.set_ColAlignment(aq - 1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(aq - 1, 1)
            .MSHFlexGrid1.set_ColWidth(aq - 1, 3000)
            Dim st1 As String
            Dim st2 As String
            ' From here on, aq is reused as the grid row being written, not a header count.
            aq = 1
            pc = 0
            Dim billanno As Integer
            billanno = 0
            Dim netpamtp As Double
            Dim netqamt As Double
            Dim ponstkall1 As Double
            ' ss stays empty, so purchase invoice numbers get only the PUR- prefix.
            ss = ""
            Dim gross0 As Double
            Dim gross1 As Double
            Dim pur As Double
            gross1 = 0
            gross0 = 0
            pur = 0
            Dim st3 As String
            Dim k1 As Integer
            Dim k2 As Integer
            ' qtype 1 unions purchases with those transfer-ins whose postinginaccount is true, 2
            ' reads purchases alone and 3 reads every transfer-in in range; any other value shows
            ' a message and stops. Sorting by party name, then invoice date and number, keeps each
            ' supplier's invoices together, and the group-change test below depends on that.
            If qtype = 1 Then
                ' The loop below reads [type] as PUR or TIN to pick the grid columns and the
                ' detail table; rows with any other value get no invoice number and no STOCK TRS
                ' or PURCHASE amount.
                sadd = "(select sno,sdate,invno,invdate,purchase.pcode,total,gross,proddis,frieght,remarks,[type],cashdiscountamount,exciseamt,otheradj,roundedoff,party.pname,party.city,party.bstno,party.cstno from  (purchase left join party on party.pcode=purchase.pcode)  where ((" _
                + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & " # ) and (party.pcode in (" & p_tprod & ")))) union " _
                & " (select sno,sdate,invno,invdate,transferin.pcode,total,gross,proddis,frieght,remarks,[type],cashdiscountamount,exciseamt,otheradj,roundedoff,party.pname,party.city,party.bstno,party.cstno from  (transferin left join party on party.pcode=transferin.pcode)  where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & " # ) and (party.pcode in (" + p_tprod + "))) and postinginaccount=true) order by party.pname,invdate,invno"
            ElseIf qtype = 2 Then
                ' For Purchase
                sadd = "select sno,sdate,invno,invdate,purchase.pcode,total,gross,proddis,frieght,remarks,[type],cashdiscountamount,exciseamt,otheradj,roundedoff,party.pname,party.city,party.bstno,party.cstno from  (purchase left join party on party.pcode=purchase.pcode) where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & " # ) and (party.pcode in (" + p_tprod + "))) order by party.pname,invdate,invno"
            ElseIf qtype = 3 Then
                sadd = "select sno,sdate,invno,invdate,transferin.pcode,total,gross,proddis,frieght,remarks,[type],cashdiscountamount,exciseamt,otheradj,roundedoff,party.pname,party.city,party.bstno,party.cstno from  (transferin left join party on party.pcode=transferin.pcode) where (" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & " # ) and (party.pcode in (" + p_tprod + ")) order by party.pname,invdate,invno"
            Else
                MsgBox("No Selection !!!!")
                If objprice2.State = 1 Then objprice2.Close()
                db2.Close()
                Exit Function
            End If

            objprice = Nothing
            objprice = New ADODB.Recordset
            ' Err is cleared first, so the check below sees only a failure from opening the main
            ' query.
            Err.Clear()
            objprice.Open(sadd, db2, ADODB.CursorTypeEnum.adOpenStatic)
            If Err.Number <> 0 Then
                MsgBox(Err.Description)
                If db2.State = 1 Then db2.Close()
                Exit Function
            End If
            Dim totaaakno As Long
            Dim totalproddis As Double
            Dim totalpursum As Double
            Dim totalgamt As Double
            Dim totalon As Double
            Dim erpcode As Integer
            Dim matchno As Integer

            Dim nval1 As Long
            Dim recpos As Integer
            Dim inc1 As Integer
            Dim lProcess As Integer
            Dim fmrpgp As Double
            ' With no matching invoices, everything down to the grand total is skipped, and the
            ' grid keeps only its header row and blank rows before the log is written.
            If objprice.RecordCount > 0 Then
                objprice.MoveFirst()
                totaaakno = objprice.RecordCount
                Dim pon As Double
                Dim greight As Double
                Dim othertot As Double
                Dim ponstkall As Double
                Dim totalponr As Double
                Dim totaltrpexceamt As Double
                Dim totalcshdis As Double
                Dim totalgrosssum As Double
                Dim tototaroundedoff As Double

                Dim subpur As Double
                Dim substk As Double
                Dim subdis As Double
                Dim subnet As Double
                Dim subexc As Double
                Dim subfree As Double
                Dim subcshdis As Double
                Dim subfrei As Double
                Dim subothadj As Double
                Dim subround As Double
                Dim subgross As Double

                ' The grand sums start at zero here. The supplier sums are cleared at each
                ' supplier change, and that change also fires before the first invoice.
                totalgrosssum = 0
                totalpursum = 0
                totalgamt = 0
                totalponr = 0
                pon = 0
                ponstkall = 0
                totalon = 0
                tototaroundedoff = 0
                totalcshdis = 0
                othertot = 0
                totaltrpexceamt = 0
                greight = 0
                totalproddis = 0
                erpcode = 0
                matchno = 0

                ' This adds the spare row and moves aq to row 2. Every later write is followed by
                ' the same pair of steps, so the grid always holds one empty row below aq.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                aq = aq + 1
                While objprice.EOF = False
                    ' AbsolutePosition is 1 for the first record, which opens the progress window.
                    ' For every later record pmsProcessStatus is polled, and a True result closes
                    ' the recordsets and the connection and ends the report with the grid only
                    ' partly filled.
                    recpos = objprice.AbsolutePosition
                    nval1 = recpos
                    st1 = "Purchase Register(Supplier Detail) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    Dim stest As String
                    If Val(nval1) = 1 Then
                        lProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", st1)
                    Else
                        If pmsProcessStatus(lProcess, "") = True Then
                            If objprice.State = 1 Then objprice.Close()
                            If objprice2.State = 1 Then objprice2.Close()
                            db2.Close()
                            Exit Function
                        End If
                    End If
                    stest = "Gathering Information....."

                    ' Supplier-wise grouping
                    s2 = objprice.Fields("pname").Value
                    ' st2 starts as Nothing, which VB compares as equal to an empty string, so the
                    ' first invoice opens a supplier group unless its party name is empty.
                    If s2 <> st2 Then
                        ' A supplier with a single invoice gets no TOTAL row. inc1 counts the
                        ' previous supplier's invoices, so with 3 invoices the row reads "TOTAL :
                        ' 3".
                        If inc1 > 1 Then

                            With obj1
                                .MSHFlexGrid1.set_TextMatrix(aq, 1, "TOTAL : " & CStr(inc1))
                                ' CellFontBold acts on the current cell, so Row and Col are set
                                ' before each use; CellBackColor further down follows the same
                                ' pattern.
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 1
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, 4, Format(substk, "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 4
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, 5, Format(subpur, "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 5
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, 6, Format(subdis, "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 6
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, 7, Format(subnet, "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 7
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, 8, Format(subexc, "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 8
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, 9, Format(subfree, "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 9
                                .MSHFlexGrid1.CellFontBold = True
                                ' The per-party subtotals are written from column i+1, with i
                                ' still 9 from the last invoice, five columns per party in header
                                ' order: PUR AMT, NET PUR, ON AMT, the party's tax, then ON AMT+.
                                If objprice2.RecordCount > 0 Then
                                    objprice2.MoveFirst()
                                End If

                                k1 = 1
                                k2 = 1
                                Do While objprice2.EOF = False
                                    .MSHFlexGrid1.set_TextMatrix(aq, (i + k1), Format(discalc(k2), "########0.00"))
                                    .MSHFlexGrid1.Row = aq
                                    .MSHFlexGrid1.Col = i + k1
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(aq, (i + k1 + 1), Format(pwithqs(k2), "########0.00"))
                                    .MSHFlexGrid1.Row = aq
                                    .MSHFlexGrid1.Col = i + k1 + 1
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(aq, (i + k1 + 2), Format(qwithq0p(k2), "########0.00"))
                                    .MSHFlexGrid1.Row = aq
                                    .MSHFlexGrid1.Col = i + k1 + 2
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(aq, (i + k1 + 3), Format(qwithq0(k2), "########0.00"))
                                    .MSHFlexGrid1.Row = aq
                                    .MSHFlexGrid1.Col = i + k1 + 3
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(aq, (i + k1 + 4), Format(qxwithq(k2), "########0.00"))
                                    .MSHFlexGrid1.Row = aq
                                    .MSHFlexGrid1.Col = i + k1 + 4
                                    .MSHFlexGrid1.CellFontBold = True
                                    objprice2.MoveNext()
                                    k1 = k1 + 5
                                    k2 = k2 + 1
                                Loop
                                ' After the party blocks, k1 is 5n+1, so the five trailing
                                ' subtotals land in CASH DISC through GROSS; NARRATION gets no
                                ' subtotal.
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (k1 + i)

                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subcshdis, "########0.00"))
                                k1 = k1 + 1

                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (k1 + i)

                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subfrei, "########0.00"))
                                k1 = k1 + 1

                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (k1 + i)

                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subothadj, "########0.00"))
                                k1 = k1 + 1
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (k1 + i)

                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subround, "########0.00"))
                                k1 = k1 + 1
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (k1 + i)

                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subgross, "########0.00"))

                                ' A TOTAL row takes its own grid row, so the new supplier's header
                                ' starts on the row after it.
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                aq = aq + 1
                            End With

                        End If
                        ' The supplier-level party arrays are cleared whether or not a TOTAL row
                        ' was written, so a single-invoice supplier's figures do not carry into
                        ' the next group.
                        If objprice2.RecordCount > 0 Then
                            objprice2.MoveFirst()
                            k2 = 1
                            Do While objprice2.EOF = False
                                discalc(k2) = 0
                                pwithqs(k2) = 0
                                qwithq0p(k2) = 0
                                qwithq0(k2) = 0
                                qxwithq(k2) = 0
                                k2 = k2 + 1
                                objprice2.MoveNext()
                            Loop
                        End If
                        ' The supplier sums and the invoice counter are cleared at the same point,
                        ' for the same reason.
                        subpur = 0
                        substk = 0
                        subdis = 0
                        subnet = 0
                        subexc = 0
                        subfree = 0
                        subcshdis = 0
                        subfrei = 0
                        subothadj = 0
                        subround = 0
                        subgross = 0
                        inc1 = 0
                        ' The supplier header is yellow: the name on its own row, then city, VAT
                        ' number and CST number rows, each added only when its field is not empty.
                        With obj1
                            .MSHFlexGrid1.Row = aq
                            .MSHFlexGrid1.Col = 1
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(aq, 1, objprice.Fields("pname").Value)

                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            aq = aq + 1
                            ' Appending "" turns a Null field into an empty string, so a Null city
                            ' counts as empty and gets no row.
                            If objprice.Fields("city").Value & "" <> "" Then
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 1
                                .MSHFlexGrid1.CellBackColor = Color.Yellow
                                .MSHFlexGrid1.set_TextMatrix(aq, 1, objprice.Fields("city").Value)

                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                aq = aq + 1
                            End If
                            If objprice.Fields("bstno").Value & "" <> "" Then
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellBackColor = Color.Yellow
                                .MSHFlexGrid1.set_TextMatrix(aq, 0, "TIN-VAT:")
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 1
                                .MSHFlexGrid1.CellBackColor = Color.Yellow
                                .MSHFlexGrid1.set_TextMatrix(aq, 1, objprice.Fields("bstno").Value)

                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                aq = aq + 1
                            End If
                            If objprice.Fields("cstno").Value & "" <> "" Then
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellBackColor = Color.Yellow
                                .MSHFlexGrid1.set_TextMatrix(aq, 0, "TIN-CST:")
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = 1
                                .MSHFlexGrid1.CellBackColor = Color.Yellow
                                .MSHFlexGrid1.set_TextMatrix(aq, 1, objprice.Fields("cstno").Value)

                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                aq = aq + 1
                            End If

                        End With
                    End If
                    ' st2 remembers this invoice's party name for the next group-change test.
                    st2 = objprice.Fields("pname").Value

                    ' This clears the invoice-level party arrays. cont10 ends at n+1 and becomes
                    ' the bound for the write loop after the detail lines.
                    Dim cont10 As Integer
                    cont10 = 1
                    If objprice2.RecordCount > 0 Then
                        objprice2.MoveFirst()
                        Do While objprice2.EOF = False
                            sadd00(cont10) = objprice2.Fields("pname").Value
                            pwithp(cont10) = 0
                            qwithq(cont10) = 0
                            tpurandtot(cont10) = 0
                            qwithp(cont10) = 0
                            totwithexc(cont10) = 0
                            cont10 = cont10 + 1
                            objprice2.MoveNext()
                        Loop
                    End If

                    ' Column 0 gets the prefixed invoice number; for example, invno " 123" on a
                    ' PUR row becomes "PUR-123". Any other type leaves column 0 empty.
                    If objprice.Fields("type").Value = "PUR" Then
                        With obj1
                            .MSHFlexGrid1.set_TextMatrix(aq, 0, "PUR-" & LTrim(RTrim(ss)) & LTrim(objprice.Fields("invno").Value))
                        End With
                    ElseIf objprice.Fields("type").Value = "TIN" Then
                        With obj1
                            .MSHFlexGrid1.set_TextMatrix(aq, 0, "TIN-" & LTrim(objprice.Fields("invno").Value))
                        End With
                    End If
                    ' sno is kept as text so the invoice's detail lines can be fetched.
                    st3 = objprice.Fields("sno").Value
                    With obj1
                        ' Column 1 shows the invoice date, column 2 the sno and column 3 the
                        ' sdate, with both dates day-first and two-digit years.
                        .MSHFlexGrid1.set_TextMatrix(aq, 1, Format(objprice.Fields("invdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(aq, 2, RTrim(LTrim(Str(objprice.Fields("sno").Value))))
                        .MSHFlexGrid1.set_TextMatrix(aq, 3, Format(objprice.Fields("sdate").Value, "dd/MM/yy"))
                    End With

                    i = objprice.Fields("pcode").Value

                    ' A PUR total goes in PURCHASE with STOCK TRS shown as 0.00, and a TIN total
                    ' goes in STOCK TRS with PURCHASE as 0.00, each added to its own grand and
                    ' supplier sum; other types fill neither column.
                    If objprice.Fields("type").Value = "PUR" Then
                        With obj1
                            .MSHFlexGrid1.set_TextMatrix(aq, 5, Format(objprice.Fields("total").Value, "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(aq, 4, "0.00")
                        End With
                        ' The sums add the formatted text, so each amount is rounded to two places
                        ' before it is added: two invoices of 1.004 sum to 2.00, not 2.01. Every
                        ' sum built through Format here behaves the same way.
                        totalpursum = totalpursum + Format(objprice.Fields("total").Value, "########0.00")
                        subpur = subpur + Format(objprice.Fields("total").Value, "########0.00")
                    ElseIf objprice.Fields("type").Value = "TIN" Then
                        With obj1
                            .MSHFlexGrid1.set_TextMatrix(aq, 4, Format(objprice.Fields("total").Value, "########0.00"))
                        End With
                        totalgamt = totalgamt + Format(objprice.Fields("total").Value, "########0.00")
                        substk = substk + Format(objprice.Fields("total").Value, "########0.00")

                        With obj1
                            .MSHFlexGrid1.set_TextMatrix(aq, 5, "0.00")

                        End With

                    End If

                    With obj1
                        ' proddis may be Null, and Val of the field plus "" gives 0 for it. TOTAL
                        ' is the invoice total less this discount, so 1000 less 50 gives 950.
                        .MSHFlexGrid1.set_TextMatrix(aq, 6, Format(Val(objprice.Fields("proddis").Value & ""), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(aq, 7, Format(objprice.Fields("total").Value - Val(objprice.Fields("proddis").Value & ""), "########0.00"))

                    End With
                    totalon = totalon + Format(objprice.Fields("total").Value - Val(objprice.Fields("proddis").Value & ""), "########0.00")
                    subnet = subnet + Format(objprice.Fields("total").Value - Val(objprice.Fields("proddis").Value & ""), "########0.00")
                    totalproddis = totalproddis + Format(Val(objprice.Fields("proddis").Value & ""), "########0.00")
                    subdis = subdis + Format(Val(objprice.Fields("proddis").Value & ""), "########0.00")
                    With obj1
                        ' Unlike the other sums, excise is added as the raw field value, without
                        ' rounding through Format.
                        .MSHFlexGrid1.set_TextMatrix(aq, 8, Format(objprice.Fields("exciseamt").Value, "########0.00"))
                    End With
                    totaltrpexceamt = totaltrpexceamt + objprice.Fields("exciseamt").Value
                    subexc = subexc + objprice.Fields("exciseamt").Value

                    i = 13

                    ' PUR invoices read purchasedetail and TIN invoices read transferindetail; the
                    ' sno is trimmed and any apostrophe doubled before it is quoted.
                    If objprice.Fields("type").Value = "PUR" Then
                        sadd = "select purchasedetail.* from  purchasedetail where sno ='" & Replace(LTrim(RTrim(st3)), "'", "''") & "'"
                    ElseIf objprice.Fields("type").Value = "TIN" Then
                        sadd = "select transferindetail.* from  transferindetail where sno ='" & Replace(LTrim(RTrim(st3)), "'", "''") & "'"
                    End If

                    objprice1 = Nothing
                    objprice1 = New ADODB.Recordset
                    objprice1.Open(sadd, db2, ADODB.CursorTypeEnum.adOpenStatic)
                    If objprice1.RecordCount > 0 Then
                        objprice1.MoveFirst()

                    End If
                    ' Each detail line is priced through the tax plan that its taxper names.
                    ' pona_ddp is orgmrp when that is nonzero, otherwise mrp, and a Null qtyfree
                    ' becomes 0 through Val.
                    While objprice1.EOF = False
                        Dim fdisamt As Double
                        Dim disrefper As Double
                        Dim nt99 As String
                        Dim dis_amt As Double
                        Dim taxa_ddp As Double
                        netpamtp = objprice1.Fields("total").Value + objprice1.Fields("excisecstamt").Value
                        dis_amt = objprice1.Fields("discountamount").Value
                        taxa_ddp = 0
                        nt99 = objprice1.Fields("taxper").Value
                        netqamt = objprice1.Fields("qtybilled").Value
                        ponstkall1 = Val(objprice1.Fields("qtyfree").Value & "")
                        Dim pona_ddp As Double
                        Dim rate_ddp As Double
                        Dim disper As Double
                        Dim qtf As Double
                        rate_ddp = objprice1.Fields("purchaserate").Value
                        disper = Val(objprice1.Fields("discountper").Value & "")
                        qtf = 0
                        qtf = objprice1.Fields("orgmrp").Value
                        If qtf <> 0 Then
                            pona_ddp = qtf
                        Else
                            pona_ddp = objprice1.Fields("mrp").Value
                        End If

                        Dim nt35 As Double
                        ' Excise plus CstSuffered per unit, with Null fields counting as 0. It is
                        ' added only to rate-based amounts, times the billed quantity, so 3 per
                        ' unit on 10 units adds 30.
                        nt35 = Val(objprice1.Fields("Excise").Value & "") + Val(objprice1.Fields("CstSuffered").Value & "")
                        ' FREEVAL is the free quantity at the purchase rate, so 2 free at 45.50
                        ' adds 91.00. This line must run before rate_ddp is replaced by
                        ' RG_GetSaleRate below.
                        pur = pur + (ponstkall1 * rate_ddp)
                        ' The named plan's steps come in orderby order, which matters because a
                        ' step can build on the tax of the step before it; each step's account is
                        ' joined to a party to get the name used for matching.
                        sadd = "select taxplan.*,party.pname,party.pcode from  taxplan left join party on party.pcode=taxplan.account where taxname ='" & Replace(LTrim(RTrim(nt99)), "'", "''") & "' order by orderby"
                        objprice3 = Nothing
                        objprice3 = New ADODB.Recordset
                        objprice3.Open(sadd, db2, ADODB.CursorTypeEnum.adOpenStatic)
                        Dim postax As Double
                        Dim actprice As Double
                        actprice = 0

                        ' A Null actualrate leaves actprice at 0.
                        If IsDBNull(objprice1.Fields("actualrate").Value) = False Then
                            actprice = Val(objprice1.Fields("actualrate").Value)
                        End If
                        ' From here on, rate_ddp is whatever RG_GetSaleRate returns for the actual
                        ' rate, the purchase rate and the plan rows; the plan is then rewound to
                        ' its first row before its steps are walked.
                        rate_ddp = RG_GetSaleRate(actprice, objprice1.Fields("purchaserate").Value, objprice3)

                        If objprice3.RecordCount > 0 Then
                            objprice3.MoveFirst()
                        End If
                        Dim amt_ddp As Double
                        Dim pawithtax As Double
                        Dim taxa_dd As Double
                        Dim amtforcal As Double
                        Dim exctaxap_dd As Double
                        Dim tax_ddp As Double
                        Dim ctaxap_dd As Double
                        Dim postaxo As Double
                        Dim newformat As Double
                        Dim taxso_dd As Double
                        Dim taxap_dd As Double
                        Dim tpon_dd As Double
                        Dim tfon_dd As Double
                        Dim taxappon_dd As Double
                        ' These are reset for each detail line, so taxes do not run over from one
                        ' line into the next; postaxo starts at 0, so the first step has no
                        ' earlier tax to add.
                        ctaxap_dd = 0
                        taxa_dd = 0
                        postaxo = 0
                        tax_ddp = 0
                        taxa_ddp = 0
                        postax = 0
                        ' For each step, taxonrate picks the base. With 1 it is the rate times
                        ' billed quantity, or times billed plus free when taxonfree is nonzero,
                        ' and the discount is always figured on billed quantity only. With 2 it is
                        ' the MRP times the same quantity, with no discount. With 3 it is the MRP
                        ' with this step's percent backed out. Any other value keeps the previous
                        ' amount and discount.
                        While objprice3.EOF = False
                            postax = postax + postaxo
                            taxso_dd = objprice3.Fields("taxsur").Value
                            taxap_dd = objprice3.Fields("afterbefore").Value
                            tpon_dd = objprice3.Fields("taxonrate").Value
                            tfon_dd = objprice3.Fields("taxonfree").Value
                            taxappon_dd = objprice3.Fields("calculateon").Value
                            ' Rate 100, 10 billed, 2 free and a 5% discount give an amount of 1000
                            ' with taxonfree 0, or 1200 with taxonfree set, and a discount of 50
                            ' either way, unless fdisamt is above zero.
                            If tpon_dd = 1 Then
                                If tfon_dd = 0 Then
                                    amt_ddp = rate_ddp * netqamt
                                    amtforcal = rate_ddp * netqamt
                                Else
                                    amt_ddp = rate_ddp * (netqamt + ponstkall1)
                                    amtforcal = rate_ddp * netqamt
                                End If
                                If fdisamt > 0 Then
                                    dis_amt = fdisamt
                                Else
                                    dis_amt = (amtforcal * disper) / 100
                                End If
                            ElseIf tpon_dd = 2 Then
                                If tfon_dd = 0 Then
                                    amt_ddp = pona_ddp * netqamt
                                Else
                                    amt_ddp = pona_ddp * (netqamt + ponstkall1)
                                End If
                                dis_amt = 0
                            ElseIf tpon_dd = 3 Then
                                If tfon_dd = 0 Then
                                    ' This backs the percent out of the MRP: an MRP of 112 with
                                    ' percent 12 gives 100 per unit, so 10 units give 1000.
                                    amt_ddp = (((100 / ((100) + Val(objprice3.Fields("percent").Value))) * pona_ddp) * netqamt)
                                Else
                                    amt_ddp = (((100 / ((100) + Val(objprice3.Fields("percent").Value))) * pona_ddp) * (netqamt + ponstkall1))
                                End If
                                dis_amt = 0
                            End If
                            ' postaxo still holds the previous step's tax at this point, because
                            ' it is reset only below. A calculateon of 2 leaves that tax out, and
                            ' any other value adds it, so a later step can be charged on the
                            ' earlier tax.
                            If taxappon_dd = 2 Then
                                amt_ddp = amt_ddp
                            Else
                                amt_ddp = amt_ddp + postaxo
                            End If
                            If tpon_dd = 1 Then
                                If nt35 <> 0 Then
                                    amt_ddp = amt_ddp + (nt35 * netqamt)
                                End If
                            End If
                            If disrefper > 0 Then
                                dis_amt = dis_amt - (dis_amt * disrefper) / 100
                            End If
                            ' postaxo is cleared so it holds only this step's own tax for the
                            ' party matching below.
                            postaxo = 0
                            pawithtax = amt_ddp
                            tax_ddp = pawithtax
                            ' A Null or non-numeric percent gives Val 0 and still passes; a
                            ' negative percent skips both the tax and the party matching for this
                            ' step.
                            If Val(objprice3.Fields("percent").Value) >= 0 Then
                                ' With taxsur 2, the base becomes taxa_ddp, the running tax kept
                                ' for this line, instead of the amount.
                                If (objprice3.Fields("taxsur").Value) = 2 Then
                                    tax_ddp = taxa_ddp
                                End If
                                ' afterbefore 1 charges the percent on the base less the discount,
                                ' and any other value charges it on the full base; on 1000 with a
                                ' 50 discount at 5%, that is 47.50 against 50.00.
                                If (objprice3.Fields("afterbefore").Value) = 1 Then
                                    ' taxsur 3 steps go into exctaxap_dd and fmrpgp and are taken
                                    ' off pawithtax; postaxo stays 0 for them, so they add no tax
                                    ' to the party columns.
                                    If (objprice3.Fields("taxsur").Value) = 3 Then
                                        fmrpgp = (taxa_ddp - fmrpgp) + (((tax_ddp - dis_amt) * objprice3.Fields("percent").Value) / 100)
                                        exctaxap_dd = exctaxap_dd + (((tax_ddp - dis_amt) * objprice3.Fields("percent").Value) / 100)
                                        pawithtax = pawithtax - (((tax_ddp - dis_amt) * objprice3.Fields("percent").Value) / 100)
                                    Else
                                        ' Other steps add their amount to taxa_ddp, postaxo and
                                        ' pawithtax, and ctaxap_dd records the base the tax was
                                        ' charged on, which becomes the party's ON AMT.
                                        taxa_ddp = (taxa_ddp - fmrpgp) + (((tax_ddp - dis_amt) * objprice3.Fields("percent").Value) / 100)
                                        postaxo = postaxo + (((tax_ddp - dis_amt) * objprice3.Fields("percent").Value) / 100)
                                        pawithtax = pawithtax + (((tax_ddp - dis_amt) * objprice3.Fields("percent").Value) / 100)
                                        ctaxap_dd = tax_ddp - dis_amt
                                    End If
                                Else
                                    If (objprice3.Fields("taxsur").Value) = 3 Then
                                        fmrpgp = (taxa_ddp - fmrpgp) + (((tax_ddp - dis_amt) * objprice3.Fields("percent").Value) / 100)
                                        exctaxap_dd = exctaxap_dd + (((tax_ddp - dis_amt) * objprice3.Fields("percent").Value) / 100)
                                        pawithtax = pawithtax - (((tax_ddp - dis_amt) * objprice3.Fields("percent").Value) / 100)
                                    Else
                                        taxa_ddp = (taxa_ddp - fmrpgp) + ((tax_ddp * objprice3.Fields("percent").Value) / 100)
                                        postaxo = postaxo + ((tax_ddp * objprice3.Fields("percent").Value) / 100)
                                        pawithtax = pawithtax + ((tax_ddp * objprice3.Fields("percent").Value) / 100)
                                        ctaxap_dd = tax_ddp
                                    End If
                                End If
                                If (objprice3.Fields("taxsur").Value) = 1 Then
                                    tax_ddp = pawithtax
                                ElseIf (objprice3.Fields("taxsur").Value) = 3 Then
                                    tax_ddp = pawithtax
                                End If
                                ' Each type-20 party whose name equals this step's account party
                                ' gets the step added to its invoice, supplier and grand arrays.
                                ' cont10 runs from 1 to n again and ends at n+1, so the later
                                ' write-loop bound is unchanged.
                                newformat = 0
                                cont10 = 1
                                If objprice2.RecordCount > 0 Then
                                    objprice2.MoveFirst()
                                End If
                                While objprice2.EOF = False
                                    If objprice3.Fields("pname").Value = objprice2.Fields("pname").Value Then
                                        ' Line total 1000, no excisecstamt, discount 50 and 5%
                                        ' after discount give: PUR AMT gains 1000, NET PUR 950, ON
                                        ' AMT 950, the tax column 47.50 and ON AMT+ 997.50, each
                                        ' rounded to two places first.
                                        pwithp(cont10) = pwithp(cont10) + Format(postaxo, "########0.00")
                                        pwithq(cont10) = pwithq(cont10) + Format(postaxo, "########0.00")
                                        qwithq0(cont10) = qwithq0(cont10) + Format(postaxo, "########0.00")

                                        qwithq(cont10) = qwithq(cont10) + Format(ctaxap_dd, "########0.00")
                                        tpurandexc(cont10) = tpurandexc(cont10) + Format(ctaxap_dd, "########0.00")
                                        qwithq0p(cont10) = qwithq0p(cont10) + Format(ctaxap_dd, "########0.00")

                                        qwithp(cont10) = qwithp(cont10) + Format(objprice1.Fields("total").Value, "########0.00")
                                        pwithexp(cont10) = pwithexp(cont10) + Format(objprice1.Fields("total").Value, "########0.00")
                                        discalc(cont10) = discalc(cont10) + Format(objprice1.Fields("total").Value, "########0.00")

                                        tpurandtot(cont10) = tpurandtot(cont10) + Format(objprice1.Fields("total").Value + Val(objprice1.Fields("excisecstamt").Value & "") - objprice1.Fields("discountamount").Value, "########0.00")
                                        texcise(cont10) = texcise(cont10) + Format(objprice1.Fields("total").Value + Val(objprice1.Fields("excisecstamt").Value & "") - objprice1.Fields("discountamount").Value, "########0.00")
                                        pwithqs(cont10) = pwithqs(cont10) + Format(objprice1.Fields("total").Value + Val(objprice1.Fields("excisecstamt").Value & "") - objprice1.Fields("discountamount").Value, "########0.00")

                                        totwithexc(cont10) = totwithexc(cont10) + Format(ctaxap_dd + postaxo, "########0.00")
                                        discal(cont10) = discal(cont10) + Format(ctaxap_dd + postaxo, "########0.00")
                                        qxwithq(cont10) = qxwithq(cont10) + Format(ctaxap_dd + postaxo, "########0.00")

                                    End If
                                    cont10 = cont10 + 1
                                    objprice2.MoveNext()
                                End While
                            End If
                            objprice3.MoveNext()
                        End While
                        ' The plan recordset is closed and released for each detail line, because
                        ' a new one is opened for the next line.
                        If Not IsNothing(objprice3) Then
                            If objprice3.State = 1 Then objprice3.Close()
                            objprice3 = Nothing
                        End If
                        objprice1.MoveNext()
                    End While

                    ' The detail recordset is closed once all of the invoice's lines are done,
                    ' before the invoice row's columns are written.
                    If Not IsNothing(objprice1) Then
                        If objprice1.State = 1 Then objprice1.Close()
                        objprice1 = Nothing
                    End If

                    If objprice2.RecordCount > 0 Then
                        objprice2.MoveFirst()
                    End If
                    ' i is set back to 9 so the party blocks start at column 10; the subtotal and
                    ' grand-total writers read this same value.
                    i = 9
                    k1 = 1
                    k2 = k1

                    With obj1
                        ' FREEVAL for this invoice is the free-goods value summed over its lines;
                        ' pur is then cleared for the next invoice.
                        .MSHFlexGrid1.set_TextMatrix(aq, 9, Format(pur, "########0.00"))
                    End With
                    gross0 = gross0 + pur
                    subfree = subfree + pur
                    pur = 0
                    ' k2 runs up to cont10, which is n+1, so there is one pass more than there are
                    ' parties. That pass writes zeros from index n+1 into CASH DISC through GROSS,
                    ' and stepping k1 back by 5 lets the trailing values overwrite them. With 2
                    ' parties, the blocks fill columns 10 to 19, the extra pass fills 20 to 24,
                    ' and CASH DISC lands on 20.
                    Do While k2 <= cont10
                        With obj1
                            .MSHFlexGrid1.set_TextMatrix(aq, i + k1, Format(qwithp(k2), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(aq, i + k1 + 1, Format(tpurandtot(k2), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(aq, i + k1 + 2, Format(qwithq(k2), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(aq, i + k1 + 3, Format(pwithp(k2), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(aq, i + k1 + 4, Format(totwithexc(k2), "########0.00"))
                            k2 = k2 + 1
                            k1 = k1 + 5
                        End With
                    Loop
                    k1 = k1 - 5

                    With obj1

                        ' The trailing columns hold the invoice header's cash discount, freight,
                        ' other adjustment, rounding and gross, each also added to the grand and
                        ' supplier sums, then the remarks as narration.
                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1, Format(objprice.Fields("cashdiscountamount").Value, "########0.00"))
                    End With
                    k1 = k1 + 1

                    totalcshdis = totalcshdis + Format(objprice.Fields("cashdiscountamount").Value, "########0.00")
                    subcshdis = subcshdis + Format(objprice.Fields("cashdiscountamount").Value, "########0.00")

                    With obj1

                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1, Format(objprice.Fields("frieght").Value, "########0.00"))
                    End With
                    k1 = k1 + 1

                    greight = greight + Format(objprice.Fields("frieght").Value, "########0.00")
                    subfrei = subfrei + Format(objprice.Fields("frieght").Value, "########0.00")

                    With obj1
                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1, Format(objprice.Fields("otheradj").Value, "########0.00"))
                    End With
                    k1 = k1 + 1

                    othertot = othertot + Format(objprice.Fields("otheradj").Value, "########0.00")
                    subothadj = subothadj + Format(objprice.Fields("otheradj").Value, "########0.00")

                    With obj1

                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1, Format(objprice.Fields("roundedoff").Value, "########0.00"))


                    End With
                    k1 = k1 + 1
                    tototaroundedoff = tototaroundedoff + Format(objprice.Fields("roundedoff").Value, "########0.00")
                    subround = subround + Format(objprice.Fields("roundedoff").Value, "########0.00")
                    With obj1
                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1, Format(objprice.Fields("gross").Value, "########0.00"))

                    End With
                    k1 = k1 + 1

                    With obj1
                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1, objprice.Fields("remarks").Value)
                    End With

                    totalgrosssum = totalgrosssum + Format(objprice.Fields("gross").Value, "########0.00")
                    subgross = subgross + Format(objprice.Fields("gross").Value, "########0.00")

                    ' billanno counts invoices for the grand total, and inc1 counts them for the
                    ' current supplier's TOTAL row.
                    billanno = billanno + 1
                    inc1 = inc1 + 1

                    With obj1
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        aq = aq + 1
                    End With

                    objprice.MoveNext()

                End While
                If Not IsNothing(objprice) Then
                    If objprice.State = 1 Then objprice.Close()
                    objprice = Nothing
                End If

                ' The last supplier has no following name change, so its TOTAL row is written
                ' here, under the same rule of more than one invoice.
                If inc1 > 1 Then

                    With obj1
                        .MSHFlexGrid1.set_TextMatrix(aq, 1, "TOTAL : " & CStr(inc1))
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = 1
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(aq, 4, Format(substk, "########0.00"))
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = 4
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(aq, 5, Format(subpur, "########0.00"))
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = 5
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(aq, 6, Format(subdis, "########0.00"))
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = 6
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(aq, 7, Format(subnet, "########0.00"))
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = 7
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(aq, 8, Format(subexc, "########0.00"))
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = 8
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(aq, 9, Format(subfree, "########0.00"))
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = 9
                        .MSHFlexGrid1.CellFontBold = True
                        If objprice2.RecordCount > 0 Then
                            objprice2.MoveFirst()
                        End If
                        With obj1
                            k1 = 1
                            k2 = 1
                            Do While objprice2.EOF = False
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (i + k1)
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, (i + k1), Format(discalc(k2), "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (i + k1 + 1)
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, (i + k1 + 1), Format(pwithqs(k2), "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (i + k1 + 2)
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, (i + k1 + 2), Format(qwithq0p(k2), "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (i + k1 + 3)
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, (i + k1 + 3), Format(qwithq0(k2), "########0.00"))
                                .MSHFlexGrid1.Row = aq
                                .MSHFlexGrid1.Col = (i + k1 + 4)
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(aq, (i + k1 + 4), Format(qxwithq(k2), "########0.00"))
                                objprice2.MoveNext()
                                k1 = k1 + 5
                                k2 = k2 + 1
                            Loop
                            .MSHFlexGrid1.Row = aq
                            .MSHFlexGrid1.Col = (k1 + i)
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subcshdis, "########0.00"))

                            k1 = k1 + 1
                            .MSHFlexGrid1.Row = aq
                            .MSHFlexGrid1.Col = (k1 + i)
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subfrei, "########0.00"))

                            k1 = k1 + 1
                            .MSHFlexGrid1.Row = aq
                            .MSHFlexGrid1.Col = (k1 + i)
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subothadj, "########0.00"))

                            k1 = k1 + 1

                            .MSHFlexGrid1.Row = aq
                            .MSHFlexGrid1.Col = (k1 + i)
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subround, "########0.00"))
                            k1 = k1 + 1

                            .MSHFlexGrid1.Row = aq
                            .MSHFlexGrid1.Col = (k1 + i)
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(subgross, "########0.00"))


                        End With

                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        aq = aq + 1
                    End With

                End If

                ' A blank row separates the last supplier from the grand total.
                With obj1
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    aq = aq + 1
                End With

                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = 1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' The grand total row is yellow rather than bold, and its label counts every
                    ' invoice written, such as "GRAND TOTAL : 12".
                    .MSHFlexGrid1.set_TextMatrix(aq, 1, "GRAND TOTAL : " & LTrim(RTrim(Str(billanno))))
                    billanno = 0
                End With
                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, 4, Format(totalgamt, "########0.00"))
                End With
                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, 5, Format(totalpursum, "########0.00"))
                End With


                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, 6, Format(totalproddis, "########0.00"))
                End With

                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = 7
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, 7, Format(totalon, "########0.00"))
                End With
                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, 8, Format(totaltrpexceamt, "########0.00"))
                End With

                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = 9
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, 9, Format(gross0, "########0.00"))
                End With

                ' The grand per-party totals come from the arrays that are never cleared, in the
                ' same five-column order, with k1 reset so they line up with the headers.
                If objprice2.RecordCount > 0 Then
                    objprice2.MoveFirst()
                End If
                k1 = 1

                k2 = 1

                While objprice2.EOF = False
                    With obj1
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = i + k1
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1, Format(pwithexp(k2), "########0.00"))
                    End With
                    With obj1
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = i + k1 + 1
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1 + 1, Format(texcise(k2), "########0.00"))
                    End With
                    With obj1
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = i + k1 + 2
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1 + 2, Format(tpurandexc(k2), "########0.00"))
                    End With
                    With obj1
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = i + k1 + 3
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1 + 3, Format(pwithq(k2), "########0.00"))
                    End With
                    With obj1
                        .MSHFlexGrid1.Row = aq
                        .MSHFlexGrid1.Col = i + k1 + 4
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(aq, i + k1 + 4, Format(discal(k2), "########0.00"))
                    End With
                    objprice2.MoveNext()
                    k1 = k1 + 5
                    k2 = k2 + 1
                End While
                ' k1 is 5n+1 after the party loop, which puts the five trailing grand totals under
                ' CASH DISC through GROSS.
                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = i + k1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(totalcshdis, "########0.00"))
                End With
                k1 = k1 + 1
                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = i + k1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(greight, "########0.00"))
                End With
                k1 = k1 + 1
                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = i + k1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(othertot, "########0.00"))
                End With
                k1 = k1 + 1
                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = i + k1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(tototaroundedoff, "########0.00"))
                End With
                k1 = k1 + 1
                With obj1
                    .MSHFlexGrid1.Row = aq
                    .MSHFlexGrid1.Col = i + k1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(aq, k1 + i, Format(totalgrosssum, "########0.00"))
                End With
            End If
            ' The party recordset is closed here, after its last use by the grand total.
            If Not IsNothing(objprice2) Then
                If objprice2.State = 1 Then objprice2.Close()
                objprice2 = Nothing
            End If
            ' The user log gets the form caption, the first 200 characters of the heading, the
            ' connection string and the operator, so obj1 must still be set at this point.
            WriteUserlog(obj1.Text, Mid(obj1.Label3.Text, 1, 200), constring, LoginOperator)

            If Not IsNothing(objprice2) Then
                If objprice2.State = 1 Then objprice2.Close()
                objprice2 = Nothing
            End If

            ' This closes the progress window opened for the first invoice; with no invoices,
            ' lProcess is still 0.
            pmsCloseProcess(lProcess)
            ' Only the local reference is dropped; the form and its filled grid stay with the
            ' caller.
            obj1 = Nothing

            ' The connection is closed only after every recordset that used it has been closed.
            db2.Close()
            objprice = Nothing
            objprice2 = Nothing
            objprice1 = Nothing
            objprice3 = Nothing

            ' A garbage collection is forced once all the ADO references have been set to Nothing.
            System.GC.Collect()
            Exit Function


        End With
    End Function

End Class
