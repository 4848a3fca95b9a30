' Lists the money received for chosen salesmen over a period. One FROM clause holding the filters
' is built once and shared by a receipt-wise query and a party-wise summary, and the chosen one
' fills a grouped grid. The joins take the salesman side from money.salespersonno or
' money.collectedby, the paying party from moneydetail, and its HQtr through that party's
' district.
Partial Public Class EvneVex
    ' Salesman-wise collection (money receipts, Cr side) of dt1..hdg (MM/dd/yyyy) for the salesmen hno
    ' (quoted names): by the receipt's salesman, or by its collector when rc1 = 1 ("GROUP BY COLLECTED BY");
    ' rs = 1 sub-totals by HQtr; IvSpliting_Mode 2 lists each receipt, else one line per party.
    Public Sub Sk_SalesmanwiseCollection_250310(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal dt1 As String, ByVal hdg As String, ByVal rno As Integer, ByVal IvSpliting_Mode As Integer, ByVal rc2 As Integer, ByVal hno As String, ByVal IvSpliting_RepMode As Integer, ByVal rs As Integer, ByVal rc1 As Integer, ByVal rcview As Integer, ByVal rnal As Integer, ByVal r4stk As Integer, ByVal ProcValues As Object, ByVal ProcTypes As Object, ByVal ProcItems As Object, ByVal hrep As String, ByVal cnname As String, ByVal nn As Integer, ByVal opr As String, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim vals As New List(Of Object)
        ' With rs = 1 the group label becomes the salesman name, then ' / ', then the paying
        ' party's HQtr (empty when there is none), e.g. 'SM1 / NORTH', so each salesman is split
        ' by HQtr.
        Dim grp As String = "party.pname" & If(rs = 1, " & ' / ' & iif(district.districtname Is Null, '', district.districtname)", "")
        ' SkIn adds the salesman names to vals before the two dates are appended, which matches
        ' their order in the WHERE text; reversing these steps would bind names to the date
        ' placeholders. Only Cr lines count as collection.
        Dim frm As String = " FROM (((moneydetail INNER JOIN [money] ON moneydetail.mno = money.mno) INNER JOIN party ON money." & If(rc1 = 1, "collectedby", "salespersonno") & " = party.pcode) LEFT JOIN party AS party_1 ON moneydetail.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno WHERE moneydetail.acctype = 'Cr' And party.pname In " & SkIn(hno, vals) & " And moneydetail.mdate Between ? And ?"
        vals.Add(Rpt_MDY(dt1)) : vals.Add(Rpt_MDY(hdg))
        Dim query As String
        Dim h() As String
        If IvSpliting_Mode = 2 Then
            ' In the detail, each receipt line is its own row, ordered so that the rows of one
            ' salesman and HQtr stay together and run by date and receipt number.
            query = "SELECT " & grp & " As Salesman, moneydetail.mdate As mdate, moneydetail.mno As mno, party_1.pname As party, money.mop As mop, moneydetail.cramount As amount" & frm & " ORDER BY party.pname, district.districtname, moneydetail.mdate, moneydetail.mno"
            h = New String() {"SALESMAN / DATE", "RECEIPT NO", "PARTY", "MODE", "AMOUNT"}
        Else
            ' district.districtname is in GROUP BY because the Salesman expression uses it when rs
            ' = 1. Count(mno) gives the number of receipt lines per party.
            query = "SELECT " & grp & " As Salesman, party_1.pname As party, Count(moneydetail.mno) As receipts, Sum(moneydetail.cramount) As amount" & frm & " GROUP BY party.pname, district.districtname, party_1.pname ORDER BY party.pname, district.districtname, party_1.pname"
            h = New String() {"SALESMAN / PARTY", "RECEIPTS", "AMOUNT"}
        End If
        Dim rst As New ADODB.Recordset
        rst.Open(Rpt_CmdT(cn, query, vals.ToArray()))
        ' The heading must be set first, because the grid fill below reads myform.Text and Label3
        ' as its captions.
        Sk_SalesmanwiseCollection_250310_Heading(myform, rc1)
        SkFillGroupedGrid(myform, rst, h, New Integer() {3000, 1200, 3500, 1400, 1400}, If(IvSpliting_Mode = 2, 4, 1), myform.Text, myform.Label3.Text)
        rst.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
