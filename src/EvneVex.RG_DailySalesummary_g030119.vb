' Builds a per-product daily sales report for a date range into the grid of the form passed as
' Form11. It first settles the range, held in cdt1 and cdt2 outside this method, from the caller,
' the company year or a date dialog. It then lets the user pick products through the
' SK_FrmCusparty selection form. Finally it queries summed quantities with last purchase and sale
' rates per product and fills one row per product, followed by a totals row. Sk_LoadCusparty must
' run before the selection grid and check box are read, and the form is closed only after both
' have been read.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Windows.Forms
Partial Public Class EvneVex

    Public Sub RG_DailySalesummary_g030119(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution continues; a failed query leaves rs
        ' closed, so the loop below checks rs.State before reading.
        On Error Resume Next
        Dim I As Object
        Dim srl As Object
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        Dim s As Date
        Dim PcodeStr As String
        Dim srhead As String
        Dim srlngth As String
        Dim srtype As String
        Dim sQl1 As String
        Dim Pcount As Integer
        Dim Op1 As Integer
        Dim cusval As Double
        Dim pday As Double
        Dim GrossVal As Double
        Dim NetVal As Double
        Dim TotalClosQty As Double
        Dim TotalsQty As Double
        Dim ind As Integer
        Dim ledgername As String
        Dim rs As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset

        ' The effective range goes into cdt1 and cdt2, which later code and the date dialog use
        ' instead of the parameters.
        cdt1 = cddt1 : cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs2Date As New ADODB.Recordset
            sQl1 = "SELECT yearfrom, yearto,prefix From company"
            rs2Date.Open(sQl1, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date equal to midnight of the default date is treated as missing, so an unset Date
            ' parameter falls back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or (cdt1 = CDate("12:00:00 AM")) Or Not IsDate(cdt2) Or (cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rs2Date.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs2Date.Fields("yearto").Value
                cdt1.AddDays(1)
                s = rs2Date.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs2Date.Close()
            ' Whether or not dates were supplied, the dialog is shown here; a return of 5 closes
            ' the connection and ends the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Sub
        Else
            ' In this branch the dialog appears only when a date is missing.
            If (IsDate(cdt1) = False) Or (cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False) Or (cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Sub
            End If
        End If
        Dim StrDateFrom, StrDateTo As String

        ' US month/day order suits the #date# literals used in the SQL below.
        StrDateFrom = Format(cdt1, "MM/dd/yyyy") : StrDateTo = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2

        ' Packing is built from pack1 and pack2; for example, 10 and 2 give "10X2".
        sQl1 = "SELECT product.pname, product.groupname, LTrim(RTrim(Str(product.pack1)))+'X'+LTrim(RTrim(Str(product.pack2))) AS pack, party.pname AS company, product.pno1 FROM product LEFT JOIN party ON product.company = party.pcode ORDER BY product.pname"
        srhead = "PRODUCT NAME,GROUP NAME,PACKING,COMPANY,CODE"
        srlngth = "3000,2000,1200,2500,1000"
        srtype = "1,1,1,1,1"
        ' Shows the product selection form; its grid, reject box and Check1 are read once it
        ' returns.
        Sk_LoadCusparty(sQl1, 0, srhead, srlngth, srtype, 1, conn, 1, "", "Show Free Quantity", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then conn.Close() : Exit Sub
        Pcount = 0 : PcodeStr = ""
        ' A row counts as chosen when column 1 reads 1, and its code comes from column 6; ticking
        ' codes 12 and 40 gives "12,40".
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 1) = 1 Then
                If PcodeStr = "" Then
                    PcodeStr = CStr(Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 6)))
                Else
                    PcodeStr = PcodeStr & "," & CStr(Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 6)))
                End If
                Pcount = 1
            End If
        Next
        ' With nothing ticked, every listed product goes into the IN list. If the grid has no
        ' rows, the list stays empty and the main query opens nothing.
        If Pcount = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If PcodeStr = "" Then
                    PcodeStr = CStr(Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 6)))
                Else
                    PcodeStr = PcodeStr & "," & CStr(Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 6)))
                End If
            Next
        End If

        Op1 = 0
        ' Op1 = 1 adds free quantity into the DL.SALE column and its total.
        If SK_FrmCusparty.Check1.Checked = True Then Op1 = 1

        SK_FrmCusparty.Close()


        Dim srn As Integer
        ' The array has room for 21 headers, but srn counts only the 11 filled, and that count
        ' becomes the column count.
        Dim Col1() As String = New String(21 - 1) {}
        srn = 0
        Col1(srn) = "SNO"
        srn = srn + 1
        Col1(srn) = "CODE"
        srn = srn + 1
        Col1(srn) = "NAME"
        srn = srn + 1
        Col1(srn) = "DL.SALE"
        srn = srn + 1
        Col1(srn) = "P.PRICE"
        srn = srn + 1
        Col1(srn) = "P.VALUE"
        srn = srn + 1
        Col1(srn) = "SL.PRICE"
        srn = srn + 1
        Col1(srn) = "SL.VALUE"
        srn = srn + 1
        Col1(srn) = "MARGIN"
        srn = srn + 1
        Col1(srn) = "BAL QTY"
        srn = srn + 1
        Col1(srn) = "CU.SALE"
        srn = srn + 1

        ' The grid has a header row plus one empty row; each product row adds one more.
        Form11.MSHFlexGrid1.Rows = 2
        Form11.MSHFlexGrid1.set_Cols(srn)
        For srl = 0 To srn - 1
            Form11.MSHFlexGrid1.set_TextMatrix(0, srl, Col1(srl))
        Next

        ' Alignment 1 is left-center and 7 is right-center, so text columns sit left and numeric
        ' columns right.
        Form11.MSHFlexGrid1.set_ColWidth(0, 1000)
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        Form11.MSHFlexGrid1.set_ColWidth(1, 1000)
        Form11.MSHFlexGrid1.set_ColAlignment(1, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)


        Form11.MSHFlexGrid1.set_ColWidth(2, 3000)
        Form11.MSHFlexGrid1.set_ColAlignment(2, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        Form11.MSHFlexGrid1.set_ColWidth(3, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(3, 7)

        Form11.MSHFlexGrid1.set_ColWidth(4, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(4, 7)
        Form11.MSHFlexGrid1.set_ColWidth(5, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(5, 7)
        Form11.MSHFlexGrid1.set_ColWidth(6, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(6, 7)
        Form11.MSHFlexGrid1.set_ColWidth(7, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(7, 7)

        Form11.MSHFlexGrid1.set_ColWidth(8, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(8, 7)
        Form11.MSHFlexGrid1.set_ColWidth(9, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(9, 7)

        Form11.MSHFlexGrid1.set_ColWidth(10, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(10, 7)

        Form11.Text = "PLU SALE REPORT (DAILY -Z)"
        Form11.Label3.Text = "PLU SALE REPORT (DAILY -Z)" & " FROM " & cdt1 & " TO " & cdt2

        Form11.Show()

        ' Groups sale lines by product inside the range, taking Last() of the stock purchase rate
        ' and the sale rate. Stock is matched on both batch and product code.
        sQl1 = "SELECT product.pno1, product.pname, SUM(saledetail.quantity) AS Qty,SUM(saledetail.freequantity) AS Free, last(stock.purchaserate) as purrate, last(saledetail.rate) as rate1 FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN stock ON (saledetail.batchno = stock.batchno) AND (saledetail.pno1 = stock.pno1)) LEFT JOIN product ON saledetail.pno1 = product.pno1 WHERE sale.invdate BETWEEN #" & StrDateFrom & "# AND #" & StrDateTo & "# and product.pno1 in (" & PcodeStr & ") group by product.pno1, product.pname ORDER BY  product.pname"


        rs.Open(sQl1, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


        ' cusval is the serial shown in SNO, and ind is the grid row, starting below the header.
        cusval = 1 : ind = 1
        Dim total As Double = 0.0

        Do While rs.State = 1 AndAlso rs.EOF = False

            Form11.MSHFlexGrid1.set_TextMatrix(ind, 0, Format(cusval, "0000"))
            cusval = cusval + 1
            Form11.MSHFlexGrid1.set_TextMatrix(ind, 1, rs.Fields("pno1").Value)
            Form11.MSHFlexGrid1.set_TextMatrix(ind, 2, rs.Fields("pname").Value)
            If Op1 = 1 Then
                Dim FreeQty As Double = 0.0
                If Not IsDBNull(rs.Fields("Free").Value) Then FreeQty = rs.Fields("Free").Value
                ' Free quantity affects only this column and the total; values below use Qty
                ' alone. With Qty 10 and Free 2, it shows 12.00 while the values use 10.
                Form11.MSHFlexGrid1.set_TextMatrix(ind, 3, Format(Val(rs.Fields("Qty").Value + FreeQty), "######0.00"))
                total = total + rs.Fields("Qty").Value + FreeQty
            Else
                Form11.MSHFlexGrid1.set_TextMatrix(ind, 3, Format(rs.Fields("Qty").Value, "######0.00"))
                total = total + rs.Fields("Qty").Value
            End If

            Form11.MSHFlexGrid1.set_TextMatrix(ind, 4, Format(rs.Fields("purrate").Value, "######0.00"))
            Form11.MSHFlexGrid1.set_TextMatrix(ind, 5, Format(rs.Fields("purrate").Value * rs.Fields("Qty").Value, "######0.00"))
            ' Totals add the already formatted cell text, so each row is rounded to two decimals
            ' before summing.
            pday = pday + Val(Form11.MSHFlexGrid1.get_TextMatrix(ind, 5))
            Form11.MSHFlexGrid1.set_TextMatrix(ind, 6, Format(rs.Fields("rate1").Value, "######0.00"))
            Form11.MSHFlexGrid1.set_TextMatrix(ind, 7, Format(rs.Fields("rate1").Value * rs.Fields("Qty").Value, "######0.00"))
            GrossVal = GrossVal + Val(Form11.MSHFlexGrid1.get_TextMatrix(ind, 7))
            ' Margin is sale value minus purchase value. For example, 10 units bought at 5.00
            ' (50.00) and sold at 6.50 (65.00) give 15.00. NetVal adds the raw margin before the
            ' cell is reformatted.
            Form11.MSHFlexGrid1.set_TextMatrix(ind, 8, Val(Form11.MSHFlexGrid1.get_TextMatrix(ind, 7)) - Val(Form11.MSHFlexGrid1.get_TextMatrix(ind, 5)))
            NetVal = NetVal + Val(Form11.MSHFlexGrid1.get_TextMatrix(ind, 8))
            Form11.MSHFlexGrid1.set_TextMatrix(ind, 8, Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(ind, 8)), "########0.00"))
            Dim ClosQty As Double = 0.0
            ' Closing quantity is the opening stock of the day after the end date, fetched through
            ' ADOStrcnn rather than this method's connection.
            ClosQty = ReturnOpeningStock(rs.Fields("pno1").Value, cdt2.AddDays(1), ADOStrcnn, "", "")
            Form11.MSHFlexGrid1.set_TextMatrix(ind, 9, Format(ClosQty, "######0.00"))
            TotalClosQty = TotalClosQty + Val(Form11.MSHFlexGrid1.get_TextMatrix(ind, 9))
            ' Start of cdt1's month; a start of 15 March 2019 gives "3/01/2019", so CU.SALE counts
            ' sales from that day to the end date, excluding free quantity.
            ledgername = Month(cdt1) & "/01/" & Year(cdt1)

            sQl1 = "SELECT sum(saledetail.quantity) as qtysale FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno where pno1=" & Val(rs.Fields("pno1").Value) & " and invdate between #" & ledgername & "# and #" & StrDateTo & "#"
            ' rs5 is reused for each product, so it must be closed before reopening.
            If rs5.State = 1 Then rs5.Close()
            rs5.Open(sQl1, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Form11.MSHFlexGrid1.set_TextMatrix(ind, 10, Format(rs5.Fields("qtysale").Value, "######0.00"))
            TotalsQty = TotalsQty + Val(Form11.MSHFlexGrid1.get_TextMatrix(ind, 10))

            ind = ind + 1
            ' After N products, ind is N+1 and the grid has N+2 rows, leaving row N+1 blank.
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

            rs.MoveNext()
        Loop
        ' Moving one more row places the totals below that blank row; with 3 products, data fills
        ' rows 1 to 3, row 4 is blank and totals go in row 5.
        ind = ind + 1
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        ' RecordCount is available because rs was opened with a static cursor.
        Form11.MSHFlexGrid1.set_TextMatrix(ind, 2, "Total : " & rs.RecordCount)
        Form11.MSHFlexGrid1.set_TextMatrix(ind, 3, Format(total, "######0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(ind, 5, Format(pday, "########0.00"))

        Form11.MSHFlexGrid1.set_TextMatrix(ind, 7, Format(GrossVal, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(ind, 8, Format(NetVal, "########0.00"))

        Form11.MSHFlexGrid1.set_TextMatrix(ind, 9, Format(TotalClosQty, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(ind, 10, Format(TotalsQty, "########0.00"))
        If conn.State = 1 Then conn.Close()

    End Sub

End Class
