Partial Public Class EvneVex

    ' Sales Register Party Detail of cdt1..cdt2: the bills of the parties Head1 (codes), taxcash 2
    ' sales, 3 transfers out, else both, of the series in Headinv ("invno like 'A%' or ..."), party
    ' by party with the amount on the basis taxcash1 (1 sale value, 2 net sale, 3 on amount), the
    ' tax and the bill amount.
    Public Sub SalesRegisterPartyDetail(ByVal myform As Object, ByVal constring As String, ByVal mycdt11 As String, ByVal mycdt21 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal Head1 As String, ByVal taxcash As Integer, ByVal taxcash1 As Integer, ByVal billseriessize As Object, ByVal Headinv As String, ByVal s As Object, ByVal Head11 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim pcs() As Object = Rpt_Items(Head1)
        Dim ser() As Object = Rpt_Likes(Headinv)
        Dim vals As New List(Of Object)
        Dim src As String = Rpt_BillSrc(Choose(If(taxcash = 2 Or taxcash = 3, taxcash, 1), 3, 1, 2), cdt1, cdt2, " and {t}.pcode in (" & Rpt_Marks(pcs) & ")" & If(ser.Length > 0, " and " & Rpt_LikeAny("{t}.invno", ser.Length), ""), New Object() {pcs, ser}, vals)
        Rpt_ShowBills(myform, cn, src, vals, 4, False, Choose(If(taxcash1 = 2 Or taxcash1 = 3, taxcash1, 1), "SALE VAL=saleamt", "NET SALE=saleamt-disc-cdisc", "ON AMT=onamt") & "|TAX=tax|BILL AMOUNT=netamt", "Sales Register Party Detail", "SALES REGISTER PARTY DETAIL FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy"))
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
