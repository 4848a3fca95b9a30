' Builds a party-wise due-date interest grid on the supplied form from sales, transfers-out or
' both, covering invoices whose gross still exceeds the paid amount. One query, chosen by qtype,
' returns rows already sorted by party name, invoice date and invoice number, and a single pass
' over them writes the grid. Each time the party name changes, a three-row header is written. Each
' invoice whose party rate is positive gets one detail row, and each party gets a subtotal,
' followed at the end by a grand total. The interest and total due for each invoice come from
' nk_ReturnInterenst_Original as one "::"-separated string.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are placed as text between # delimiters in the SQL, while cdt1 and cdt2 are
    ''' used only for the label and, through cdt2, as the as-of date given to the interest helper.
    ''' P_TPROD1 is placed raw inside IN(...), so it must already be a comma list of codes.
    ''' </summary>
    Sub NK_interest_DueDate_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal INTEREST_TYPE As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim v_Connection As New ADODB.Connection
        v_Connection.Open(constring)

        Dim strsql, cuparty As String
        Dim interestrate As Double
        Dim prod_qty_price As Double
        Dim interest As Long
        Dim invstring As String

        myform.Text = "PARTY WISE DUE DATE INTEREST"
        ' When cdt1 equals h_cdt1 the label starts one day later, so a cdt1 of 31/03 prints
        ' FROM:01/04; otherwise cdt1 is printed as is. The As On part is always today's date, not
        ' cdt2.
        If cdt1 = h_cdt1 Then
            CType(myform.Label3, Object).Font = New System.Drawing.Font(CType(myform.Label3, Object).Font.name.ToString(), CType(CType(myform.Label3, Object).Font.size, Single), System.Drawing.FontStyle.Bold)
            CType(myform.Label3, Object).Text = "PARTY WISE DUE DATE INTEREST FROM:" & Format(cdt1.AddDays(1), "dd/MM/yyyy") & " To:" & Format(cdt2, "dd/MM/yyyy") & " As On:" & Format(Date.Today, "dd/MM/yyyy")
        Else
            CType(myform.Label3, Object).Font = New System.Drawing.Font(CType(myform.Label3, Object).Font.name.ToString(), CType(CType(myform.Label3, Object).Font.size, Single), System.Drawing.FontStyle.Bold)
            CType(myform.Label3, Object).Text = "PARTY WISE DUE DATE INTEREST FROM:" & Format(cdt1, "dd/MM/yyyy") & " To:" & Format(cdt2, "dd/MM/yyyy") & " As On:" & Format(Date.Today, "dd/MM/yyyy")
        End If
        ' Row 0 is the fixed header and row 1 stays blank, so data starts at row 2. Every write
        ' below is followed by Rows+1 and TrnRow+1, which keeps Rows equal to TrnRow+1 and makes
        ' sure the row about to be written already exists.
        CType(myform.MSHFlexGrid1, Object).Rows = 3
        CType(myform.MSHFlexGrid1, Object).set_Cols(9)
        CType(myform.MSHFlexGrid1, Object).fixedRows = 1
        Dim Wdt As Integer

        Wdt = 0
        ' The nine headers fill columns 0 to 8 in the same order the detail rows write them. The
        ' text columns share one alignment value and the amount columns another.
        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(0, Wdt, "INVNO")
        CType(myform.MSHFlexGrid1, Object).set_ColWidth(Wdt, 1000)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignment(Wdt, 1)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignmentFixed(Wdt, 1)
        Wdt = Wdt + 1
        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(0, Wdt, "INV DATE")
        CType(myform.MSHFlexGrid1, Object).set_ColWidth(Wdt, 1200)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignment(Wdt, 1)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignmentFixed(Wdt, 1)
        Wdt = Wdt + 1
        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(0, Wdt, "DUE DATE")
        CType(myform.MSHFlexGrid1, Object).set_ColWidth(Wdt, 2000)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignment(Wdt, 1)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignmentFixed(Wdt, 1)
        Wdt = Wdt + 1
        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(0, Wdt, "AMT")
        CType(myform.MSHFlexGrid1, Object).set_ColWidth(Wdt, 1600)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignment(Wdt, 7)
        Wdt = Wdt + 1
        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(0, Wdt, "PAID")
        CType(myform.MSHFlexGrid1, Object).set_ColWidth(Wdt, 1600)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignment(Wdt, 7)
        Wdt = Wdt + 1
        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(0, Wdt, "BAL")
        CType(myform.MSHFlexGrid1, Object).set_ColWidth(Wdt, 1600)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignment(Wdt, 7)
        Wdt = Wdt + 1
        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(0, Wdt, "INST RATE")
        CType(myform.MSHFlexGrid1, Object).set_ColWidth(Wdt, 1300)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignment(Wdt, 7)
        Wdt = Wdt + 1
        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(0, Wdt, "INST AMT")
        CType(myform.MSHFlexGrid1, Object).set_ColWidth(Wdt, 1600)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignment(Wdt, 7)
        Wdt = Wdt + 1
        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(0, Wdt, "TOTAL DUE AMT")
        CType(myform.MSHFlexGrid1, Object).set_ColWidth(Wdt, 2000)
        CType(myform.MSHFlexGrid1, Object).set_ColAlignment(Wdt, 7)
        Wdt = Wdt + 1

        myform.Show()
        Dim totprodsoldpty, totprodgrosspty, totprodpaidpty, totprodinstamtpty, totprodintamtpty As Double
        Dim totprodsoldacc, totprodgrossacc, totprodpaidacc, totprodinstamtacc, totprodintamtacc As Double
        Dim totproddue_duedate, totproddueacc_duedate, totproddueparty_duedate As Double
        Dim invnetamt, invintamt As Double
        Dim pname As String
        Dim record() As String
        Dim TrnRow As Integer
        Dim rRESULST As ADODB.Recordset
        Wdt = 0
        ' pname holds the previous party name and starts as Nothing, which VB compares as equal to
        ' an empty name. The first record therefore counts as a party change unless its own name
        ' is empty.
        TrnRow = 2
        rRESULST = New ADODB.Recordset


        ' qtype 1 reads sales, 2 reads transfers-out and 3 reads both through UNION; any other
        ' value builds no query. Every part keeps only rows whose party code is in P_TPROD1, whose
        ' due date lies between p_Dt1 and p_Dt2 inclusive, whose invoicetype is not 1 and whose
        ' gross exceeds paid.
        If qtype = 1 Then
            strsql = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city," _
                    & "party.interestrate AS INTRATE " _
                    & "FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) " & "WHERE  PARTY.PCODE IN(" _
                    & P_TPROD1 & ") AND SALE.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 _
                    & "# and sale.invoicetype<>1  AND sale.gross > sale.paid  " & "ORDER BY PARTY.PNAME,SALE.INVDATE,sale.invno"
        ElseIf qtype = 2 Then
            strsql = "SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city," _
                    & "party.interestrate AS INTRATE " _
                    & "FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) " & "WHERE  PARTY.PCODE IN(" _
                    & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 _
                    & "# and transferout.invoicetype<>1 AND transferout.gross > transferout.paid  " & " " & "ORDER BY PARTY.PNAME,TRANSFEROUT.INVDATE,TRANSFEROUT.invno"
        ElseIf qtype = 3 Then
            strsql = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city," _
                    & "party.interestrate AS INTRATE " _
                    & "FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) " & "WHERE  PARTY.PCODE IN(" _
                    & P_TPROD1 & ") AND SALE.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 _
                    & "# and sale.invoicetype<>1 AND sale.gross > sale.paid  "

            ' The union has a single ORDER BY on the output column names, so rows from both tables
            ' interleave by party name, invoice date and number. UNION also drops any row that
            ' matches another in every selected column.
            strsql = strsql & " UNION SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city," _
                    & "party.interestrate AS INTRATE " _
                    & "FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) " & "WHERE  PARTY.PCODE IN(" _
                    & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 _
                    & "# and transferout.invoicetype<>1 AND transferout.gross > transferout.paid  " & " " & "ORDER BY PNAME,INVDATE,invno"
        End If
        ' A static cursor is used so that RecordCount returns the real number of rows rather than
        ' -1.
        rRESULST.Open(strsql, v_Connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rRESULST.RecordCount > 0 Then
            rRESULST.MoveFirst()
            invstring = "Interest On Due Date " & CStr(cdt1) & " To " & CStr(cdt2)

            Do Until rRESULST.EOF
                cuparty = rRESULST.Fields.Item("PNAME").Value
                ' Party changes are found by comparing names without regard to case, so it is the
                ' query's sort by name that keeps each party's invoices together. On a change, the
                ' previous party's subtotal is written only if that party had at least one detail
                ' row. Its sums are then added into the grand totals and reset.
                If UCase(cuparty) <> UCase(pname) Then
                    If totprodsoldpty > 0 Then
                        'Party total
                        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 2, "TOTAL: " & CStr(Val(totprodsoldpty)))
                        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 3, Format(totprodgrosspty, "#######0.00"))
                        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 4, Format(totprodpaidpty, "#######0.00"))
                        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 5, Format(totprodinstamtpty, "#######0.00"))
                        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 7, Format(totprodintamtpty, "#######0.00"))
                        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 8, Format(totproddue_duedate, "#######0.00"))
                        CType(myform.MSHFlexGrid1, Object).Rows = CType(myform.MSHFlexGrid1, Object).Rows + 1
                        TrnRow = TrnRow + 1
                    End If

                    totprodsoldacc = totprodsoldacc + totprodsoldpty
                    totprodgrossacc = totprodgrossacc + totprodgrosspty
                    totprodpaidacc = totprodpaidacc + totprodpaidpty
                    totprodinstamtacc = totprodinstamtacc + totprodinstamtpty
                    totprodintamtacc = totprodintamtacc + totprodintamtpty
                    totproddueacc_duedate = totproddueacc_duedate + totproddue_duedate
                    totprodsoldpty = 0
                    totprodgrosspty = 0
                    totprodpaidpty = 0
                    totprodinstamtpty = 0
                    totprodintamtpty = 0
                    totproddue_duedate = 0

                    ' Name, address and city are each written in column 2 on a row of their own,
                    ' and only for a party with a positive rate. Parties at zero get no header,
                    ' and their invoices are skipped below as well.
                    If rRESULST.Fields.Item("intrate").Value > 0 Then
                        CType(myform.MSHFlexGrid1, Object).Row = TrnRow
                        CType(myform.MSHFlexGrid1, Object).Col = 2
                        CType(myform.MSHFlexGrid1, Object).CellBackColor = System.Drawing.Color.Yellow
                        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 2, rRESULST.Fields.Item("PNAME").Value)

                        Wdt = Wdt + 1
                        CType(myform.MSHFlexGrid1, Object).Rows = CType(myform.MSHFlexGrid1, Object).Rows + 1
                        TrnRow = TrnRow + 1
                        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 2, rRESULST.Fields.Item("ADDRESS1").Value)
                        Wdt = Wdt + 1
                        CType(myform.MSHFlexGrid1, Object).Rows = CType(myform.MSHFlexGrid1, Object).Rows + 1
                        TrnRow = TrnRow + 1
                        CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 2, rRESULST.Fields.Item("CITY").Value)
                        Wdt = Wdt + 1
                        CType(myform.MSHFlexGrid1, Object).Rows = CType(myform.MSHFlexGrid1, Object).Rows + 1
                        TrnRow = TrnRow + 1
                    End If
                End If
                pname = rRESULST.Fields.Item("PNAME").Value
                Wdt = 0
                invintamt = 0
                invnetamt = 0
                interest = 0
                prod_qty_price = 0
                invnetamt = Val(rRESULST.Fields.Item("GROSS").Value)
                ' A null rate becomes 0, so such invoices produce no row and add to no total.
                interestrate = IIf(Not IsDBNull(rRESULST.Fields.Item("intrate").Value), rRESULST.Fields.Item("intrate").Value, 0)
                totproddueparty_duedate = 0
                invstring = ""
                'INTEREST
                If interestrate > 0 Then
                    ' The helper receives the invoice number, cdt2, the due date, the gross, the
                    ' rate and INTEREST_TYPE, and returns total::interest. For example, a result
                    ' of 1100::100 gives a total due of 1100 and interest of 100.
                    invstring = nk_ReturnInterenst_Original(rRESULST.Fields.Item("INVNO").Value, cdt2, rRESULST.Fields.Item("DUEDATE").Value, invnetamt, interestrate, INTEREST_TYPE, totproddueparty_duedate, constring)
                    record = Split(invstring, "::")
                    totproddueparty_duedate = record(0)
                    invintamt = record(1)

                    CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, Wdt, rRESULST.Fields.Item("INVNO").Value)
                    Wdt = Wdt + 1
                    CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, Wdt, Format(rRESULST.Fields.Item("INVDATE").Value, "dd/MM/yy"))
                    Wdt = Wdt + 1
                    CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, Wdt, Format(rRESULST.Fields.Item("DUEDATE").Value, "dd/MM/yy"))
                    Wdt = Wdt + 1
                    CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, Wdt, Format(rRESULST.Fields.Item("GROSS").Value, "##########0.00"))
                    Wdt = Wdt + 1
                    ' invnetamt becomes total due minus interest, so 1100 minus 100 gives 1000. It
                    ' is not shown on the detail row, which shows gross minus paid in column 5.
                    ' Instead it feeds column 5 of the party and grand totals.
                    invnetamt = Val(totproddueparty_duedate - invintamt)
                    CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, Wdt, Format(rRESULST.Fields.Item("paid").Value, "###########0.00"))
                    Wdt = Wdt + 1
                    CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, Wdt, Format(rRESULST.Fields.Item("GROSS").Value - rRESULST.Fields.Item("paid").Value, "###########0.00"))
                    Wdt = Wdt + 1
                    CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, Wdt, rRESULST.Fields.Item("INTRATE").Value & "%")
                    Wdt = Wdt + 1
                    prod_qty_price = totproddueparty_duedate
                    CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, Wdt, Format(invintamt, "##########0.00"))
                    Wdt = Wdt + 1
                    CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, Wdt, Format(prod_qty_price, "##########0.00"))
                    Wdt = Wdt + 1


                    ' Party sums follow the columns: gross to column 3, paid to column 4,
                    ' invnetamt to column 5, interest to column 7 and total due to column 8.
                    ' totprodsoldpty counts detail rows, and a positive count is what makes a
                    ' subtotal appear.
                    totprodgrosspty = totprodgrosspty + rRESULST.Fields.Item("GROSS").Value
                    totprodpaidpty = totprodpaidpty + rRESULST.Fields.Item("paid").Value
                    totprodinstamtpty = totprodinstamtpty + invnetamt
                    totprodintamtpty = totprodintamtpty + invintamt
                    totproddue_duedate = totproddue_duedate + prod_qty_price
                    totprodsoldpty = totprodsoldpty + 1

                    CType(myform.MSHFlexGrid1, Object).Rows = CType(myform.MSHFlexGrid1, Object).Rows + 1
                    TrnRow = TrnRow + 1


                End If



                rRESULST.MoveNext()
            Loop
            ' The last party is never followed by a name change, so its subtotal and its roll-up
            ' into the grand totals are done here after the loop.
            If totprodsoldpty > 0 Then
                'Total of the last party
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 2, "TOTAL : " & CStr(Val(totprodsoldpty)))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 3, Format(totprodgrosspty, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 4, Format(totprodpaidpty, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 5, Format(totprodinstamtpty, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 7, Format(totprodintamtpty, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 8, Format(totproddue_duedate, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).Rows = CType(myform.MSHFlexGrid1, Object).Rows + 1
                TrnRow = TrnRow + 1
            End If

            totprodsoldacc = totprodsoldacc + totprodsoldpty
            totprodgrossacc = totprodgrossacc + totprodgrosspty
            totprodpaidacc = totprodpaidacc + totprodpaidpty
            totprodinstamtacc = totprodinstamtacc + totprodinstamtpty
            totprodintamtacc = totprodintamtacc + totprodintamtpty
            totproddueacc_duedate = totproddueacc_duedate + totproddue_duedate

            totprodsoldpty = 0
            totprodgrosspty = 0
            totprodpaidpty = 0
            totprodinstamtpty = 0
            totprodintamtpty = 0
            totproddue_duedate = 0


            'Grand total
            If totprodsoldacc > 0 Then
                ' The grand total is written one row further down, leaving a blank row after the
                ' last subtotal, and only if at least one detail row was written.
                CType(myform.MSHFlexGrid1, Object).Rows = CType(myform.MSHFlexGrid1, Object).Rows + 1
                TrnRow = TrnRow + 1
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 2, "G TOTAL: " & CStr(Val(totprodsoldacc)))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 3, Format(totprodgrossacc, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 4, Format(totprodpaidacc, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 5, Format(totprodinstamtacc, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 7, Format(totprodintamtacc, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).set_TextMatrix(TrnRow, 8, Format(totproddueacc_duedate, "#######0.00"))
                CType(myform.MSHFlexGrid1, Object).Rows = CType(myform.MSHFlexGrid1, Object).Rows + 1
                TrnRow = TrnRow + 1
            End If
        End If

        ' The connection is closed only if it actually opened.
        If v_Connection.State = ADODB.ObjectStateEnum.adStateOpen Then
            v_Connection.Close()
        End If

    End Sub

End Class
