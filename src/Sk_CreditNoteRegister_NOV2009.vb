Partial Public Class EvneVex

    ' CREDIT NOTE REGISTER of cdt1..cdt2: the credit notes, with the sale bill returns when no4 = 1
    ' and the transfer-out returns when no5 = 2; no1 1 date-wise (no2 3 month-wise), 2 bill-wise,
    ' 3 party-wise for the parties Mainstr (no22 2 detail); no3 the amount basis named Amtstr;
    ' no33 1 posted / 2 unposted, no44 1 adjusted / 2 unadjusted notes (3 all).
    Public Sub Sk_CreditNoteRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal AdDatestr As String, ByVal BdDatestr As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal rpttype As Integer, ByVal no1 As Integer, ByVal no2 As Integer, ByVal no3 As Integer, ByVal Amtstr As String, ByVal no4 As Integer, ByVal no5 As Integer, ByVal no11 As Integer, ByVal no22 As Integer, ByVal no33 As Integer, ByVal no44 As Integer, ByVal Mainstr As String, ByVal YearFromDate As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Rpt_NoteRegister(myform, cn, "credit", If(no4 = 1, "sale,", "") & If(no5 = 2, "transferout", ""), "CREDIT NOTE REGISTER", cdt1, cdt2, no1, no2 = 3, no22 = 2, no3, Amtstr, no33, no44, Rpt_Items(Mainstr))
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
