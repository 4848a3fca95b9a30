Partial Public Class EvneVex

    ' SD-RS Mnthwise SR RS Vol Report of cdt1..cdt2: month by month for each salesman, the
    ' quantity sold (includeST 1 sales, 2 transfers out, 3 both), less the credit notes when
    ' PlaceSubTot = 1, and its value (net amount when NarrInt = 1). SkuCode holds MSR numbers when
    ' NoOfCustGp > 0, else the salesmen's party codes.
    Public Sub nk_SD_RS_MONTHWISE_SRRSVOL(ByVal myform As Object, ByVal constring As String, ByVal ReportTitle As String, ByVal returntype As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal includeST As Integer, ByVal SkuCode As String, ByVal PlaceSubTot As Integer, ByVal InvDate As Date, ByVal NoOfCustGp As Integer, ByVal NarrInt As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim sps() As Object = Rpt_Items(SkuCode)
        Dim f As String = If(NoOfCustGp > 0, " and {sp} in (select msr.pcode from msr where msr.msrno in (" & Rpt_Marks(sps) & "))", " and {sp} in (" & Rpt_Marks(sps) & ")")
        Dim vals As New List(Of Object)
        Dim src As String = Rpt_LineSrc(Choose(If(includeST = 1 Or includeST = 2, includeST, 3), "sale", "transferout", "sale,transferout") & If(PlaceSubTot = 1, ",credit", ""), cdt1, cdt2, f, New Object() {sps}, vals)
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, "select party.pname, format(dt,'mmm yyyy'), sum(iif(qty>0,qty,0)), sum(iif(qty<0,-qty,0)), sum(qty), sum(" & If(NarrInt = 1, "netamt", "amt") & ") from (" & src & ") as x left join party on x.sp=party.pcode group by party.pname, format(dt,'mmm yyyy') order by party.pname, min(dt)", vals.ToArray()))
        SkFillGroupedGrid(myform, rs, New String() {"SALESMAN / MONTH", "SALE QTY", "RETURN QTY", "NET QTY", "VALUE"}, New Integer() {3000, 1300, 1300, 1300, 1500}, 1, "SD-RS Mnthwise SR RS Vol Report", "SD-RS MONTHWISE SR RS VOLUME FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy"))
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
