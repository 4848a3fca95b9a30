' Reads one grouped row for each bill from the chosen tables, then writes the grid directly: four
' label columns, the picked scheme columns in list order, and a bold total row. Each row fills all
' nine values of v, indexed by list number, so the picks only change which values are shown.
' Totals are kept for all nine, and the two percent columns are recomputed from the totals at the
' end.
Partial Public Class EvneVex
    ' Scheme ledger bill wise: one row per sale / transfer-out bill of the chosen companies' products
    ' in the period, with the scheme columns picked in the dialog. fd: 1 sale, 2 transfer out,
    ' 3 both. Gstring: company codes. Sstring: picked rows of the column list joined with "+"
    ' (1 AMT, 2 FREE, 3 RPL, 4 DISC1 %, 5 DISC1 AMT, 6 DISC2 %, 7 DISC2 AMT, 8 DISC(RS), 9 DISC AMT).
    Public Sub SK_SchemeLedger(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal fd As Integer, ByVal Gstring As String, ByVal Sstring As String, ByVal DATEFROM As Date, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim MainConn As New ADODB.Connection
        MainConn.Open(constring)
        Dim SqlStr As String = ""
        Dim part As String
        Dim t As Integer
        Dim vals As New List(Of Object)
        For t = 1 To 2
            ' fd = 3 passes this test for both t = 1 and t = 2, so both tables are read.
            If fd = t Or fd = 3 Then
                ' Both parts return the same column list so they can be joined with UNION ALL. amt
                ' is quantity * rate before any discount; the discount columns report the
                ' discounts separately.
                part = "SELECT '" & IIf(t = 1, "SALE", "TRANSFEROUT") & "' AS btype, h.invdate, h.invno, party.pname, sum(d.quantity*d.rate) AS amt, sum(d.freequantity) AS fre, sum(d.repqty) AS rpl," _
                    & " sum(d.discount1amt) AS d1, sum(d.discount2amt) AS d2, sum(d.discount3amt) AS d3, sum(d.discount4amt) AS d4, sum(d.discountrs) AS drs" _
                    & " FROM ((" & IIf(t = 1, "sale AS h INNER JOIN saledetail AS d", "transferout AS h INNER JOIN transferoutdetail AS d") & " ON h.invno=d.invno) INNER JOIN product ON d.pno1=product.pno1) LEFT JOIN party ON h.pcode=party.pcode" _
                    & " WHERE product.company IN (" & Rpt_Marks(Rpt_Items(Gstring)) & ") AND h.invdate BETWEEN ? AND ? GROUP BY h.invdate, h.invno, party.pname"
                ' The company codes are pushed before the dates because their marks come first in
                ' the part.
                vals.AddRange(Rpt_Items(Gstring)) : vals.Add(Rpt_MDY(p_Dt1)) : vals.Add(Rpt_MDY(p_Dt2))
                SqlStr = IIf(SqlStr = "", part, SqlStr & " UNION ALL " & part)
            End If
        Next
        Dim rs As New ADODB.Recordset
        ' ORDER BY 2, 3 sorts the union by position: invoice date, then bill number.
        rs.Open(Rpt_CmdT(MainConn, SqlStr & " ORDER BY 2, 3", vals.ToArray()), MainConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim names() As String = Split("AMT,FREE,RPL,DISC1 %,DISC1 AMT,DISC2 %,DISC2 AMT,DISC(RS),DISC AMT", ",")
        Dim pick As New List(Of Integer)
        Dim s As Object
        ' Entries outside 1..9 and repeats are dropped, and the sort fixes the column order; for
        ' example, '7+1+7+12' gives the columns AMT and DISC2 AMT.
        For Each s In Split(Sstring, "+")
            If Val(s) >= 1 And Val(s) <= 9 And Not pick.Contains(CInt(Val(s))) Then pick.Add(CInt(Val(s)))
        Next
        pick.Sort()
        Dim g As Object = myform.MSHFlexGrid1
        If LetterFormat = 0 Then myform.Show() Else myform.Hide()
        myform.Text = "SCHEME LEDGER BILL WISE"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, CSng(myform.Label3.Font.Size), Drawing.FontStyle.Bold)
        myform.Label3.Text = "Scheme Ledger Bill Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        g.Rows = 1
        g.set_Cols(4 + pick.Count)
        g.FixedRows = 1
        Dim c, r As Integer
        Dim heads() As String = {"TYPE", "DATE", "BILL NO", "PARTY"}
        For c = 0 To 3
            g.set_TextMatrix(0, c, heads(c))
            g.set_ColWidth(c, IIf(c = 3, 3000, 1300))
            g.set_ColAlignment(c, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        Next
        For c = 0 To pick.Count - 1
            g.set_TextMatrix(0, 4 + c, names(pick(c) - 1))
            g.set_ColWidth(4 + c, 1300)
            g.set_ColAlignment(4 + c, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
        Next
        ' Slot 0 is left unused so that v(k) and tot(k) match list number k.
        Dim v(9), tot(9) As Double
        Dim nCnt As Integer
        Do While Not rs.EOF
            ' The progress window opens on the first record; a cancel on a later record exits with
            ' the grid drawn only up to that point.
            If rs.AbsolutePosition = 1 Then
                nCnt = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
            ElseIf pmsProcessStatus(nCnt, "") Then
                Exit Sub
            End If
            v(1) = Val(rs.Fields("amt").Value & "")
            v(2) = Val(rs.Fields("fre").Value & "")
            v(3) = Val(rs.Fields("rpl").Value & "")
            v(5) = Val(rs.Fields("d1").Value & "")
            v(7) = Val(rs.Fields("d2").Value & "")
            v(8) = Val(rs.Fields("drs").Value & "")
            ' DISC AMT adds all four discount amounts and drs.
            v(9) = v(5) + v(7) + Val(rs.Fields("d3").Value & "") + Val(rs.Fields("d4").Value & "") + v(8)
            ' Percents are taken against amt and are 0 when amt is 0; for example, amt 2000 with
            ' d1 50 gives 2.50.
            v(4) = IIf(v(1) <> 0, v(5) * 100 / v(1), 0)
            v(6) = IIf(v(1) <> 0, v(7) * 100 / v(1), 0)
            r = g.Rows
            g.Rows = r + 1
            g.set_TextMatrix(r, 0, rs.Fields("btype").Value)
            g.set_TextMatrix(r, 1, Format(rs.Fields("invdate").Value, "dd/MM/yyyy"))
            g.set_TextMatrix(r, 2, rs.Fields("invno").Value & "")
            g.set_TextMatrix(r, 3, rs.Fields("pname").Value & "")
            For c = 0 To pick.Count - 1
                ' FREE and RPL are quantities, so they are shown without decimals.
                g.set_TextMatrix(r, 4 + c, Format(v(pick(c)), IIf(pick(c) = 2 Or pick(c) = 3, "0", "0.00")))
            Next
            ' All nine values are totalled, picked or not, so the percents recomputed below have
            ' the sums they need.
            For c = 1 To 9
                tot(c) = tot(c) + v(c)
            Next
            rs.MoveNext()
        Loop
        rs.Close()
        ' Bold total row; the percent columns show the percent of the total amount.
        tot(4) = IIf(tot(1) <> 0, tot(5) * 100 / tot(1), 0)
        tot(6) = IIf(tot(1) <> 0, tot(7) * 100 / tot(1), 0)
        r = g.Rows
        g.Rows = r + 1
        ' Row 0 is the header, so r - 1 is the number of bill rows; three bills give r = 4 and
        ' TOTAL : 3.
        g.set_TextMatrix(r, 3, "TOTAL : " & (r - 1))
        For c = 0 To pick.Count - 1
            g.set_TextMatrix(r, 4 + c, Format(tot(pick(c)), IIf(pick(c) = 2 Or pick(c) = 3, "0", "0.00")))
        Next
        ' Bold is applied across every visible column of the total row.
        For c = 0 To 3 + pick.Count
            g.Row = r : g.Col = c : g.CellFontBold = True
        Next
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(nCnt)
        MainConn.Close()
    End Sub
End Class
