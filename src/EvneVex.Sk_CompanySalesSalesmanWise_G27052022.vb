' Builds a salesman, then company, then product report on a form's grid, covering sales,
' transfer-outs and credits for a date range. It picks one of four sets of SQL text based on which
' filters are non-blank. It unions the chosen queries according to the report type and reads them
' in one sorted recordset. It then walks the rows with control-break logic, writing yellow heading
' rows and bold subtotal rows whenever the salesman or company changes. Three levels of running
' totals feed the subtotal and grand-total rows. A progress window is polled per record and can
' end the build early.
Imports ADODB

Partial Public Class EvneVex
    ''' <summary>
    ''' myform is late-bound and must expose Label3, Text, Show and MSHFlexGrid1. P_TParty, P_TCOMP
    ''' and P_THQR are pasted verbatim inside SQL IN (...) lists, so each must already be a
    ''' comma-separated list of quoted literals. P_TParty is always applied; the other two only when
    ''' non-blank. p_Dt1 and p_Dt2 go between # delimiters as date literals. cdt1 and cdt2 are used
    ''' only for captions.
    ''' </summary>
    Public Sub Sk_CompanySalesSalesmanWise_G27052022(ByVal myform As Object, ByVal constring As String, ByVal P_RTYPE As Integer, ByVal P_TParty As String, ByVal P_THQR As String, ByVal P_TCOMP As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, ByVal RptMenuPath As Object, ByVal RptLegend As Object)
        ' Any statement that raises an error is skipped and execution continues with the next one,
        ' so a failed open, query or cell write leaves the grid partly built instead of stopping
        ' the sub.
        On Error Resume Next
        Dim pmserror As New clsPmsErrorLog
        Dim Xconn As New ADODB.Connection
        ' One connection serves the whole run; it is closed either in the progress-exit path or at
        ' the very end.
        Xconn.Open(constring)
        ' iRows counts product rows under the current company, iCust counts companies under the
        ' current salesman, and iFind counts salesmen seen; all start at 0 and drive whether
        ' subtotal rows are written.
        Dim c As Integer, iRows As Integer, iCust As Integer, iFind As Integer, ir As Integer, rIR As Integer
        Dim processid As Integer
        ' Company-level totals: amount, discount, net amount, credit amount and net-after-credit
        ' amount for the products of the current company, reset at every company or salesman
        ' change.
        Dim tAmt As Double, tDis As Double, tNetAmt As Double, tCrAmt As Double, tNtAmt As Double
        ' Salesman-level totals over all companies of the current salesman; they are reset only
        ' when the salesman changes, and are printed under the COMPANY TOTAL label.
        Dim tsAmt As Double, tsDis As Double, tsNetAmt As Double, tsCrAmt As Double, tsNtAmt As Double
        ' Report-wide totals, never reset, printed on the final grand-total row.
        Dim GTotAmt As Double, GTotDis As Double, GTotNetAmt As Double, GTotCrAmt As Double, GTotNtAmt As Double
        Dim [CSTR] As String, CSTR1 As String, STRSTR As String, SQL As String
        ' SPDC and BILLCOM hold the previous record's salesman and company; comparing against them
        ' is how group changes are detected, and both start empty so the first record opens a new
        ' salesman and company.
        Dim CCom As String, BILLCOM As String, SPDC As String, DDC As String, Sls As String, RecStr4 As String
        Dim Ti As Long
        Dim rsAi As New ADODB.Recordset

        With myform
            ' Rebuilds the caption font from its own name and size so only the style changes to
            ' bold.
            .Label3.Font = New Font(.Label3.Font.name.ToString(), CSng(.Label3.Font.size), FontStyle.Bold)
            .Label3.Text = "Company Wise Special Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "|| SalesMan Wise Company Wise Special Report ||"
            RecStr4 = "SalesMan Wise Company Wise Special Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Show()
            ' After Clear, Rows = 2 leaves the header in row 0 and a blank row 1. Every later row
            ' is appended by reading Rows and adding one, so data starts at row 2.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            ' Eleven columns, indexed 0 to 10.
            .MSHFlexGrid1.set_Cols(11)
            ' Column 0 is shared by salesman headings, company headings, product names and the
            ' total labels, depending on the kind of row.
            .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / COMPANY / PRODUCT")
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            ' Columns 1 to 3 are sold quantities, 4 to 6 are money, 7 and 8 are credit quantity
            ' and value, and 9 and 10 are net figures after credits; all share one alignment value
            ' that differs from column 0's.
            .MSHFlexGrid1.set_TextMatrix(0, 1, "QTY")
            .MSHFlexGrid1.set_ColWidth(1, 800)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "FREE")
            .MSHFlexGrid1.set_ColWidth(2, 800)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "RPL")
            .MSHFlexGrid1.set_ColWidth(3, 800)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "AMT")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "DISC")
            .MSHFlexGrid1.set_ColWidth(5, 1000)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 6, "NET AMT")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 7, "CDT QTY")
            .MSHFlexGrid1.set_ColWidth(7, 1000)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 8, "CDT AMT")
            .MSHFlexGrid1.set_ColWidth(8, 1700)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 9, "NET QTY")
            .MSHFlexGrid1.set_ColWidth(9, 1000)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 10, "NET AMT")
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

            ' Four branches build the same three queries and differ only in whether the district
            ' and company IN filters appear. A filter string that is blank after trimming means no
            ' filter on that field.
            If LTrim(RTrim(P_THQR)) <> "" Then
                If LTrim(RTrim(P_TCOMP)) <> "" Then

                    ' The party table is joined three times: as the salesman via Salespersonno, as
                    ' the company (party_1) via product.company, and as the customer (Party_2)
                    ' whose district is matched. CrQty and CrAmt are fixed '0' text columns so the
                    ' column list lines up with the credit query for UNION; Val later reads them
                    ' as 0.
                    [CSTR] = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl,Sum(Saledetail.Quantity*Saledetail.Rate) As Amt,Sum(Saledetail.discount) As discount,Sum(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((sale LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON saledetail.pno1 = product.pno1)"
                    [CSTR] = [CSTR] & " LEFT JOIN Party As Party_2 On Sale.Pcode = Party_2.Pcode)"
                    [CSTR] = [CSTR] & " LEFT JOIN district On Party_2.Partydistrict = district.districtno Where Party.Pname In (" & P_TParty & ")"
                    [CSTR] = [CSTR] & " And Party_1.Pname In (" & P_TCOMP & ") And district.districtname In (" & P_THQR & ")"
                    ' Between is inclusive of both dates. GROUP BY yields one row per salesman,
                    ' company and product within this source; amount is quantity times rate, and
                    ' net is that minus discount.
                    [CSTR] = [CSTR] & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                    ' Same shape as the sales query, but summed from transfer-out documents and
                    ' their detail lines.
                    CSTR1 = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate) As Amt,Sum(Transferoutdetail.discount) As discount,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((Transferout LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Transferoutdetail.pno1 = product.pno1)"
                    CSTR1 = CSTR1 & " LEFT JOIN Party As Party_2 On Transferout.Pcode = Party_2.Pcode)"
                    CSTR1 = CSTR1 & " LEFT JOIN district On Party_2.Partydistrict = district.districtno  Where Party.Pname In (" & P_TParty & ")"
                    CSTR1 = CSTR1 & " And Party_1.Pname In (" & P_TCOMP & ") And district.districtname In (" & P_THQR & ")"
                    CSTR1 = CSTR1 & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                    ' Credit rows carry zeros in all sales columns, and put the credited quantity
                    ' and value (quantity times Rate1 minus discount) in CrQty and CrAmt. A
                    ' product with both sales and credits therefore arrives as two separate rows,
                    ' not one merged row.
                    STRSTR = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, '0' AS Qty, '0' AS Free, '0' AS Rpl,'0' As Amt,'0' As discount,'0' As NetAmt,Sum(Creditdetail.Quantity) As CrQty,Sum(Creditdetail.Quantity*Creditdetail.Rate1-Creditdetail.discount) As CrAmt FROM ((((Credit LEFT JOIN party ON Credit.Salespersonno = party.pcode) LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Creditdetail.pno1 = product.pno1)"
                    STRSTR = STRSTR & " LEFT JOIN Party As Party_2 On Credit.Pcode = Party_2.Pcode)"
                    STRSTR = STRSTR & " LEFT JOIN district On Party_2.Partydistrict = district.districtno Where Party.Pname In (" & P_TParty & ")"
                    STRSTR = STRSTR & " And Party_1.Pname In (" & P_TCOMP & ") And district.districtname In (" & P_THQR & ")"
                    STRSTR = STRSTR & " And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                Else

                    ' District filter only; the company filter is left out.
                    [CSTR] = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl,Sum(Saledetail.Quantity*Saledetail.Rate) As Amt,Sum(Saledetail.discount) As discount,Sum(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((sale LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON saledetail.pno1 = product.pno1)"
                    [CSTR] = [CSTR] & " LEFT JOIN Party As Party_2 On Sale.Pcode = Party_2.Pcode)"
                    [CSTR] = [CSTR] & " LEFT JOIN district On Party_2.Partydistrict = district.districtno Where Party.Pname In (" & P_TParty & ")"
                    [CSTR] = [CSTR] & " And district.districtname In (" & P_THQR & ")"
                    [CSTR] = [CSTR] & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                    CSTR1 = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate) As Amt,Sum(Transferoutdetail.discount) As discount,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((Transferout LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Transferoutdetail.pno1 = product.pno1)"
                    CSTR1 = CSTR1 & " LEFT JOIN Party As Party_2 On Transferout.Pcode = Party_2.Pcode)"
                    CSTR1 = CSTR1 & " LEFT JOIN district On Party_2.Partydistrict = district.districtno  Where Party.Pname In (" & P_TParty & ")"
                    CSTR1 = CSTR1 & " And district.districtname In (" & P_THQR & ")"
                    CSTR1 = CSTR1 & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                    STRSTR = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, '0' AS Qty, '0' AS Free, '0' AS Rpl,'0' As Amt,'0' As discount,'0' As NetAmt,Sum(Creditdetail.Quantity) As CrQty,Sum(Creditdetail.Quantity*Creditdetail.Rate1-Creditdetail.discount) As CrAmt FROM ((((Credit LEFT JOIN party ON Credit.Salespersonno = party.pcode) LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Creditdetail.pno1 = product.pno1)"
                    STRSTR = STRSTR & " LEFT JOIN Party As Party_2 On Credit.Pcode = Party_2.Pcode)"
                    STRSTR = STRSTR & " LEFT JOIN district On Party_2.Partydistrict = district.districtno Where Party.Pname In (" & P_TParty & ")"
                    STRSTR = STRSTR & " And district.districtname In (" & P_THQR & ")"
                    STRSTR = STRSTR & " And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                End If
            Else

                ' Company filter only; the district filter is left out.
                If LTrim(RTrim(P_TCOMP)) <> "" Then

                    [CSTR] = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl,Sum(Saledetail.Quantity*Saledetail.Rate) As Amt,Sum(Saledetail.discount) As discount,Sum(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((sale LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON saledetail.pno1 = product.pno1)"
                    [CSTR] = [CSTR] & " LEFT JOIN Party As Party_2 On Sale.Pcode = Party_2.Pcode)"
                    [CSTR] = [CSTR] & " LEFT JOIN district On Party_2.Partydistrict = district.districtno Where Party.Pname In (" & P_TParty & ")"
                    [CSTR] = [CSTR] & " And Party_1.Pname In (" & P_TCOMP & ")"
                    [CSTR] = [CSTR] & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                    CSTR1 = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate) As Amt,Sum(Transferoutdetail.discount) As discount,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((Transferout LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Transferoutdetail.pno1 = product.pno1)"
                    CSTR1 = CSTR1 & " LEFT JOIN Party As Party_2 On Transferout.Pcode = Party_2.Pcode)"
                    CSTR1 = CSTR1 & " LEFT JOIN district On Party_2.Partydistrict = district.districtno  Where Party.Pname In (" & P_TParty & ")"
                    CSTR1 = CSTR1 & " And Party_1.Pname In (" & P_TCOMP & ")"
                    CSTR1 = CSTR1 & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                    STRSTR = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, '0' AS Qty, '0' AS Free, '0' AS Rpl,'0' As Amt,'0' As discount,'0' As NetAmt,Sum(Creditdetail.Quantity) As CrQty,Sum(Creditdetail.Quantity*Creditdetail.Rate1-Creditdetail.discount) As CrAmt FROM ((((Credit LEFT JOIN party ON Credit.Salespersonno = party.pcode) LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Creditdetail.pno1 = product.pno1)"
                    STRSTR = STRSTR & " LEFT JOIN Party As Party_2 On Credit.Pcode = Party_2.Pcode)"
                    STRSTR = STRSTR & " LEFT JOIN district On Party_2.Partydistrict = district.districtno Where Party.Pname In (" & P_TParty & ")"
                    STRSTR = STRSTR & " And Party_1.Pname In (" & P_TCOMP & ")"
                    STRSTR = STRSTR & " And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                Else

                    ' Salesman filter only.
                    [CSTR] = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl,Sum(Saledetail.Quantity*Saledetail.Rate) As Amt,Sum(Saledetail.discount) As discount,Sum(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((sale LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON saledetail.pno1 = product.pno1)"
                    [CSTR] = [CSTR] & " LEFT JOIN Party As Party_2 On Sale.Pcode = Party_2.Pcode)"
                    [CSTR] = [CSTR] & " LEFT JOIN district On Party_2.Partydistrict = district.districtno Where Party.Pname In (" & P_TParty & ")"
                    [CSTR] = [CSTR] & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                    CSTR1 = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate) As Amt,Sum(Transferoutdetail.discount) As discount,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((Transferout LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Transferoutdetail.pno1 = product.pno1)"
                    CSTR1 = CSTR1 & " LEFT JOIN Party As Party_2 On Transferout.Pcode = Party_2.Pcode)"
                    CSTR1 = CSTR1 & " LEFT JOIN district On Party_2.Partydistrict = district.districtno  Where Party.Pname In (" & P_TParty & ")"
                    CSTR1 = CSTR1 & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                    STRSTR = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, '0' AS Qty, '0' AS Free, '0' AS Rpl,'0' As Amt,'0' As discount,'0' As NetAmt,Sum(Creditdetail.Quantity) As CrQty,Sum(Creditdetail.Quantity*Creditdetail.Rate1-Creditdetail.discount) As CrAmt FROM ((((Credit LEFT JOIN party ON Credit.Salespersonno = party.pcode) LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Creditdetail.pno1 = product.pno1)"
                    STRSTR = STRSTR & " LEFT JOIN Party As Party_2 On Credit.Pcode = Party_2.Pcode)"
                    STRSTR = STRSTR & " LEFT JOIN district On Party_2.Partydistrict = district.districtno Where Party.Pname In (" & P_TParty & ")"
                    STRSTR = STRSTR & " And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, party_1.pname, product.pname"

                End If
            End If

            ' Report type 1 combines sales with credits, 2 combines transfer-outs with credits,
            ' and 3 combines all three. With any other value SQL stays empty, the open fails under
            ' the error handler, and no data rows are written.
            If P_RTYPE = 1 Then
                ' UNION drops rows that are identical in every column. The ORDER BY applies to the
                ' combined result and is required by the control-break loop, which only notices
                ' group changes between adjacent rows.
                SQL = [CSTR] & " UNION " & STRSTR & " Order By Salesman,Company,Product"
            ElseIf P_RTYPE = 2 Then
                SQL = CSTR1 & " UNION " & STRSTR & " Order By Salesman,Company,Product"
            ElseIf P_RTYPE = 3 Then
                ' UNION ALL keeps every row. For example, a product that was both sold and
                ' transferred by the same salesman shows as two product lines.
                SQL = [CSTR] & " UNION ALL " & CSTR1 & " UNION ALL " & STRSTR & " Order By Salesman,Company,Product"
            End If
            rsAi = Nothing
            rsAi = New ADODB.Recordset
            ' Cursor type 3 (adOpenStatic) gives a usable RecordCount and AbsolutePosition, which
            ' the checks below rely on.
            rsAi.Open(SQL, Xconn, 3)
            ' With zero records the loop and all total rows are skipped. The grid keeps only its
            ' header and blank row, and the log entry is still written.
            c = rsAi.RecordCount
            If c > 0 Then

                Do While Not rsAi.EOF
                    ' Progress Bar Process
                    rIR = rsAi.AbsolutePosition
                    ' AbsolutePosition is 1-based, so Ti equals 1 only on the first record.
                    Ti = rIR
                    RecStr4 = "SalesMan Wise Company Wise Special Report From : " & (Format(cdt1, "dd/MM/yy")) & " To " & (Format(cdt2, "dd/MM/yy"))

                    ' The first record opens the progress window and keeps its id. Every later
                    ' record polls that id, so the first record is never checked.
                    If Val(Ti) = 1 Then
                        processid = pmsSetProcess("Please Wait !!! Preparing Report.....", RecStr4)
                    ElseIf pmsProcessStatus(processid, "") Then
                        rsAi.Close()
                        Xconn.Close()
                        pmsCloseProcess(processid)
                        Exit Sub
                    End If
                    ' End Progress Bar Process

                    DDC = "Gathering Information....."
                    Sls = CStr(rsAi("Salesman").Value)
                    ' Salesman change: flush any pending totals for the previous salesman before
                    ' writing the new heading.
                    If Sls <> SPDC Then
                        ' The previous company's TOTAL row is written only if it had two or more
                        ' product rows; with a single row, that row already equals the total.
                        If iRows > 1 Then
                            ir = CInt(.MSHFlexGrid1.Rows)
                            .MSHFlexGrid1.Rows = ir + 1
                            .MSHFlexGrid1.set_TextMatrix(ir, 0, "TOTAL : ")
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 4, Format$(Val(tAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 5, Format$(Val(tDis), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 6, Format$(Val(tNetAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 8, Format$(Val(tCrAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 10, Format$(Val(tNtAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 10
                            .MSHFlexGrid1.CellFontBold = True
                        End If
                        ' A salesman-wide total over all of the previous salesman's companies,
                        ' written only when there were at least two companies.
                        If iCust > 1 Then
                            ir = CInt(.MSHFlexGrid1.Rows)
                            .MSHFlexGrid1.Rows = ir + 1
                            .MSHFlexGrid1.set_TextMatrix(ir, 0, "COMPANY TOTAL : ")
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 4, Format$(Val(tsAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 5, Format$(Val(tsDis), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 6, Format$(Val(tsNetAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 8, Format$(Val(tsCrAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 10, Format$(Val(tsNtAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 10
                            .MSHFlexGrid1.CellFontBold = True
                        End If
                        ' Inserts a blank spacer row before every salesman heading except the
                        ' first, because iCust is still 0 on the first record.
                        If iCust > 0 Then
                            ir = CInt(.MSHFlexGrid1.Rows)
                            .MSHFlexGrid1.Rows = ir + 1
                        End If

                        ' Salesman heading row, with only column 0 coloured yellow.
                        ir = CInt(.MSHFlexGrid1.Rows)
                        .MSHFlexGrid1.Rows = ir + 1
                        .MSHFlexGrid1.set_TextMatrix(ir, 0, rsAi("Salesman").Value)
                        .MSHFlexGrid1.Row = ir
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow

                        ' Counters restart for the new salesman; iFind counts salesmen and later
                        ' decides whether a grand total is printed.
                        iRows = 0
                        iCust = 0
                        iFind = iFind + 1

                        ' Clearing BILLCOM forces a company heading on the new salesman's first
                        ' record, even when its company matches the last company of the previous
                        ' salesman.
                        CCom = ""
                        BILLCOM = ""
                        tAmt = 0
                        tDis = 0
                        tNetAmt = 0
                        tCrAmt = 0
                        tNtAmt = 0
                        tsAmt = 0
                        tsDis = 0
                        tsNetAmt = 0
                        tsCrAmt = 0
                        tsNtAmt = 0
                    End If

                    ' Remembered for the next record's salesman comparison.
                    SPDC = CStr(rsAi("Salesman").Value)

                    ' Null company names are shown as BLANK COMP. This can only occur without a
                    ' company filter, because an IN test on a null name excludes the row.
                    If Not IsDBNull(rsAi("Company").Value) Then
                        CCom = CStr(rsAi("Company").Value)
                    Else
                        CCom = "BLANK COMP"
                    End If

                    ' Company change within the same salesman, or the first company after a
                    ' salesman heading.
                    If CCom <> BILLCOM Then

                        ' Closes the previous company with its TOTAL row when it had more than one
                        ' product line. After a salesman break iRows is already 0, so nothing is
                        ' written twice.
                        If iRows > 1 Then
                            ir = CInt(.MSHFlexGrid1.Rows)
                            .MSHFlexGrid1.Rows = ir + 1
                            .MSHFlexGrid1.set_TextMatrix(ir, 0, "TOTAL : ")
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 4, Format$(Val(tAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 5, Format$(Val(tDis), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 6, Format$(Val(tNetAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 8, Format$(Val(tCrAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(ir, 10, Format$(Val(tNtAmt), "########0.00"))
                            .MSHFlexGrid1.Row = ir
                            .MSHFlexGrid1.Col = 10
                            .MSHFlexGrid1.CellFontBold = True
                        End If

                        ' Company heading row, yellow and bold in column 0.
                        ir = CInt(.MSHFlexGrid1.Rows)
                        .MSHFlexGrid1.Rows = ir + 1
                        .MSHFlexGrid1.set_TextMatrix(ir, 0, CCom)
                        .MSHFlexGrid1.Row = ir
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.Row = ir
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True

                        ' Only the company-level totals restart here; the salesman-level and grand
                        ' totals keep accumulating.
                        iRows = 0
                        tAmt = 0
                        tDis = 0
                        tNetAmt = 0
                        tCrAmt = 0
                        tNtAmt = 0
                        iCust = iCust + 1

                    End If

                    ' Uses the same null mapping as CCom, so the next comparison sees BLANK COMP
                    ' rather than a null.
                    If Not IsDBNull(rsAi("Company").Value) Then
                        BILLCOM = CStr(rsAi("Company").Value)
                    Else
                        BILLCOM = "BLANK COMP"
                    End If

                    ' One grid row per recordset row. Quantity columns are written as returned and
                    ' get no subtotals; only the money columns are summed.
                    ir = CInt(.MSHFlexGrid1.Rows)
                    .MSHFlexGrid1.Rows = ir + 1
                    .MSHFlexGrid1.set_TextMatrix(ir, 0, rsAi("Product").Value)
                    .MSHFlexGrid1.set_TextMatrix(ir, 1, rsAi("Qty").Value)
                    .MSHFlexGrid1.set_TextMatrix(ir, 2, rsAi("Free").Value)
                    .MSHFlexGrid1.set_TextMatrix(ir, 3, rsAi("Rpl").Value)
                    ' Amount is formatted to two decimals first, and all three totals are summed
                    ' by reading that text back with Val, so they add the rounded figures. For
                    ' example, 1234.567 is shown as 1234.57 and 1234.57 is added.
                    .MSHFlexGrid1.set_TextMatrix(ir, 4, Format$(Val(rsAi("Amt").Value), "########0.00"))
                    tAmt = Val(tAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 4))
                    tsAmt = Val(tsAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 4))
                    GTotAmt = Val(GTotAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 4))

                    ' Discount is written unformatted, and its totals add the value exactly as
                    ' written.
                    .MSHFlexGrid1.set_TextMatrix(ir, 5, rsAi("discount").Value)
                    tDis = Val(tDis) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 5))
                    tsDis = Val(tsDis) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 5))
                    GTotDis = Val(GTotDis) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 5))

                    ' Net amount is rounded to two decimals and summed the same way as Amt.
                    .MSHFlexGrid1.set_TextMatrix(ir, 6, Format$(Val(rsAi("NetAmt").Value), "########0.00"))
                    tNetAmt = Val(tNetAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 6))
                    tsNetAmt = Val(tsNetAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 6))
                    GTotNetAmt = Val(GTotNetAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 6))

                    ' Credit quantity and amount are written unformatted; credit totals come from
                    ' column 8 as written.
                    .MSHFlexGrid1.set_TextMatrix(ir, 7, rsAi("CrQty").Value)
                    .MSHFlexGrid1.set_TextMatrix(ir, 8, rsAi("CrAmt").Value)
                    tCrAmt = Val(tCrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 8))
                    tsCrAmt = Val(tsCrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 8))
                    GTotCrAmt = Val(GTotCrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 8))

                    ' Net quantity is qty plus free plus replacement minus credited quantity. For
                    ' example, 10 + 2 + 1 - 3 = 10.
                    .MSHFlexGrid1.set_TextMatrix(ir, 9, Val(.MSHFlexGrid1.get_TextMatrix(ir, 1)) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 2)) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(ir, 7)))
                    ' Net amount after credits is written first as a raw number, then reformatted
                    ' to two decimals on the next line. For example, NetAmt 1000.00 and CrAmt
                    ' 250.5 give 749.50, and that rounded text feeds the totals.
                    .MSHFlexGrid1.set_TextMatrix(ir, 10, Val(.MSHFlexGrid1.get_TextMatrix(ir, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(ir, 8)))
                    .MSHFlexGrid1.set_TextMatrix(ir, 10, Format$(Val(.MSHFlexGrid1.get_TextMatrix(ir, 10)), "########0.00"))
                    tNtAmt = Val(tNtAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 10))
                    tsNtAmt = Val(tsNtAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 10))
                    GTotNtAmt = Val(GTotNtAmt) + Val(.MSHFlexGrid1.get_TextMatrix(ir, 10))

                    ' Counts product lines for the current company; compared against 1 to decide
                    ' whether a TOTAL row is needed.
                    iRows = iRows + 1

                    rsAi.MoveNext()
                Loop

                ' Group totals are written only when the next group starts, so the last company
                ' and salesman still have theirs pending; these blocks flush them using the same
                ' more-than-one rules as inside the loop.
                If iRows > 1 Then
                    ir = CInt(.MSHFlexGrid1.Rows)
                    .MSHFlexGrid1.Rows = ir + 1
                    .MSHFlexGrid1.set_TextMatrix(ir, 0, "TOTAL : ")
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 4, Format$(Val(tAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 5, Format$(Val(tDis), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 6, Format$(Val(tNetAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 8, Format$(Val(tCrAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 10, Format$(Val(tNtAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 10
                    .MSHFlexGrid1.CellFontBold = True
                End If

                If iCust > 1 Then
                    ir = CInt(.MSHFlexGrid1.Rows)
                    .MSHFlexGrid1.Rows = ir + 1
                    .MSHFlexGrid1.set_TextMatrix(ir, 0, "COMPANY TOTAL : ")
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 4, Format$(Val(tsAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 5, Format$(Val(tsDis), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 6, Format$(Val(tsNetAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 8, Format$(Val(tsCrAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ir, 10, Format$(Val(tsNtAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 10
                    .MSHFlexGrid1.CellFontBold = True
                End If

                ' The grand total is printed only when the report contains more than one salesman.
                If iFind > 1 Then
                    ' Two rows are appended: the first stays blank as a spacer, and ir is then
                    ' re-read so the totals go on the second.
                    ir = CInt(.MSHFlexGrid1.Rows)
                    .MSHFlexGrid1.Rows = ir + 1
                    ir = CInt(.MSHFlexGrid1.Rows)
                    .MSHFlexGrid1.Rows = ir + 1
                    .MSHFlexGrid1.set_TextMatrix(ir, 0, "COMPANY GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 0
                    ' Yellow background, not bold, is applied to the label and to each money cell
                    ' of the grand-total row.
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(ir, 4, Format$(Val(GTotAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(ir, 5, Format$(Val(GTotDis), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(ir, 6, Format$(Val(GTotNetAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(ir, 8, Format$(Val(GTotCrAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(ir, 10, Format$(Val(GTotNtAmt), "########0.00"))
                    .MSHFlexGrid1.Row = ir
                    .MSHFlexGrid1.Col = 10
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                End If

            End If
            ' Closes the recordset only if it is still open, as the state check requires.
            If Not IsNothing(rsAi) Then
                If rsAi.State = 1 Then rsAi.Close()
                rsAi = Nothing
            End If

            ' Adds a final blank row. FixedRows = 1 keeps the header row frozen, and the current
            ' cell is parked at row 1, column 1.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' Logs the window title and at most the first 200 characters of the caption, together
            ' with the connection string and operator.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' If no records were read, processid is still 0 because the progress window was never
            ' opened.
            pmsCloseProcess(processid)
        End With
        ' Closes the connection for the normal path; the early-exit path closes it itself.
        Xconn.Close()
        rsAi = Nothing

        ' Forces a garbage collection after the ADO objects have been released.
        GC.Collect()

    End Sub
End Class
