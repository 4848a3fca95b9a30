' Lists every line of sale and/or transfer-out bills in a date range with the product's HSN and
' tax, ordered date-wise, then by type, bill and product, and totalled by Rpt_FillGrid.
Partial Public Class EvneVex

    ' HSN BILL COPY: every bill line between cdt1txt and cdt2txt (MM/dd/yyyy) date-wise, bill by
    ' bill, with the product's HSN (product.prodpack). InvoiceType 1 sales, 2 transfers out,
    ' 3 both; quantity, free, amount and tax are totalled.
    Public Sub RG_HSNBillCopyDateWise(ByVal myform As Object, ByVal constring As String, ByVal cdt1txt As String, ByVal cdt2txt As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal InvoiceType As Integer, ByVal LoginOperator As String)
        On Error Resume Next
        ' Any other type returns before a connection is opened.
        If InvoiceType < 1 Or InvoiceType > 3 Then Exit Sub
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim sql As String = ""
        Dim t As String
        Dim vals As New List(Of Object)
        For Each t In New String() {"sale", "transferout"}
            ' Type 1 reads sale only, 2 transferout only, and 3 both.
            If (t = "sale" And InvoiceType <> 2) Or (t = "transferout" And InvoiceType <> 1) Then
                If sql <> "" Then sql = sql & " union all "
                sql = sql & "select " & t & ".invdate, '" & UCase(t) & "', " & t & ".invno, party.pname, product.prodpack, product.pname, " & t & "detail.quantity, " & t & "detail.freequantity, " & t & "detail.amount, " & t & "detail.taxper, " & t & "detail.tax" &
                    " from ((" & t & "detail inner join " & t & " on " & t & "detail.invno=" & t & ".invno) left join party on " & t & ".pcode=party.pcode) left join product on " & t & "detail.pno1=product.pno1" &
                    " where " & t & ".invdate between ? and ?"
                ' Each part binds its own from and to dates, in the order of its two ? marks.
                vals.Add(Rpt_MDY(cdt1txt)) : vals.Add(Rpt_MDY(cdt2txt))
            End If
        Next
        ' Ordinal positions (date, type, bill no, product name) sort the whole union regardless of
        ' each part's column names.
        sql = sql & " order by 1, 2, 3, 6"
        myform.Text = "HSN BILL COPY"
        myform.Label3.Text = "HSN BILL COPY FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy")
        ' The sums list totals QTY, FREE, AMOUNT and TAX, columns 6, 7, 8 and 10.
        Rpt_FillGrid(myform, cn, Rpt_CmdT(cn, sql, vals.ToArray()), "DATE,TYPE,BILL NO,PARTY,HSN CODE,PRODUCT NAME,QTY,FREE,AMOUNT,TAX PLAN,TAX", "1200,1300,1000,3000,1200,3000,900,900,1200,1500,1100", "1,1,1,1,1,1,7,7,7,1,7", ",6,7,8,10,")
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
