Partial Public Class EvneVex

    ' DEBIT NOTE REGISTER of cdt1..cdt2: the debit notes, with the purchase returns when
    ' creditno = 1 and the transfer-in returns when discno = 2; daterecflag 1 date-wise (bc_order
    ' 3 month-wise), 2 bill-wise, 3 party-wise for the parties pcuryr3 (report_opt 2 detail);
    ' billsetwise the amount basis named rptheading; fopt1 1 posted / 2 unposted, fopt2 1 adjusted
    ' / 2 unadjusted notes (3 all).
    Public Sub Sk_DebitNoteRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal date1 As String, ByVal date2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal dtflag As Integer, ByVal daterecflag As Integer, ByVal bc_order As Integer, ByVal billsetwise As Integer, ByVal rptheading As String, ByVal creditno As Integer, ByVal discno As Integer, ByVal fileformat As Integer, ByVal report_opt As Integer, ByVal fopt1 As Integer, ByVal fopt2 As Integer, ByVal pcuryr3 As String, ByVal dateasonas As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Rpt_NoteRegister(myform, cn, "debit", If(creditno = 1, "purchase,", "") & If(discno = 2, "transferin", ""), "DEBIT NOTE REGISTER", cdt1, cdt2, daterecflag, bc_order = 3, report_opt = 2, billsetwise, rptheading, fopt1, fopt2, Rpt_Items(pcuryr3))
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
