Partial Public Class EvneVex

    ' Godown Wise Godown Transfer: every stock transfer between godowns from fromdate to todate
    ' (MM/dd/yyyy), with a quantity total; fromgno and togno hold the godowns' names. GdwnNoList 0
    ' takes all godowns, else the transfers out of or into that godown number.
    Public Sub StockTransferReport(ByVal myform As Object, ByVal constring As String, ByVal fromdate As String, ByVal todate As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal GdwnNoList As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim sql As String
        Dim vals As New List(Of Object) From {Rpt_MDY(fromdate), Rpt_MDY(todate)}
        sql = "select stocktransfer.sdate, stocktransfer.transferno, stocktransfer.fromgno, stocktransfer.togno, product.pname, stocktransfer.batchno, stocktransfer.quantity" &
            " from ((stocktransfer left join godown as g1 on stocktransfer.fromgno=g1.godownname) left join godown as g2 on stocktransfer.togno=g2.godownname) left join product on stocktransfer.pno1=product.pno1" &
            " where stocktransfer.sdate between ? and ?"
        If GdwnNoList <> 0 Then sql = sql & " and (g1.godownno=? or g2.godownno=?)" : vals.Add(GdwnNoList) : vals.Add(GdwnNoList)
        sql = sql & " order by stocktransfer.sdate, stocktransfer.transferno, product.pname"
        myform.Text = "Godown Wise Godown Transfer"
        myform.Label3.Text = "Godown Wise Godown Transfer From: " & Format(cdt1, "dd/MM/yyyy") & " To: " & Format(cdt2, "dd/MM/yyyy")
        Rpt_FillGrid(myform, cn, Rpt_CmdT(cn, sql, vals.ToArray()), "DATE,TRANSFER NO,FROM GODOWN,TO GODOWN,PRODUCT NAME,BATCH NO,QUANTITY", "1200,1200,2000,2000,3500,1200,1200", "1,1,1,1,1,1,7", ",6,")
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
