' Runs one of two grouped listings, chosen by slno, and draws it through SkFillGroupedGrid:
' receipt credits by salesman, or sale bills by tax rate with their paid amounts. In both branches
' values are pushed in the order their marks appear in the SQL, which is why the dates come last
' in one branch and first in the other.
Partial Public Class EvneVex
    ' slno 1: collections (money receipts, Cr side) of the salesmen NetShift (codes) from parties of the
    ' HQtrs DateWise (district numbers); slno 2: sale bills of the tax plans SalesmanCode (quoted names)
    ' with what was collected against them. UseFormat/UseFormat1 = MM/dd/yyyy.
    Public Sub SK_SalesmanCollection(ByVal myform As Object, ByVal constring As String, ByVal UseFormat As String, ByVal UseFormat1 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal SalesmanCode As String, ByVal NetShift As String, ByVal DateWise As String, ByVal taxpln1 As Boolean, ByVal halfyrly1 As Boolean, ByVal yrly1 As Boolean, ByVal SalesTaxDetails As Boolean, ByVal slno As Integer, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim query As String
        Dim vals As New List(Of Object)
        Dim h() As String
        If slno = 2 Then
            ' Lines are grouped by tax rate and bill, and taxable is quantity * rate - discount
            ' summed over the bill's lines at that rate. sale.paid is the bill's whole paid
            ' figure, so it repeats on each row when a bill has lines at several rates.
            query = "SELECT saledetail.taxper As TaxPlan, sale.invno As invno, sale.invdate As invdate, party.pname As party, Sum(saledetail.quantity*saledetail.rate-saledetail.discount) As taxable, Sum(saledetail.tax) As tax, sale.paid As paid FROM (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode WHERE saledetail.taxper In " & SkIn(SalesmanCode, vals) & " And sale.invdate Between ? And ? GROUP BY saledetail.taxper, sale.invno, sale.invdate, party.pname, sale.paid ORDER BY saledetail.taxper, sale.invdate, sale.invno"
            vals.Add(Rpt_MDY(UseFormat)) : vals.Add(Rpt_MDY(UseFormat1))
            h = New String() {"TAX PLAN / BILL NO", "DATE", "PARTY", "TAXABLE", "TAX", "COLLECTED"}
        Else
            ' In this query the date marks come before the list marks.
            vals.Add(Rpt_MDY(UseFormat)) : vals.Add(Rpt_MDY(UseFormat1))
            ' Nulls become 0 before the list tests, so a receipt without a salesman, or a party
            ' without a district, is kept only when 0 is in the list. A receipt whose salesman
            ' matches no party row is labelled BLANK.
            query = "SELECT iif(party.pname Is Null, 'BLANK', party.pname) As Salesman, moneydetail.mdate As mdate, moneydetail.mno As mno, party_1.pname As party, money.mop As mop, moneydetail.cramount As amount FROM ((moneydetail LEFT JOIN [money] ON moneydetail.mno = money.mno) LEFT JOIN party ON money.salespersonno = party.pcode) LEFT JOIN party AS party_1 ON moneydetail.pcode = party_1.pcode WHERE moneydetail.acctype = 'Cr' And moneydetail.mdate Between ? And ? And iif(money.salespersonno Is Null, 0, money.salespersonno) In " & SkIn(NetShift, vals) & " And iif(party_1.partydistrict Is Null, 0, party_1.partydistrict) In " & SkIn(DateWise, vals) & " ORDER BY party.pname, moneydetail.mdate, moneydetail.mno"
            h = New String() {"SALESMAN / DATE", "RECEIPT NO", "PARTY", "MODE", "AMOUNT"}
        End If
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, query, vals.ToArray()))
        ' The grouping argument and both titles switch with slno.
        SkFillGroupedGrid(myform, rs, h, New Integer() {2000, 1200, 3500, 1400, 1400, 1400}, If(slno = 2, 3, 4), "|| " & If(slno = 2, "Tax Plan", "SalesMan") & " Wise Collection ||", If(slno = 2, "Tax Plan", "SalesMan") & " Wise Collection From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
