' Builds a purchase register from two dialog rounds. It takes the period, checks the date range,
' then reads the ticked options of the first dialog: bill kinds, returns, debit notes, amount
' columns, layout, daily or monthly, and amount basis. For a party-wise layout, a second dialog
' picks the suppliers and summary or detail. The choices are pushed onto DispRecord and passed to
' Rpt_BillRegister. DispStack and DispRecord come back through retval11.
Partial Public Class EvneVex

    ' PURCHASE REGISTER (Form11Registers, PURCHASE MONTHLY), the purchase side of
    ' Sk_SaleRegister_NOV2009_Main: asks the period, then the bills (purchase, transfer in or both),
    ' the purchase returns and debit notes, the amount columns, date/bill/party wise, daily or
    ' monthly and the amount basis; party-wise, then the suppliers (none ticked = all) and summary
    ' or detail; the register is shown by Rpt_BillRegister. Records the run and returns retval11;
    ' Nothing when a dialog is cancelled.
    Public Function Sk_PurchaseRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        ' The date dialog opens when shared dates are not used or either date is invalid.
        ' Comparing with "12:00:00 AM" catches a Date left at its default value.
        If UseReportDateUniv = False Or IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
            If Sk_CallDateDialog(constring, 0) = DateButtonClick.CancelButton Then Return Nothing
        End If
        ' "|SL|" pre-ticks NET AMT COL, DATE WISE, MONTHLY and NET AMOUNT. Lists 2 to 4 use select
        ' mode 2, so only one row can be picked; list 1 allows any number.
        Sk_LoadCusparty("|SL|PURCHASE,TRANSFERIN,INCLUDE PURCHASE RETURN,INCLUDE DEBIT NOTE,ON AMT COL,|SL|NET AMT COL,PURCHASE AMT COL", 1, "SELECT", "3000", "1", 1, cn, 0, "", "", "|SL|DATE WISE,BILL WISE,PARTY WISE", 1, "SELECT", "3000", "1", 2, cn, "DAILY,|SL|MONTHLY", 1, "SELECT", "3000", "1", 2, cn, "ON AMOUNT,|SL|NET AMOUNT,PURCHASE AMOUNT", 1, "SELECT", "3000", "1", 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Daily/Monthly Wise AMT", "", "", False)
        ' A cancelled dialog, or a grid holding only its header row, ends the run with Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Or SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Return Nothing
        ' ticks(1..7): purchase, transfer in, returns, debit notes, ON, NET and PURCHASE AMT columns;
        ' the chosen basis shows its own column too.
        Dim ticks(7) As Integer
        ' All four are Integer and start at 0. commo, mlf and pdetail stay 0 when nothing sets
        ' them.
        Dim commo, mlf, pdetail, i As Integer
        Dim typ As String = ""
        Dim parties As String = ""
        For i = 1 To 7
            ticks(i) = IIf(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1, 1, 0)
        Next
        For i = 1 To 3
            ' Row i of list 4 also ticks its own amount column. For example, NET AMOUNT (i = 2)
            ' sets ticks(6) and typ "NET AMT".
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then commo = i
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 1) = 1 Then ticks(4 + i) = 1 : typ = Choose(i, "ON AMT", "NET AMT", "PURCHASE AMT")
        Next
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then mlf = 1
        ' mlf is 1 for daily and 3 for monthly; only mlf = 3 reaches Rpt_BillRegister, as the
        ' month-wise flag.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then mlf = 3
        If commo = 3 Then
            Sk_LoadCusparty("SELECT pname, pcode FROM party WHERE accounttype = 2 ORDER BY pname", 0, "PARTY NAME,P.CODE", "3500,1000", "1,1", 1, cn, 0, "", "", "|SL|SUMMARY,DETAIL", 1, "SELECT", "3500", "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Party Wise Report", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked Or SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Return Nothing
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Column 3 holds the P.CODE field, so parties becomes a comma list of codes.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then parties = parties & IIf(parties = "", "", ",") & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
            Next
            ' When no supplier is ticked, every listed party is taken.
            If parties = "" Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    parties = parties & IIf(parties = "", "", ",") & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Next
            End If
            ' pdetail is 2 for DETAIL and 1 for SUMMARY; it stays 0 outside party-wise layouts.
            pdetail = IIf(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1, 2, 1)
        End If
        ' Closing after all grids are read; the SK_FrmCusparty property keeps the last form
        ' readable.
        SK_FrmCusparty.Close()
        cn.Close()
        Dim dt1 As String = Format(cdt1, "MM/dd/yyyy")
        Dim dt2 As String = Format(cdt2, "MM/dd/yyyy")
        ' When both ticks match (both or neither), opt is 3; when only TRANSFERIN is ticked, opt
        ' is 2.
        Dim opt As Integer = IIf(ticks(1) = ticks(2), 3, IIf(ticks(1) = 1, 1, 2))
        Dim rec() As Object = {myform, constring, dt1, dt2, CStr(cdt1), CStr(cdt2), opt, ticks(3), ticks(4), ticks(5), ticks(6), ticks(7), commo, mlf, typ, pdetail, parties}
        ' DispStack is passed ByVal, so the caller sees the new value only through retval11.
        ' DispRecord is an array, so its rows are written in place.
        DispStack = DispStack + 1
        ' Column 0 holds the record's tag, and columns 1 onward hold rec in order.
        DispRecord(DispStack, 0) = "PURCHASE REGISTER MONTHLY|PMS|" & 5
        For i = 0 To rec.Length - 1
            DispRecord(DispStack, i + 1) = rec(i)
        Next
        Rpt_BillRegister(myform, constring, True, cdt1, cdt2, opt, ticks(3), ticks(4), ticks(5), ticks(6), ticks(7), commo, mlf = 3, typ, "", False, pdetail = 2, parties, LoginOperator)
        ' The result is keyed "1" for the stack depth and "2" for the record table.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
