' Opens its own connection and builds one line source with a company filter over partyStr's codes.
' It then groups that source either by maker and date, optionally adding product, into a grouped
' grid, or by maker alone into a flat grid with a Total row. Both layouts read the same derived
' table with the same vals, and the period label is written to the user log at the end.
Partial Public Class EvneVex

    ' Company profit report of cdt1..cdt2 for the makers partyStr (codes): ReportType 1 sales, 2
    ' transfers out, 3 both; the sale amount, its cost (quantity at the batch's purchase rate) and
    ' the profit, DateVisibility 1 date and product-wise, 2 date-wise, else one row a maker.
    Public Sub SK_CompanyProfitReport(ByVal myform As Object, ByVal constring As String, ByVal fdt1 As String, ByVal fdt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal partyStr As String, ByVal DateVisibility As Integer, ByVal ReportType As Integer, ByVal tpdate As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Errors do not stop the routine, so after a failed open or query the remaining steps
        ' still run, including the log entry.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim pcs() As Object = Rpt_Items(partyStr)
        Dim vals As New List(Of Object)
        ' Choose is 1-based, and any ReportType other than 1 or 2 takes the third choice. So
        ' ReportType 2 gives "transferout", while 0 or 4 give sales and transfers out together.
        Dim src As String = Rpt_LineSrc(Choose(If(ReportType = 1 Or ReportType = 2, ReportType, 3), "sale", "transferout", "sale,transferout"), cdt1, cdt2, " and product.company in (" & Rpt_Marks(pcs) & ")", New Object() {pcs}, vals)
        Dim title As String = "COMPANY PROFIT REPORT"
        Dim label As String = title & " FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy")
        Dim sums As String = "sum(qty), sum(amt), sum(cost), sum(amt-cost)"
        If DateVisibility = 1 Or DateVisibility = 2 Then
            ' k adds the product column to the select, group by and order by alike. With
            ' DateVisibility 2 it is empty, giving one row per maker and date.
            Dim k As String = If(DateVisibility = 1, ", prod", "")
            Dim rs As New ADODB.Recordset
            rs.Open(Rpt_CmdT(cn, "select comp, format(dt,'dd/mm/yyyy')" & k & ", " & sums & " from (" & src & ") as x group by comp, dt" & k & " order by comp, dt" & k, vals.ToArray()))
            ' The PRODUCT heading and its 3000 width appear only for DateVisibility 1, giving six
            ' columns against five otherwise.
            SkFillGroupedGrid(myform, rs, Split("COMPANY / DATE," & If(DateVisibility = 1, "PRODUCT,", "") & "QTY,SALE AMOUNT,COST,PROFIT", ","), If(DateVisibility = 1, New Integer() {3000, 3000, 1000, 1500, 1500, 1500}, New Integer() {3000, 1000, 1500, 1500, 1500}), If(DateVisibility = 1, 2, 1), title, label)
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        Else
            myform.Text = title
            myform.Label3.Text = label
            ' sumCols ",1,2,3,4," totals every numeric column with two decimals. Alignment 7 is
            ' right-centre and 1 is left-centre, so the company name stays left in column 0 under
            ' the Total caption.
            Rpt_FillGrid(myform, cn, Rpt_CmdT(cn, "select comp, " & sums & " from (" & src & ") as x group by comp order by comp", vals.ToArray()), "COMPANY,QTY,SALE AMOUNT,COST,PROFIT", "3500,1000,1500,1500,1500", "1,7,7,7,7", ",1,2,3,4,")
        End If
        cn.Close()
        ' Only the first 200 characters of the label go into the log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
