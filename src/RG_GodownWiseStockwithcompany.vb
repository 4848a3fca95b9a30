Partial Public Class EvneVex

    ' Comapny Wise Godown Wise Stock: the stock of each godown by company and product, read from
    ' stockgodown after RG_VerifyStockGodown has rebuilt it. cno is the company (party pcode)
    ' list, "" for all companies; Summa (the BATCH WISE option) splits each product by batch.
    Public Sub RG_GodownWiseStockwithcompany(ByVal myform As Object, ByVal constring As String, ByVal dt1 As String, ByVal dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal cno As String, ByVal Summa As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        RG_VerifyStockGodown(constring)
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim b As String = IIf(Summa, ", stockgodown.batchno", "")
        Dim sql As String
        sql = "select stockgodown.godownname, party.pname, product.pname" & b & ", sum(stockgodown.quantity) as qty" &
            " from (stockgodown inner join product on stockgodown.pno1=product.pno1) left join party on product.company=party.pcode"
        Dim cs() As Object = Rpt_Items(cno)
        If cno <> "" Then sql = sql & " where product.company in (" & Rpt_Marks(cs) & ")"
        sql = sql & " group by stockgodown.godownname, party.pname, product.pname" & b & " having sum(stockgodown.quantity)<>0" &
            " order by stockgodown.godownname, party.pname, product.pname" & b
        myform.Text = IIf(cno = "", "Godown Wise Stock", "Comapny Wise Godown Wise Stock")
        myform.Label3.Text = myform.Text & " From: " & Format(cdt1, "dd/MM/yyyy") & " To: " & Format(cdt2, "dd/MM/yyyy")
        If Summa Then
            Rpt_FillGrid(myform, cn, Rpt_CmdT(cn, sql, cs), "GODOWN,COMPANY,PRODUCT NAME,BATCH NO,QUANTITY", "2000,3000,3500,1500,1500", "1,1,1,1,7", ",4,")
        Else
            Rpt_FillGrid(myform, cn, Rpt_CmdT(cn, sql, cs), "GODOWN,COMPANY,PRODUCT NAME,QUANTITY", "2000,3000,3500,1500", "1,1,1,7", ",3,")
        End If
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
