' Produces a cash book grid: an opening balance, then every cash entry in the range in date and
' voucher order with receipt, payment and running balance. A day total follows each change of
' date, and a final total ends the grid. One three-part UNION ALL query text serves two passes:
' summed from the year start to the day before the range for the opening balance, then listed over
' the range. Each part drops lines posted on accounttype 16, so only the other side of each cash
' movement appears.
Partial Public Class EvneVex

    ' CASH BOOK REGISTER: the cash (mop 'C') money receipts and journal vouchers, and the vouchers
    ' with a line on the cash account, between strch1 and strch2 (MM/dd/yyyy) day by day, receipts
    ' (credit to the party) and payments (debit to the party; the cash account's own lines,
    ' accounttype 16, are left out) with the running balance; the opening balance is the cash
    ' moved from the year start dt10 to the day before cdt1. Each day ends with a bold day total.
    Public Sub Sk_CashDaybook_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal strch1 As String, ByVal strch2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal dt10 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The three parts are money receipts and journals with mop 'C', and vouchers having any
        ' line on an accounttype 16 party. The 'MRT-', 'JV-' and 'VHR-' prefixes keep numbers from
        ' the three tables apart. The "is null" test keeps lines whose party has no match in the
        ' left join, which the <> 16 comparison alone would drop.
        Dim q As String = "select [money].mdate as dt, 'MRT-' + [money].mno as vno, party.pname as pn, [money].narration as nr, moneydetail.cramount as rc, moneydetail.dramount as py from ([money] inner join moneydetail on [money].mno=moneydetail.mno) left join party on moneydetail.pcode=party.pcode where [money].mop='C' and (party.accounttype is null or party.accounttype<>16) and [money].mdate between ? and ?" &
            " union all select journal.mdate, 'JV-' + journal.mno, party.pname, journal.narration, journaldetail.cramount, journaldetail.dramount from (journal inner join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode where journal.mop='C' and (party.accounttype is null or party.accounttype<>16) and journal.mdate between ? and ?" &
            " union all select voucher.mdate, 'VHR-' + voucher.mno, party.pname, voucher.narration, voucherdetail.cramount, voucherdetail.dramount from (voucher inner join voucherdetail on voucher.mno=voucherdetail.mno) left join party on voucherdetail.pcode=party.pcode where voucher.mno in (select c.mno from voucherdetail as c inner join party as k on c.pcode=k.pcode where k.accounttype=16) and (party.accounttype is null or party.accounttype<>16) and voucher.mdate between ? and ?"
        Dim bal As Double = 0
        Dim rs As New ADODB.Recordset
        ' The opening balance is summed only when dt10 has a year after 1900 and falls before the
        ' range start; otherwise it stays 0.
        If Year(dt10) > 1900 And dt10 < cdt1 Then
            ' Each union part has its own pair of ? marks, so the pair dt10 to the day before cdt1
            ' is passed three times.
            rs.Open(Rpt_CmdT(cn, "select sum(rc) as r, sum(py) as p from (" & q & ") as t", dt10, cdt1.AddDays(-1), dt10, cdt1.AddDays(-1), dt10, cdt1.AddDays(-1)), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                ' Receipts minus payments, e.g. 5000 received and 3200 paid gives an opening
                ' balance of 1800.
                bal = Val(rs.Fields("r").Value & "") - Val(rs.Fields("p").Value & "")
                rs.Close()
            End If
        End If
        myform.Text = "CASH BOOK REGISTER"
        myform.Label3.Text = "CASH BOOK REGISTER FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy")
        Dim heads() As String = Split("DATE,VOUCHER NO,PARTY,NARRATION,RECEIPT,PAYMENT,BALANCE", ",")
        Dim widths() As String = Split("1200,1200,3500,3000,1300,1300,1400", ",")
        Dim c, r As Integer
        ' Row 0 holds the headings, and row 1 is kept for the opening balance line.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(heads.Length)
        For c = 0 To heads.Length - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, c, heads(c))
            myform.MSHFlexGrid1.set_ColWidth(c, Val(widths(c)))
            myform.MSHFlexGrid1.set_ColAlignment(c, IIf(c < 4, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
        Next
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.set_TextMatrix(1, 2, "OPENING BALANCE")
        myform.MSHFlexGrid1.set_TextMatrix(1, 6, Format(bal, "0.00"))
        Dim day As String = ""
        Dim dr, dp, tr, tp As Double
        rs = New ADODB.Recordset
        ' "order by 1, 2" sorts by column position, date then voucher text, because the union's
        ' column names come from its first part.
        rs.Open(Rpt_CmdT(cn, q & " order by 1, 2", Rpt_MDY(strch1), Rpt_MDY(strch2), Rpt_MDY(strch1), Rpt_MDY(strch2), Rpt_MDY(strch1), Rpt_MDY(strch2)), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            ' A new date closes the previous day. Its total row carries the day's receipts and
            ' payments at positions 4 and 5 and the balance reached at position 6, after which the
            ' day sums restart.
            If day <> "" And day <> Format(CDate(rs.Fields("dt").Value), "dd/MM/yyyy") Then
                Rpt_TotalRow(myform, "DAY TOTAL", ",4,5,6,", New Double() {0, 0, 0, 0, dr, dp, bal})
                dr = 0 : dp = 0
            End If
            day = Format(CDate(rs.Fields("dt").Value), "dd/MM/yyyy")
            dr = dr + Val(rs.Fields("rc").Value & "") : tr = tr + Val(rs.Fields("rc").Value & "")
            dp = dp + Val(rs.Fields("py").Value & "") : tp = tp + Val(rs.Fields("py").Value & "")
            ' The running balance carries on from the opening figure: 1800, plus a receipt of 500,
            ' minus a payment of 200 gives 2100.
            bal = bal + Val(rs.Fields("rc").Value & "") - Val(rs.Fields("py").Value & "")
            r = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = r + 1
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, day)
            myform.MSHFlexGrid1.set_TextMatrix(r, 1, rs.Fields("vno").Value & "")
            myform.MSHFlexGrid1.set_TextMatrix(r, 2, rs.Fields("pn").Value & "")
            myform.MSHFlexGrid1.set_TextMatrix(r, 3, rs.Fields("nr").Value & "")
            myform.MSHFlexGrid1.set_TextMatrix(r, 4, Format(Val(rs.Fields("rc").Value & ""), "0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(r, 5, Format(Val(rs.Fields("py").Value & ""), "0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(r, 6, Format(bal, "0.00"))
            rs.MoveNext()
        Loop
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        ' The last day is only closed here, because day changes are detected on the next row. No
        ' rows means no day total.
        If day <> "" Then Rpt_TotalRow(myform, "DAY TOTAL", ",4,5,6,", New Double() {0, 0, 0, 0, dr, dp, bal})
        ' Receipts and payments here cover the range only, without the opening balance, while the
        ' balance column shows the closing balance rather than a sum.
        Rpt_TotalRow(myform, "TOTAL", ",4,5,6,", New Double() {0, 0, 0, 0, tr, tp, bal})
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
