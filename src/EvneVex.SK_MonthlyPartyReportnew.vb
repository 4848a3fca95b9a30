' Fills the given form's grid with a monthly sales report. Each party gets a highlighted heading
' row, then one row per product with a quantity column and an amount column for each month,
' followed by TOTAL(Q), TOTAL(AMT) and AVG(Q) columns. One UNION query is built from a per-month
' SELECT for each label in p_month. Its rows are read ordered by party, group, product and Type,
' and each row goes to the month column whose ColData equals its Type. Running sums are kept in
' the grid's header captions: caption row 0 holds the current party's subtotal and caption row 1
' the grand total, and these become the TOTAL and G TOTAL rows. A last pass fills each TOTAL row's
' average cell, then the form is shown or hidden and the run is logged.
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are read as MM/dd/yyyy text and p_month as comma-separated "MMM yy" labels.
    ''' p_tprod and p_tprod4 are pasted as they stand into SQL IN (...) lists, for party codes and
    ''' company names. P_RTYPE picks the data sources, P_FR = 1 shows free quantity as "qty+free",
    ''' count is the divisor for AVG(Q), and letterformat 0 shows a progress dialog and then the
    ''' form.
    ''' </summary>
    Function SK_MonthlyPartyReportnew(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal count As Integer, ByVal p_tprod As String, ByVal p_tprod4 As String, ByVal P_Date1 As String, ByVal P_Date2 As String, ByVal rcnt As Double, ByVal p_month As String, ByVal P_RTYPE As Object, ByVal h_cdt1 As Object, ByVal P_FR As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim jsno As Object
        Dim catid As Integer
        Dim month_total As Double
        Dim tcd As String
        ' Any statement that fails is skipped and the next one runs with the values already set,
        ' so a failed query or grid call does not end the report.
        On Error Resume Next
        Dim recordcount, k, i, j, j3, j4, month1, month2 As Object
        Dim cat, prod As Object
        Dim catmonth, prodmonth As Object
        Dim rs, irs1 As ADODB.Recordset
        Dim con As ADODB.Connection
        Dim PVAT, cn, cn1, tcount, tcount1 As Object
        Dim P_TQTY As Object
        Dim gname, tgroup, tquantity, tfree, tqty, tamt As Object
        Dim tprod, tpro, tprod1 As Object
        Dim tf, tpcode As Object
        Dim kp, pcaption As Object
        Dim co As Object
        Dim co1, gname1 As Object
        Dim t_ftype As Object
        Dim trw As Object
        Dim tc1, tc2, tc3, tsearch, tmcol, tc4, tc5, tc6, tcnt As Object
        Dim hsplit, hqty, hfree As Object
        Dim gsplit, gqty, gfreeqty As Object
        Dim ttmst As Object
        Dim rec_count As Object
        Dim expense As Double

        Dim pmsErrorLog As New clsPmsErrorLog

        ' P_TQTY is the party-code list that each month query filters on.
        P_TQTY = p_tprod
        Dim myfrom_evnevex As Object = myform

        ' This rearranges MM/dd/yyyy text into dd/MM/yy for the report caption, so "04/01/2023"
        ' becomes "01/04/23". It reads characters at fixed positions, so it depends on that exact
        ' layout.
        month1 = Mid(p_Dt1, 4, 2) & "/" & Mid(p_Dt1, 1, 2) & "/" & Mid(p_Dt1, 9, 2)
        month2 = Mid(p_Dt2, 4, 2) & "/" & Mid(p_Dt2, 1, 2) & "/" & Mid(p_Dt2, 9, 2)
        rs = New ADODB.Recordset
        irs1 = New ADODB.Recordset
        con = New ADODB.Connection
        con.Open(constring)

        Dim gquantity(jsno) As Object
        Dim gfree(jsno) As Object
        Dim gamount(jsno) As Object
        Dim mquantity(jsno) As Object
        Dim mamt(jsno) As Object
        Dim mfree(jsno) As Object

        ' Row 0 is the header and columns 0 to 2 hold name, group and company, so month columns
        ' begin at index 3.
        myfrom_evnevex.MSHFlexGrid1.Rows = 2
        myfrom_evnevex.MSHFlexGrid1.SET_Cols(3)

        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(0, 0, "PARTY / PRODUCT NAME")
        myfrom_evnevex.MSHFlexGrid1.SET_ColWidth(0, 3500)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignment(0, 1)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignmentFixed(0, 1)

        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(0, 1, "GROUP")
        myfrom_evnevex.MSHFlexGrid1.SET_ColWidth(1, 1500)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignment(1, 1)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignmentFixed(1, 1)

        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(0, 2, "COMPANY")
        myfrom_evnevex.MSHFlexGrid1.SET_ColWidth(2, 2000)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignment(2, 1)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignmentFixed(2, 1)

        ' This base query tags its rows with Type '0'. Each month's SELECT is UNIONed onto it in
        ' the loop below, and the transfer-out query in prod is built the same way.
        cat = "SELECT '0' As Type, party.pname As Party, product.pname As Product, product.groupname As Grp, '' As Smonth, " & _
              "Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, " & _
              "Sum(Saledetail.Quantity*Saledetail.Rate-saledetail.discount) AS Amount ,partycomp.pname AS company1 " & _
              "FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
              "INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN product ON " & _
              "saledetail.pno1 = product.pno1) LEFT JOIN party AS partycomp ON partycomp.pcode=product.company " & _
              "Where Val(Party.Pcode) = '0' And Val(Product.Pno1) = '0' and partycomp.pname in ( " & p_tprod4 & " )" & _
              " GROUP BY party.pname, product.pname, product.groupname ,partycomp.pname"

        prod = "SELECT '0' As Type, party.pname As Party, product.pname As Product, product.groupname As Grp," & _
                "'' As Smonth, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, " & _
                "Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amount ,partycomp.pname AS company1 " & _
                "FROM (((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) " & _
                "INNER JOIN party ON Transferout.pcode = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 ) LEFT JOIN party AS partycomp ON partycomp.pcode=product.company " & _
                "Where Val(Party.Pcode) = '0' And Val(Product.Pno1) = '0'and partycomp.pname in ( " & p_tprod4 & " )" & " GROUP BY party.pname, product.pname, product.groupname ,partycomp.pname"
        j3 = 0
        j4 = 1
        jsno = rcnt - 1
        ' The trailing comma makes Split return one empty element past the last label, so UBound
        ' equals the number of labels. "Apr 23,May 23" gives three elements and UBound 2, so j
        ' runs over 0 and 1. An empty p_month still runs the loop once, with a blank label.
        p_month = p_month & ","
        Dim sno, sno1 As Object
        sno = Split(p_month, ",")
        sno1 = UBound(sno)
        For j = 0 To sno1 - 1
            p_month = sno(j)
            j3 = j3 + 1
            ' Each month adds two columns to the right: quantity at co and amount at co+1.
            co = myfrom_evnevex.MSHFlexGrid1.GET_Cols
            myfrom_evnevex.MSHFlexGrid1.SET_Cols(co + 2)

            myfrom_evnevex.MSHFlexGrid1.SET_ColWidth(co, 1220)
            myfrom_evnevex.MSHFlexGrid1.SET_ColAlignment(co, 7)
            myfrom_evnevex.MSHFlexGrid1.SET_ColAlignmentFixed(co, 7)
            myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(0, co, UCase(p_month) & "(Q)")
            ' ColData holds the month's ordinal j4, starting at 1. It matches the Type value of
            ' that month's query rows, so records can later be routed to this column.
            myfrom_evnevex.MSHFlexGrid1.SET_ColData(co, j4)
            ' Header captions act as accumulators. Quantity columns hold "qty,free" and amount
            ' columns hold a plain number, with row 0 for the current party and row 1 for the
            ' grand total.
            myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, co, "0.0,0.0")
            myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(1, co, "0.0,0.0")
            myfrom_evnevex.MSHFlexGrid1.SET_ColWidth(co + 1, 1500)
            myfrom_evnevex.MSHFlexGrid1.SET_ColAlignment(co + 1, 7)
            myfrom_evnevex.MSHFlexGrid1.SET_ColAlignmentFixed(co + 1, 7)
            myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(0, co + 1, "AMT")
            myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, co + 1, "0")
            myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(1, co + 1, "0")

            ' Rows are tagged with Type j4 and the month label. Invoices are matched by formatting
            ' Invdate as 'MMM YY' and comparing with the label, which is why p_month must use that
            ' same form. Single quotes in the label are doubled so it stays a valid SQL literal.
            catmonth = "SELECT '" & j4 & "' As Type, party.pname As Party, " & _
                  "product.pname As Product, product.groupname As Grp, '" & Replace(p_month, "'", "''") & "'" & _
                  " As Smonth, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity)" & _
                  " AS Free, Sum(Saledetail.Quantity*Saledetail.Rate-saledetail.discount) AS Amount ,partycomp.pname AS company1" & _
                  " FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN" & _
                  " party ON sale.pcode = party.pcode) INNER JOIN product ON saledetail.pno1" & _
                  " = product.pno1) LEFT JOIN party AS partycomp ON partycomp.pcode=product.company Where Format(Sale.Invdate,'MMM YY') = '" & Replace(p_month, "'", "''") & "' And Ltrim(rtrim(Party.Pcode)) In (" & P_TQTY & ")" & "and partycomp.pname in ( " & p_tprod4 & " )" & " GROUP BY party.pname, product.pname, product.groupname,partycomp.pname"
            prodmonth = "SELECT '" & j4 & "' As Type, party.pname As Party, " & _
                  "product.pname As Product, product.groupname As Grp, '" & Replace(p_month, "'", "''") & "'" & _
                  " As Smonth, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity)" & _
                  " AS Free, Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amount," & _
                  "partycomp.pname AS company1 FROM (((Transferout INNER JOIN Transferoutdetail " & _
                  "ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.pcode = " & _
                  "party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party AS partycomp ON partycomp.pcode=product.company" & _
                  " Where Format(Transferout.Invdate,'MMM YY') = '" & Replace(p_month, "'", "''") & "' And Ltrim(rtrim(Party.Pcode)) In (" & P_TQTY & ")" & " and partycomp.pname in ( " & p_tprod4 & " )" & " GROUP BY party.pname, product.pname, product.groupname,partycomp.pname"
            ' UNION removes duplicate rows, and each month's rows stay distinct through their own
            ' Type value.
            cat = cat & " UNION " & catmonth
            prod = prod & " UNION " & prodmonth

            j4 = j4 + 1
        Next j
        ' The last three columns are TOTAL(Q) at Cols-3, TOTAL(AMT) at Cols-2 and AVG(Q) at
        ' Cols-1. The code below finds them by these offsets, so any column added after them would
        ' shift every total.
        co = myfrom_evnevex.MSHFlexGrid1.get_Cols
        myfrom_evnevex.MSHFlexGrid1.set_Cols(co + 3)
        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(0, co, "TOTAL(Q)")
        myfrom_evnevex.MSHFlexGrid1.SET_ColWidth(co, 1500)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignment(co, 7)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignmentFixed(co, 7)
        myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, co, "0.0,0.0")
        myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(1, co, "0.0,0.0")
        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(0, co + 1, "TOTAL(AMT)")
        myfrom_evnevex.MSHFlexGrid1.SET_ColWidth(co + 1, 1500)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignment(co + 1, 7)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignmentFixed(co + 1, 7)
        myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, co + 1, "0")
        myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(1, co + 1, "0")

        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(0, co + 2, "AVG(Q)")
        myfrom_evnevex.MSHFlexGrid1.SET_ColWidth(co + 2, 1500)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignment(co + 2, 7)
        myfrom_evnevex.MSHFlexGrid1.SET_ColAlignmentFixed(co + 2, 7)
        myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, co + 2, "0")
        myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(1, co + 2, "0")

        ' trw is the AVG(Q) column index, the last column.
        trw = myfrom_evnevex.MSHFlexGrid1.get_Cols - 1
        ' P_RTYPE 1 and 2 both read sales only, while 3 adds the transfer-out rows. Sorting by
        ' party and product keeps each party's rows together and each product's rows together,
        ' which the change checks below depend on.
        If P_RTYPE = 1 Then
            tcd = cat & " Order By Party,Grp,Product,Type"
        ElseIf P_RTYPE = 2 Then
            tcd = cat & " Order By Party,Grp,Product,Type"
        ElseIf P_RTYPE = 3 Then
            tcd = cat & " Union " & prod & " Order By Party,Grp,Product,Type"
        End If

        ' A static cursor is used so that RecordCount and AbsolutePosition give real values.
        rs.Open(tcd, con, ADODB.CursorTypeEnum.adOpenStatic)
        ' When no records come back, the whole grid-filling block is skipped and only the header
        ' rows remain.
        jsno = rs.RecordCount

        Dim P_TTT As Long
        If jsno > 0 Then
            Dim totrec As Long = rs.RecordCount
            While rs.EOF = False
                ' The progress dialog opens on the first record, and its id is kept in catid. On
                ' every later record the status is polled, and if pmsProcessStatus returns True
                ' the function exits at once.
                If letterformat = 0 Then
                    kp = rs.AbsolutePosition
                    P_TTT = kp
                    pcaption = "Company/Product Wise Debit Register" & cdt1 & " To " & cdt2
                    If Val(P_TTT) = 1 Then
                        catid = pmsSetProcess("Please Wait !!! Preparing Report.....", pcaption)
                    Else
                        If pmsProcessStatus(catid, "") Then
                            Exit Function
                        End If
                    End If
                End If
                tf = rs.Fields("Party").Value
                ' A new party name means the previous party's block is finished. On the first
                ' record tpcode is still unset, so this branch runs and writes the first heading.
                If tf <> tpcode Then
                    ' A TOTAL row is written only when the finished party had two or more
                    ' products. Moving from column 3, j3 alternates: quantity columns take
                    ' "qty,free" from caption row 0 and amount columns take its number, formatted
                    ' with two decimals.
                    If tquantity > 1 Then
                        gname1 = myfrom_evnevex.MSHFlexGrid1.Rows
                        myfrom_evnevex.MSHFlexGrid1.Rows = gname1 + 1
                        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, 0, "TOTAL")

                        j3 = 1
                        For j = 3 To myfrom_evnevex.MSHFlexGrid1.GET_Cols - 1
                            If j3 = 1 Then
                                hsplit = Split(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(0, j), ",")
                                hqty = Val(hsplit(0))
                                hfree = Val(hsplit(1))
                                j3 = 0
                                If P_FR = 1 Then
                                    If Val(hfree) > 0 Then
                                        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Val(hqty) & "+" & Val(hfree))
                                    Else
                                        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Val(hqty))
                                    End If
                                Else
                                    myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Val(hqty))
                                End If
                            Else
                                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Format(Val(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(0, j)), "########0.00"))
                                j3 = 1
                            End If
                        Next

                    End If

                    ' A blank spacer row follows any party that had at least one product.
                    If tquantity > 0 Then
                        gname1 = myfrom_evnevex.MSHFlexGrid1.Rows
                        myfrom_evnevex.MSHFlexGrid1.Rows = gname1 + 1
                    End If
                    ' The party heading row is coloured yellow in column 0. Caption row 0 is then
                    ' reset to "0,0" on every value column, so the next party's subtotal starts
                    ' from zero. Val reads "0,0" as 0 for amount columns too.
                    gname1 = myfrom_evnevex.MSHFlexGrid1.Rows
                    myfrom_evnevex.MSHFlexGrid1.Rows = gname1 + 1
                    myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, 0, rs.Fields("Party").Value)
                    myfrom_evnevex.MSHFlexGrid1.Row = gname1
                    myfrom_evnevex.MSHFlexGrid1.col = 0
                    myfrom_evnevex.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    j3 = 1
                    For j = 3 To myfrom_evnevex.MSHFlexGrid1.GET_Cols - 1
                        myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, j, "0,0")
                    Next
                    ' tquantity counts the products listed under the current party, and tcount
                    ' counts parties for the G TOTAL decision.
                    tquantity = 0
                    tcount = tcount + 1
                End If
                tpcode = rs.Fields("Party").Value
                tprod = rs.Fields("Product").Value
                ' A new product name opens a new grid row. gname1 keeps pointing at this row for
                ' every later record of the same product.
                If tprod <> tpro Then
                    gname1 = myfrom_evnevex.MSHFlexGrid1.Rows
                    myfrom_evnevex.MSHFlexGrid1.Rows = gname1 + 1
                    myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, 0, rs.Fields("Product").Value)
                    myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, 1, rs.Fields("Grp").Value)
                    myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, 2, rs.Fields("company1").Value)
                    tc4 = 0
                    tc5 = 0
                    tc6 = 0
                    ' tc4 to tc6 are this product's quantity, free and amount summed over all
                    ' months, and feed TOTAL(Q) and TOTAL(AMT).
                    tquantity = tquantity + 1
                    j3 = 1
                    ' Every value column from index 3 starts as "0". Within one pass j3 goes from
                    ' 1 to 0 and back to 1, so the "0.0" test does not match.
                    For j = 3 To myfrom_evnevex.MSHFlexGrid1.GET_Cols - 1
                        If j3 = 1 Then
                            myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, "0")
                        End If
                        If j3 = 0 Then
                            myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, "0.0")
                        End If

                        If j3 = 1 Then
                            j3 = 0

                        End If

                        If j3 = 0 Then
                            j3 = 1

                        End If

                    Next
                End If
                tpro = rs.Fields("Product").Value
                t_ftype = rs.Fields("Type").Value

                If Val(t_ftype) <> Val(tprod1) Then
                    tc1 = 0
                    tc2 = 0
                    tc3 = 0
                End If


                t_ftype = rs.Fields("Type").Value
                If Not IsDBNull(rs.Fields("Type").Value) Then
                    ' j4 now holds the record's month ordinal, used to find its column. A null
                    ' Type falls back to 0.
                    j4 = Val(rs.Fields("Type").Value)
                Else
                    j4 = 0
                End If

                ' Null Qty, Free and Amount values count as 0, so a missing sum does not break the
                ' Val arithmetic below.
                If Not IsDBNull(rs.Fields("Qty").Value) Then
                    cn = rs.Fields("Qty").Value
                Else
                    cn = 0
                End If


                If Not IsDBNull(rs.Fields("Free").Value) Then
                    cn1 = Val(rs.Fields("Free").Value)
                Else
                    cn1 = 0
                End If

                If Not IsDBNull(rs.Fields("Amount").Value) Then
                    expense = Val(rs.Fields("Amount").Value)
                Else
                    expense = 0
                End If
                ' tc1 to tc3 hold the month cell's quantity, free and amount, and they are cleared
                ' above whenever the Type check resets them.
                tc1 = Val(tc1) + Val(cn)
                tc2 = Val(tc2) + Val(cn1)
                tc3 = Val(tc3) + Val(expense)
                tc4 = Val(tc4) + Val(cn)
                tc5 = Val(tc5) + Val(cn1)
                tc6 = Val(tc6) + Val(expense)

                ' This finds the quantity column whose ColData equals the record's Type. If none
                ' matches, co1 keeps its previous value.
                For j = 3 To myfrom_evnevex.MSHFlexGrid1.GET_Cols - 1
                    ttmst = myfrom_evnevex.MSHFlexGrid1.GET_ColData(j)
                    If Val(j4) = Val(ttmst) Then
                        co1 = j
                        Exit For
                    End If

                Next

                ' With P_FR = 1 and free stock present, the cell reads "qty+free", for example
                ' "10+2". Otherwise only the quantity appears.
                If P_FR = 1 Then
                    If Val(tc2) > 0 Then
                        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, co1, Val(tc1) & "+" & Val(tc2))
                    Else
                        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, co1, Val(tc1))
                    End If

                Else
                    myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, co1, Val(tc1))
                End If
                ' The amount goes in the column right after the quantity and is shown with two
                ' decimals, so 1234.5 shows as 1234.50.
                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, co1 + 1, Format(Val(tc3), "########0.00"))
                ' The record's quantity and free amounts are added to the party subtotal in
                ' caption row 0. For "5,1" plus qty 10 and free 2, the caption becomes "15,3".
                hsplit = Split(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(0, co1), ",")
                hqty = Val(hsplit(0))
                hfree = Val(hsplit(1))
                hqty = Val(hqty) + Val(cn)
                hfree = Val(hfree) + Val(cn1)
                myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, co1, Val(hqty) & "," & Val(hfree))
                ' The same amounts are added to the grand total in caption row 1, which is never
                ' reset between parties.
                gsplit = Split(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(1, co1), ",")
                gqty = Val(gsplit(0))
                gfreeqty = Val(gsplit(1))
                gqty = Val(gqty) + Val(cn)
                gfreeqty = Val(gfreeqty) + Val(cn1)
                myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(1, co1, Val(gqty) & "," & Val(gfreeqty))

                ' The amount column's party and grand captions each grow by this record's amount.
                myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, co1 + 1, Val(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(0, co1 + 1)) + Val(expense))
                myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(1, co1 + 1, Val(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(1, co1 + 1)) + Val(expense))

                ' The same cell-and-caption update is repeated for TOTAL(Q) and TOTAL(AMT), using
                ' the product's running sums tc4 to tc6.
                co1 = myfrom_evnevex.MSHFlexGrid1.get_Cols - 3
                If P_FR = 1 Then
                    If Val(tc5) > 0 Then
                        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, co1, Val(tc4) & "+" & Val(tc5))
                    Else
                        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, co1, Val(tc4))
                    End If
                Else
                    myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, co1, Val(tc4))
                End If
                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, co1 + 1, Format(Val(tc6), "########0.00"))
                ' AVG(Q) is TOTAL(Q) divided by count. Val stops at "+", so "24+3" over count 12
                ' gives 2. When count is 0 the cell stays empty, avoiding a division by zero.
                If count > 0 Then
                    myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, trw, Val(myfrom_evnevex.MSHFlexGrid1.GET_TextMatrix(gname1, trw - 2)) / count)
                End If
                hsplit = Split(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(0, co1), ",")
                hqty = Val(hsplit(0))
                hfree = Val(hsplit(1))
                hqty = Val(hqty) + Val(cn)
                hfree = Val(hfree) + Val(cn1)
                myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, co1, Val(hqty) & "," & Val(hfree))
                gsplit = Split(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(1, co1), ",")
                gqty = Val(gsplit(0))
                gfreeqty = Val(gsplit(1))
                gqty = Val(gqty) + Val(cn)
                gfreeqty = Val(gfreeqty) + Val(cn1)
                myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(1, co1, Val(gqty) & "," & Val(gfreeqty))

                myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(0, co1 + 1, Val(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(0, co1 + 1)) + Val(expense))
                myfrom_evnevex.MSHFlexGrid1.SET_ColHeaderCaption(1, co1 + 1, Val(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(1, co1 + 1)) + Val(expense))

                rs.MoveNext()
            End While

            ' After the last record, the final party gets the same TOTAL row and spacer that a
            ' party change writes inside the loop.
            If tquantity > 1 Then
                gname1 = myfrom_evnevex.MSHFlexGrid1.Rows
                myfrom_evnevex.MSHFlexGrid1.Rows = gname1 + 1
                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, 0, "TOTAL")
                j3 = 1
                For j = 3 To myfrom_evnevex.MSHFlexGrid1.GET_Cols - 1
                    If j3 = 1 Then
                        hsplit = Split(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(0, j), ",")
                        hqty = Val(hsplit(0))
                        hfree = Val(hsplit(1))
                        j3 = 0
                        If P_FR = 1 Then
                            If Val(hfree) > 0 Then
                                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Val(hqty) & "+" & Val(hfree))
                            Else
                                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Val(hqty))
                            End If
                        Else
                            myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Val(hqty))
                        End If
                    Else
                        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Format(Val(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(0, j)), "########0.00"))
                        j3 = 1
                    End If

                Next

            End If

            If tquantity > 0 Then
                gname1 = myfrom_evnevex.MSHFlexGrid1.Rows
                myfrom_evnevex.MSHFlexGrid1.Rows = gname1 + 1
            End If

            ' G TOTAL appears only when more than one party was listed. It comes after an extra
            ' blank row, takes its values from caption row 1, and is highlighted yellow across
            ' every value column.
            If tcount > 1 Then
                gname1 = myfrom_evnevex.MSHFlexGrid1.Rows
                myfrom_evnevex.MSHFlexGrid1.Rows = gname1 + 1
                gname1 = myfrom_evnevex.MSHFlexGrid1.Rows
                myfrom_evnevex.MSHFlexGrid1.Rows = gname1 + 1
                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, 0, "G TOTAL")
                j3 = 1
                myfrom_evnevex.MSHFlexGrid1.Row = gname1
                myfrom_evnevex.MSHFlexGrid1.col = 0
                myfrom_evnevex.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                For j = 3 To myfrom_evnevex.MSHFlexGrid1.GET_Cols - 1
                    myfrom_evnevex.MSHFlexGrid1.Row = gname1
                    myfrom_evnevex.MSHFlexGrid1.col = j
                    myfrom_evnevex.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    If j3 = 1 Then
                        hsplit = Split(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(1, j), ",")
                        hqty = Val(hsplit(0))
                        hfree = Val(hsplit(1))
                        j3 = 0
                        If P_FR = 1 Then
                            If Val(hfree) > 0 Then
                                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Val(hqty) & "+" & Val(hfree))
                            Else
                                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Val(hqty))
                            End If
                        Else
                            myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Val(hqty))
                        End If
                    Else
                        myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname1, j, Format(Val(myfrom_evnevex.MSHFlexGrid1.GET_ColHeaderCaption(1, j)), "########0.00"))
                        j3 = 1
                    End If
                Next
            End If


            ' The progress dialog id is released here, including when letterformat is not 0 and no
            ' dialog was opened.
            Call pmsCloseProcess(catid)
        End If
        'Calculate Average monthly
        rec_count = myfrom_evnevex.MSHFlexGrid1.Rows
        ' Rows are walked top to bottom, and the AVG(Q) values are added up until a row labelled
        ' TOTAL is reached. That row receives the sum with two decimals and the sum restarts. If
        ' averages of 2 and 3.5 come before a TOTAL row, it shows 5.50.
        gname = 0
        While gname <= rec_count - 1
            ' Heading, spacer and G TOTAL rows are not labelled "TOTAL". Their empty AVG cells add
            ' 0 through Val.
            If UCase(LTrim(RTrim(myfrom_evnevex.MSHFlexGrid1.GET_TextMatrix(gname, 0)))) = "TOTAL" Then
                myfrom_evnevex.MSHFlexGrid1.SET_TextMatrix(gname, trw, Format(month_total, "########0.00"))
                month_total = 0
            Else
                month_total = month_total + Val(myfrom_evnevex.MSHFlexGrid1.GET_TextMatrix(gname, trw))
            End If
            gname = gname + 1
        End While

        rs.Close()
        con.Close()
        myfrom_evnevex.text = "Sale Report Monthly Party Product Wise"
        ' If h_cdt1 equals cdt1, the caption starts from cdt1 as dd/MM/yyyy. Otherwise it uses
        ' month1 from p_Dt1. The end is month2 in either case.
        If h_cdt1 = cdt1 Then
            myfrom_evnevex.Label3.Font = New System.Drawing.Font(myfrom_evnevex.Label3.Font.name.ToString, CSng(myfrom_evnevex.Label3.Font.size), FontStyle.Bold)
            myfrom_evnevex.Label3.text = "Sale Report Monthly Party Product Wise From " & Format(cdt1, "dd/MM/yyyy") & " To " + month2
        Else
            myfrom_evnevex.Label3.Font = New System.Drawing.Font(myfrom_evnevex.Label3.Font.name.ToString, CSng(myfrom_evnevex.Label3.Font.size), FontStyle.Bold)
            myfrom_evnevex.Label3.text = "Sale Report Monthly Party Product Wise From " + month1 + " To " + month2
        End If
        ' An extra blank row is added at the bottom. Row 0 is then fixed as the header and the
        ' cursor is placed at row 1, column 1.
        myfrom_evnevex.MSHFlexGrid1.Rows = myfrom_evnevex.MSHFlexGrid1.Rows + 1
        myfrom_evnevex.MSHFlexGrid1.FixedRows = 1
        myfrom_evnevex.MSHFlexGrid1.Row = 1
        myfrom_evnevex.MSHFlexGrid1.col = 1
        ' With a non-zero letterformat the grid is filled but the form stays hidden.
        If letterformat = 0 Then
            myfrom_evnevex.Show()
        Else
            myfrom_evnevex.Hide()
        End If
        ' The user log gets the form title and the first 200 characters of the caption.
        Call WriteUserlog(myfrom_evnevex.Text, Mid(myfrom_evnevex.Label3.Text, 1, 200), constring, LoginOperator)

        If con.State = 1 Then
            con.Close()
        End If
        myfrom_evnevex = Nothing
        Exit Function
    End Function

End Class
