Partial Public Class EvneVex

    ' COMPANY WISE SALE REGISTER of cdt1..cdt2: the bill lines of the products of the makers named
    ' in Selbillseries_AS (quoted names), companyform 1 sales, 2 transfers out, 3 both, of the bill
    ' series Selcurrency_AS (none = all), with the returns against the sale bills as minus lines
    ' when Isdaytot = 1 (INCLUDE SALES RETURN) and the credit notes when IsPistore = 1;
    ' one block a maker, a row a bill with its quantity, free and amount on the basis
    ' ReportAmtType (1 ON AMT, 2 NET AMT, 3 SALE AMT; Selamttype its caption).
    Public Sub Sk_CompanyWiseSaleRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal startdate As String, ByVal enddate As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal companyform As Integer, ByVal Isdaytot As Integer, ByVal IsPistore As Integer, ByVal Selbillseries_AS As String, ByVal s1 As Integer, ByVal Selcurrency_AS As String, ByVal ReportAmtType As Integer, ByVal Selamttype As String, ByVal MyYearFrom As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim comps() As Object = Rpt_Items(Selbillseries_AS)
        Dim ser() As Object = Rpt_Items(Selcurrency_AS).Select(Function(x) CObj(x & "%")).ToArray()
        Dim cf As String = " and maker.pname in (" & Rpt_Marks(comps) & ")"
        Dim bf As String = cf & If(ser.Length > 0, " and " & Rpt_LikeAny("{t}.invno", ser.Length), "")
        Dim vals As New List(Of Object)
        Dim src As String = Rpt_LineSrc(Choose(If(companyform = 1 Or companyform = 2, companyform, 3), "sale", "transferout", "sale,transferout"), cdt1, cdt2, bf, New Object() {comps, ser}, vals)
        If Isdaytot = 1 And companyform <> 2 Then src = src & " union all " & Rpt_LineSrc("salesreturn", cdt1, cdt2, bf, New Object() {comps, ser}, vals)
        If IsPistore = 1 Then src = src & " union all " & Rpt_LineSrc("credit", cdt1, cdt2, cf, New Object() {comps}, vals)
        Dim amt As String = Choose(If(ReportAmtType < 1 Or ReportAmtType > 3, 2, ReportAmtType), "amt", "netamt", "saleamt")
        Dim title As String = "COMPANY WISE SALE REGISTER"
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, "select comp, format(dt,'dd/mm/yyyy'), bno, pn, sum(qty), sum(free), sum(" & amt & ") from (" & src & ") as x group by comp, dt, bno, pn order by comp, dt, bno", vals.ToArray()))
        SkFillGroupedGrid(myform, rs, New String() {"COMPANY / DATE", "BILL NO", "PARTY", "QTY", "FREE", If(Selamttype = "", "AMOUNT", Selamttype)}, New Integer() {3000, 1200, 3500, 1000, 1000, 1500}, 3, title, title & " FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy"))
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
