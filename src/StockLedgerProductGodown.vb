' Fills the grid with a godown stock ledger for each chosen product. Each product gets a bold
' opening row from ReturnOpeningStock_g170318, one row per stock movement in the godown over the
' period with a running balance, and a CLOSING total row. Products are read first, in name order.
' For each product, the movements query is built by Rpt_StockMoves and read to its end before the
' next product starts. A progress window lets the user stop the loop.
Partial Public Class EvneVex

    ' GODOWN WISE PRODUCT LEDGER: for each product code in ptcode (pno1 list), the opening stock
    ' in godown gcode (godown name) at cdt1, each receipt and issue of that godown between
    ' vcsdt1 and vcsdt2 (MM/dd/yyyy) with the running balance, and the closing stock.
    Public Sub StockLedgerProductGodown(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal vcsdt1 As String, ByVal vcsdt2 As String, ByVal gcode As String, ByVal ptcode As String, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim sql As String
        myform.Text = "GODOWN WISE PRODUCT LEDGER"
        myform.Label3.Text = "GODOWN WISE PRODUCT LEDGER GODOWN: " & gcode & " FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy")
        ' Headings and widths are parallel comma lists, and both must keep seven entries, one per
        ' column.
        Dim heads() As String = Split("DATE,TYPE,DOC NO,PARTY,RECEIPT,ISSUE,BALANCE", ",")
        Dim widths() As String = Split("1200,1500,1200,3500,1200,1200,1200", ",")
        Dim c, r As Integer
        ' Setting Rows to 1 drops the rows of any earlier report and keeps only the heading row.
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(heads.Length)
        For c = 0 To heads.Length - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, c, heads(c))
            myform.MSHFlexGrid1.set_ColWidth(c, Val(widths(c)))
            ' The date, type, document and party columns are aligned left, and the three quantity
            ' columns are aligned right.
            myform.MSHFlexGrid1.set_ColAlignment(c, IIf(c < 4, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
        Next
        Dim prs As New ADODB.Recordset
        Dim pc() As Object = Rpt_Items(ptcode)
        ' Rpt_Marks writes one placeholder per code from Rpt_Items, and the same array supplies
        ' their values.
        prs.Open(Rpt_CmdT(cn, "select pno1, pname from product where pno1 in (" & Rpt_Marks(pc) & ") order by pname", pc), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim bal, tin, tout As Double
        Dim p As Object
        ' The period strings are turned into dates once, outside the product loop.
        Dim d1 As Date = Rpt_MDY(vcsdt1), d2 As Date = Rpt_MDY(vcsdt2)
        Dim proc As Object = pmsSetProcess("Please Wait !!! Preparing Report.....", "GODOWN WISE PRODUCT LEDGER")
        Do While prs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not prs.EOF
            ' When pmsProcessStatus returns True the product loop ends, and the rows already added
            ' stay in the grid.
            If pmsProcessStatus(proc, prs.Fields("pname").Value & "") = True Then Exit Do
            p = prs.Fields("pno1").Value
            ' This is the opening stock at cdt1 for this godown. Appending "" before Val gives 0
            ' when the value is empty or null.
            bal = Val(ReturnOpeningStock_g170318(p, cdt1, constring, gcode) & "")
            ' The receipt and issue totals restart for each product.
            tin = 0 : tout = 0
            r = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = r + 1
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, prs.Fields("pname").Value & "")
            ' OPENING goes in the party column, and the opening balance goes in BALANCE.
            myform.MSHFlexGrid1.set_TextMatrix(r, 3, "OPENING")
            myform.MSHFlexGrid1.set_TextMatrix(r, 6, Format(bal, "0.00"))
            ' Selecting this cell makes CellFontBold act on the product name alone.
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            Dim rs As New ADODB.Recordset
            Dim vals As New List(Of Object)
            ' The {p} and {g} tokens limit the moves to this product and godown. order by 1, 2
            ' sorts by date, then by type.
            sql = "select t.dt, t.typ, t.docno, party.pname as pn, t.qi as qin, t.qo as qout from (" & Rpt_StockMoves(True, d1, d2, " and {p}=? and {g}=?", New Object() {p, gcode}, vals) & ") as t left join party on t.pc=party.pcode order by 1, 2"
            rs.Open(Rpt_CmdT(cn, sql, vals.ToArray()), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
                ' Example: from an opening of 10, a receipt of 5 and then an issue of 3 show
                ' balances of 15 and 12.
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
            ' The array is indexed by column, so tin, tout and bal land in RECEIPT, ISSUE and
            ' BALANCE. The closing balance is the last running balance.
            Rpt_TotalRow(myform, "CLOSING", ",4,5,6,", New Double() {0, 0, 0, 0, tin, tout, bal})
            prs.MoveNext()
        Loop
        pmsCloseProcess(proc)
        prs.Close()
        cn.Close()
        ' The heading row is made fixed only when the grid holds rows.
        If myform.MSHFlexGrid1.Rows > 1 Then myform.MSHFlexGrid1.FixedRows = 1
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
