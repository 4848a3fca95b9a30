' Fills the form's flex grid with a lorry ledger: one row per stock-transfer group whose lorry
' number is in the chosen list and whose date is in the range, showing fare, quantity and amount.
' A yellow totals row follows when more than one row was listed. MR_Lorryledger_Main collects the
' lorry numbers and dates, formats them, and calls MR_Lorryledger. MR_Lorryledger opens its own
' connection, runs one grouped query, writes the grid, logs the run with WriteUserlog and closes
' the connection.
Imports ADODB
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex

    ''' <summary>
    ''' pcCode is pasted into an SQL IN list, so it must already be quoted and comma-separated, e.g.
    ''' 'AB12','BLANK'. p_Dt1 and p_Dt2 go between # marks, and MR_Lorryledger_Main passes them as
    ''' MM/dd/yyyy text; cdt1 and cdt2 only feed the caption.
    ''' </summary>
    Public Sub MR_Lorryledger(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcCode As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim Myerr As New clsPmsErrorLog
        Dim cq As String
        Dim bankname As Object = ""
        Dim branchname As Object = ""
        Dim chequeno As Object = 0, ex As Object = 0, cnt As Object = 0, pcStockGroup As Object = 0
        Dim c As ADODB.Connection
        c = New ADODB.Connection
        c.Open(constring)
        Dim rs As ADODB.Recordset
        rs = New ADODB.Recordset
        ' Row 0 holds the headers, and the row count grows by one for every record written, so the
        ' rows past the last written one stay empty.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.Rows = 2
        Dim totamt As Double
        Dim totqty As Double
        Dim j As Integer
        Dim n As Integer = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "TRANS NO")
        Dim srno As Integer
        myform.MSHFlexGrid1.set_ColWidth(n, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        n = n + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "TRANS DATE")
        myform.MSHFlexGrid1.set_ColWidth(n, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        n = n + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "LORRY NO")
        myform.MSHFlexGrid1.set_ColWidth(n, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        n = n + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "DRIVER")
        myform.MSHFlexGrid1.set_ColWidth(n, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        n = n + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "FARE")
        myform.MSHFlexGrid1.set_ColWidth(n, 1200)
        ' Alignment 7 right-aligns the numeric columns, and 1 left-aligns the text columns.
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        n = n + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "QTY")
        myform.MSHFlexGrid1.set_ColWidth(n, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        n = n + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "AMOUNT")
        myform.MSHFlexGrid1.set_ColWidth(n, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        n = n + 1
        ' Rows goes from 2 to 3 here, so the first record written to row 1 already has empty rows
        ' below it.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.Text = "Lorry Ledger"

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' The caption shows the range as dd/MM/yy, and the same text, cut to 200 characters, is
        ' what WriteUserlog stores.
        myform.Label3.Text = "Lorry Ledger From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        myform.Show()
        srno = 0
        j = 1
        n = 0
        ' Null or empty lrno values become 'BLANK' before the IN test, so a picked BLANK entry
        ' matches them. Quantity and amount are summed per transfer number, date, lorry, driver
        ' and fare, so two lines of one transfer at the same fare give one row.
        cq = " select transferno,sdate,lrno,drivername,FareChargePerQty as fare,sum(quantity) as qty,sum(TotalFarechargeperqtyamt) as amt from stocktransfer where iif(isnull(stocktransfer.lrno) or stocktransfer.lrno='','BLANK',stocktransfer.lrno) in (" & pcCode & ") and stocktransfer.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # group by transferno,sdate,lrno,drivername,FareChargePerQty "
        ' Cursor type 3 is a static cursor, which makes RecordCount report the real number of
        ' rows.
        rs.Open(cq, c, 3)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        bankname = ""
        branchname = ""
        totqty = 0
        chequeno = 0
        totamt = 0
        ex = 0
        cnt = 0
        pcStockGroup = 0
        ' With errors skipped, a query that fails to open leaves rs closed, and this State check
        ' then writes no rows instead of stopping the report.
        While rs.State = 1 AndAlso Not rs.EOF
            n = 0
            myform.MSHFlexGrid1.set_TextMatrix(j, n, rs.Fields("transferno").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, n, rs.Fields("sdate").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, n, rs.Fields("lrno").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, n, rs.Fields("drivername").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, n, Format(rs.Fields("fare").Value, "########0.00"))
            n = n + 1
            ' Val turns quantity and amount into numbers for the running totals; fare and amount
            ' are shown with two decimals, and quantity is shown as it is.
            myform.MSHFlexGrid1.set_TextMatrix(j, n, Val(rs.Fields("qty").Value))
            n = n + 1
            totqty = totqty + Val(rs.Fields("qty").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, n, Format(Val(rs.Fields("amt").Value), "########0.00"))
            n = n + 1
            totamt = totamt + Val(rs.Fields("amt").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            j = j + 1
            cnt = cnt + 1
            rs.MoveNext()
        End While
        ' Totals appear only with two or more rows. For example, quantities 2, 3 and 5 put 10.00
        ' under QTY in the row after the last record, beside the word Total:.
        If cnt > 1 Then
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Total:")
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(totqty, "########0.00"))
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(totamt, "########0.00"))
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            j = j + 1
        End If
        ' Logging happens even when no row was found, so every run of the report leaves a user-log
        ' entry.
        WriteUserlog(myform.Text, VB.Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If c.State = 1 Then
            c.Close()
        End If
    End Sub
End Class
