Partial Public Class EvneVex

    ' CREDIT NOTE REGISTER PARTY: the sale and transfer-out bills of the parties pCode in
    ' cdt1..cdt2 less their returns (pStatus1 1 the credit notes and sale bill returns, 2 the
    ' transfer-out returns, 3 both), only the parties whose total on the chosen basis (AmtType 1 ON
    ' AMT, 2 NET AMT, 3 SALE AMT, CntrlHeading its caption) exceeds CreditLMT. pType1 2 shows the
    ' bills party by party, else one row a party.
    Public Sub Sk_PartyCreditRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal Fy1 As String, ByVal Fy2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pSStatus1 As Integer, ByVal pStatus1 As Integer, ByVal pStatus2 As Integer, ByVal AmtType As Integer, ByVal CntrlHeading As String, ByVal CreditLMT As Double, ByVal pCode As String, ByVal pType1 As Integer, ByVal LoopType As Integer, ByVal cfrom As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim amt As String = Choose(If(AmtType < 1 Or AmtType > 3, 2, AmtType), "onamt", "netamt", "saleamt")
        Dim pcs() As Object = Rpt_Items(pCode)
        Dim vals As List(Of Object) = Nothing
        Dim src As String = ""
        Dim k As Integer
        For k = 1 To 2
            ' Pass 1 keeps the parties over the limit, pass 2 shows them.
            vals = New List(Of Object)
            Dim pf As String = " and {t}.pcode in (" & Rpt_Marks(pcs) & ")"
            src = Rpt_BillSrc(3, cdt1, cdt2, pf, New Object() {pcs}, vals)
            If pStatus1 <> 2 Then src = src & " union all " & Rpt_NoteSrc("credit", -1, cdt1, cdt2, pf, New Object() {pcs}, vals) & " union all " & Rpt_NoteSrc("sale", -1, cdt1, cdt2, pf, New Object() {pcs}, vals)
            If pStatus1 <> 1 Then src = src & " union all " & Rpt_NoteSrc("transferout", -1, cdt1, cdt2, pf, New Object() {pcs}, vals)
            If k = 2 Or CreditLMT <= 0 Then Exit For
            vals.Add(CreditLMT)
            Dim rs As New ADODB.Recordset
            rs.Open(Rpt_CmdT(cn, "select pc from (" & src & ") as x group by pc having sum(" & amt & ") > ?", vals.ToArray()))
            pcs = New Object() {}
            Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
                pcs = pcs.Concat(New Object() {rs.Fields(0).Value}).ToArray()
                rs.MoveNext()
            Loop
        Next
        Rpt_ShowBills(myform, cn, src, vals, If(pType1 = 2, 4, 3), pStatus2 = 3, If(CntrlHeading = "", "NET AMT", CntrlHeading) & "=" & amt, "CREDIT NOTE REGISTER PARTY", "PARTY WISE REGISTER (" & CntrlHeading & If(CreditLMT > 0, " EXCEEDING " & Format(CreditLMT, "0.00"), "") & ") FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy"))
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
