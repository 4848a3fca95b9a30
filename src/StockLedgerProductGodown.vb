Partial Public Class EvneVex

    ' GODOWN WISE PRODUCT LEDGER: for each product code in ptcode (pno1 list), the opening stock
    ' in godown gcode (godown name) at cdt1, each receipt and issue of that godown between
    ' vcsdt1 and vcsdt2 (MM/dd/yyyy) with the running balance, and the closing stock.
    Public Sub StockLedgerProductGodown(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal vcsdt1 As String, ByVal vcsdt2 As String, ByVal gcode As String, ByVal ptcode As String, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim d As String = " between ? and ? and "
        Dim sql As String
        sql = "select purchase.sdate as dt, 'PURCHASE' as typ, purchase.invno as docno, party.pname as pn, qtybilled+qtyfree+qtyrepl as qin, 0 as qout from (purchasedetail inner join purchase on purchasedetail.sno=purchase.sno) left join party on purchase.pcode=party.pcode where purchase.sdate" & d & "purchasedetail.pno1=? and purchasedetail.godownname=?" &
            " union all select transferin.sdate, 'TRANSFER IN', transferin.invno, party.pname, qtybilled+qtyfree+qtyrepl, 0 from (transferindetail inner join transferin on transferindetail.sno=transferin.sno) left join party on transferin.pcode=party.pcode where transferin.postinginreport=true and transferin.sdate" & d & "transferindetail.pno1=? and transferindetail.godownname=?" &
            " union all select credit.creditdate, 'CREDIT', credit.creditno, party.pname, quantity+quantityfree, 0 from (creditdetail inner join credit on creditdetail.creditno=credit.creditno) left join party on credit.pcode=party.pcode where creditdetail.status='F' and credit.creditdate" & d & "creditdetail.pno1=? and creditdetail.godownname=?" &
            " union all select sale.invdate, 'SALE', sale.invno, party.pname, 0, quantity+freequantity+repqty from (saledetail inner join sale on saledetail.invno=sale.invno) left join party on sale.pcode=party.pcode where sale.invdate" & d & "saledetail.pno1=? and saledetail.godownname=?" &
            " union all select transferout.invdate, 'TRANSFER OUT', transferout.invno, party.pname, 0, quantity+freequantity+repqty from (transferoutdetail inner join transferout on transferoutdetail.invno=transferout.invno) left join party on transferout.pcode=party.pcode where transferout.postinginreport=true and transferout.invdate" & d & "transferoutdetail.pno1=? and transferoutdetail.godownname=?" &
            " union all select debit.creditdate, 'DEBIT', debit.creditno, party.pname, 0, quantity+quantityfree from (debitdetail inner join debit on debitdetail.creditno=debit.creditno) left join party on debit.pcode=party.pcode where debitdetail.status='F' and debit.creditdate" & d & "debitdetail.pno1=? and debitdetail.godownname=?" &
            " order by 1, 2"
        myform.Text = "GODOWN WISE PRODUCT LEDGER"
        myform.Label3.Text = "GODOWN WISE PRODUCT LEDGER GODOWN: " & gcode & " FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy")
        Dim heads() As String = Split("DATE,TYPE,DOC NO,PARTY,RECEIPT,ISSUE,BALANCE", ",")
        Dim widths() As String = Split("1200,1500,1200,3500,1200,1200,1200", ",")
        Dim c, r As Integer
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(heads.Length)
        For c = 0 To heads.Length - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, c, heads(c))
            myform.MSHFlexGrid1.set_ColWidth(c, Val(widths(c)))
            myform.MSHFlexGrid1.set_ColAlignment(c, IIf(c < 4, 1, 7))
        Next
        Dim prs As New ADODB.Recordset
        Dim pc() As Object = Rpt_Items(ptcode)
        prs.Open(Rpt_CmdT(cn, "select pno1, pname from product where pno1 in (" & Rpt_Marks(pc) & ") order by pname", pc), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim bal, tin, tout As Double
        Dim p As Object
        Dim d1 As Date = Rpt_MDY(vcsdt1), d2 As Date = Rpt_MDY(vcsdt2)
        Dim proc As Object = pmsSetProcess("Please Wait !!! Preparing Report.....", "GODOWN WISE PRODUCT LEDGER")
        Do While prs.State = 1 AndAlso Not prs.EOF
            If pmsProcessStatus(proc, prs.Fields("pname").Value & "") = True Then Exit Do
            p = prs.Fields("pno1").Value
            bal = Val(ReturnOpeningStock_g170318(p, cdt1, constring, gcode) & "")
            tin = 0 : tout = 0
            r = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = r + 1
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, prs.Fields("pname").Value & "")
            myform.MSHFlexGrid1.set_TextMatrix(r, 3, "OPENING")
            myform.MSHFlexGrid1.set_TextMatrix(r, 6, Format(bal, "0.00"))
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            Dim rs As New ADODB.Recordset
            rs.Open(Rpt_CmdT(cn, sql, d1, d2, p, gcode, d1, d2, p, gcode, d1, d2, p, gcode, d1, d2, p, gcode, d1, d2, p, gcode, d1, d2, p, gcode), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Do While rs.State = 1 AndAlso Not rs.EOF
                bal = bal + Val(rs.Fields("qin").Value & "") - Val(rs.Fields("qout").Value & "")
                tin = tin + Val(rs.Fields("qin").Value & "")
                tout = tout + Val(rs.Fields("qout").Value & "")
                r = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = r + 1
                myform.MSHFlexGrid1.set_TextMatrix(r, 0, Format(CDate(rs.Fields("dt").Value), "dd/MM/yyyy"))
                myform.MSHFlexGrid1.set_TextMatrix(r, 1, rs.Fields("typ").Value & "")
                myform.MSHFlexGrid1.set_TextMatrix(r, 2, rs.Fields("docno").Value & "")
                myform.MSHFlexGrid1.set_TextMatrix(r, 3, rs.Fields("pn").Value & "")
                myform.MSHFlexGrid1.set_TextMatrix(r, 4, Format(Val(rs.Fields("qin").Value & ""), "0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(r, 5, Format(Val(rs.Fields("qout").Value & ""), "0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(r, 6, Format(bal, "0.00"))
                rs.MoveNext()
            Loop
            rs.Close()
            Rpt_TotalRow(myform, "CLOSING", ",4,5,6,", New Double() {0, 0, 0, 0, tin, tout, bal})
            prs.MoveNext()
        Loop
        pmsCloseProcess(proc)
        prs.Close()
        cn.Close()
        If myform.MSHFlexGrid1.Rows > 1 Then myform.MSHFlexGrid1.FixedRows = 1
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
