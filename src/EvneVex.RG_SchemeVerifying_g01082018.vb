' Builds a scheme verifying report in the form's MSHFlexGrid over an ADODB connection. For each
' product batch that received free quantity on purchase or transfer-in within the date range, it
' compares the free quantity later given out on sales and transfer-out, and values any excess at
' the sale rate. The class-level dates cdt1 and cdt2 are settled first, and every query then uses
' them. One recordset walks the incoming batches ordered by company, while a second is reopened
' for each batch to fetch outgoing totals. Rows are written in order as company headers, batch
' lines, per-company subtotals and a final grand total, with a progress process the user can
' cancel.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class EvneVex
    Public Sub RG_SchemeVerifying_g01082018(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        ' With On Error Resume Next, a failing step such as a bad query or a Null field read is
        ' skipped and execution carries on with the next line.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' cdt1 and cdt2 are class-level fields shared with the rest of the class; they start from
        ' the arguments and may be replaced below.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim cdt1Str As String
        Dim cdt2Str As String

        Dim SqlStr As String
        Dim Row As Integer, Col As Long
        Dim Rs, Rs1, Rs2 As ADODB.Recordset
        Dim P1 As Integer
        Dim CompanyM As String
        Dim Company As String
        Dim pno1 As String
        Dim batchno As String
        Dim VatDesc As String
        Dim ProcessId As Integer
        Dim Msg As String

        If UseReportDateUniv = False Then
            Rs1 = New ADODB.Recordset

            SqlStr = "SELECT yearfrom, yearto,prefix From company"

            Rs1.Open(SqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Comparing with "12:00:00 AM" treats a date equal to bare midnight, which is what an
            ' unassigned Date holds, as missing. In that case the range comes from the first row
            ' of the company table.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = Rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Rs1.Fields("yearto").Value
                cdt1.AddDays(1)

                ' h_cdt1 keeps the company year start separately from cdt1.
                h_cdt1 = Rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If

            Rs1.Close()

            ' The date dialog is shown even after the company year filled the dates. A result of 5
            ' closes the connection and leaves before the grid is touched.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
        Else

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
            End If


        End If

        ' Formatting happens after the dialog, so the final range is used. The month/day/year form
        ' matches the # date literals in the SQL.
        cdt1Str = Format(cdt1, "MM/dd/yyyy")
        cdt2Str = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        Rs = New ADODB.Recordset
        Rs2 = New ADODB.Recordset

        ' Row 0 holds the headers, and data starts at row 2. Each written row adds one grid row,
        ' so there is always a spare row at the current Row.
        myform.MSHFlexGrid1.Rows = 3

        myform.MSHFlexGrid1.Cols = 7

        myform.MSHFlexGrid1.TextMatrix(0, 0) = "Product"
        myform.MSHFlexGrid1.TextMatrix(0, 1) = "Batch"
        myform.MSHFlexGrid1.TextMatrix(0, 2) = "Pur. Scheme"
        myform.MSHFlexGrid1.TextMatrix(0, 3) = "Sale Scheme"
        myform.MSHFlexGrid1.TextMatrix(0, 4) = "Extra Scheme"
        myform.MSHFlexGrid1.TextMatrix(0, 5) = "Rate"
        myform.MSHFlexGrid1.TextMatrix(0, 6) = "Amount"

        ' Alignment 1 is left-centre and 7 is right-centre. Text columns 0–3 are left-aligned and
        ' number columns 4–6 right-aligned.
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
        myform.MSHFlexGrid1.ColWidth(0) = 4000

        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 1
        myform.MSHFlexGrid1.ColWidth(1) = 2500


        myform.MSHFlexGrid1.ColAlignment(2) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(2) = 1
        myform.MSHFlexGrid1.ColWidth(2) = 1500

        myform.MSHFlexGrid1.ColAlignment(3) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(3) = 1
        myform.MSHFlexGrid1.ColWidth(3) = 1500

        myform.MSHFlexGrid1.ColAlignment(4) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(4) = 7
        myform.MSHFlexGrid1.ColWidth(4) = 1500


        myform.MSHFlexGrid1.ColAlignment(5) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(5) = 7
        myform.MSHFlexGrid1.ColWidth(5) = 1500

        myform.MSHFlexGrid1.ColAlignment(6) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(6) = 7
        myform.MSHFlexGrid1.ColWidth(6) = 1500

        myform.Text = "Scheme Verifying Report"
        myform.Label3.Text = "Scheme Verifying Report From " & cdt1 & " To " & cdt2

        myform.Show()

        Row = 2

        ' tot, tfree and tamount are reset for each company. tqty and gtamount run across the
        ' whole report.
        Dim freesum As Double
        Dim tot As Integer
        Dim tfree As Double = 0
        Dim tqty As Double = 0
        Dim tamount As Double = 0
        Dim gtamount As Double = 0

        ' Purchase and transfer-in lines with qtyfree > 0 are grouped separately, then regrouped,
        ' so a batch present in both sources becomes one row. The ordering by company is what the
        ' header and subtotal logic below relies on.
        SqlStr = "select pno1, company,pname,batchno,sum(qty)  as qty,sum(free) as free from (SELECT product.pno1,  party.pname as company, product.pname, purchasedetail.batchno, sum( purchasedetail.qtybilled) as qty, sum(purchasedetail.qtyfree) As Free FROM ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode WHERE purchase.sdate between #" & cdt1Str & "# and #" & cdt2Str & "# and purchasedetail.qtyfree>0 group by product.pno1,party.pname ,product.pname, purchasedetail.batchno Union All SELECT product.pno1, party.pname as company, product.pname, transferindetail.batchno, sum( transferindetail.qtybilled) as qty,sum( transferindetail.qtyfree) as free FROM ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode WHERE transferin.sdate between #" & cdt1Str & "# and #" & cdt2Str & "# and transferindetail.qtyfree>0 group by product.pno1, party.pname ,product.pname, transferindetail.batchno) group by pno1,company,pname,batchno ORDER BY company,pname,batchno"

        If Rs.State = 1 Then
            Rs.Close()
        End If

        Rs.Open(SqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        Do While Not Rs.EOF

            ' AbsolutePosition is 1 only on the first record, so the progress process is created
            ' once. Each later record polls it, and a cancel closes everything and exits, leaving
            ' the grid partly filled.
            P1 = Rs.AbsolutePosition
            Col = P1

            Msg = "Additional Report Scheme verifying Report " & cdt1 & " To " & cdt2

            If Val(Col) = 1 Then
                ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", Msg)
            Else
                If pmsProcessStatus(ProcessId, "") Then
                    Rs.Close()
                    If Rs2.State = 1 Then
                        Rs2.Close()
                    End If
                    If cn.State = 1 Then
                        cn.Close()
                    End If
                    Exit Sub
                End If
            End If

            VatDesc = "Gathering Information....."

            CompanyM = Rs.Fields("company").Value

            ' Company starts empty, so the first record always writes a header. A subtotal is
            ' written only when tot > 1. For example, a company with three batches gets a header,
            ' three lines and "Total : 3", while a single-batch company gets no total row.
            If LTrim(RTrim(CompanyM)) <> LTrim(RTrim(Company)) Then

                If tot > 1 Then

                    myform.MSHFlexGrid1.TextMatrix(Row, 3) = "Total : " & tot
                    myform.MSHFlexGrid1.TextMatrix(Row, 4) = tfree

                    myform.MSHFlexGrid1.TextMatrix(Row, 6) = Format(Val(tamount), "########0.00")

                    Row = Row + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                End If



                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Row = Row


                ' CellBackColor colours the cell picked by the Col and Row settings just above.
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.TextMatrix(Row, 0) = Rs.Fields("company").Value
                Row = Row + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                tot = 0
                tfree = 0
                tamount = 0

            End If


            Company = Rs.Fields("company").Value

            tot = tot + 1

            myform.MSHFlexGrid1.TextMatrix(Row, 0) = Rs.Fields("pname").Value
            myform.MSHFlexGrid1.TextMatrix(Row, 1) = Rs.Fields("batchno").Value

            ' The purchase scheme is shown as billed+free, e.g. "100+10".
            myform.MSHFlexGrid1.TextMatrix(Row, 2) = Rs.Fields("qty").Value & "+" & Rs.Fields("free").Value

            pno1 = Rs.Fields("pno1").Value
            batchno = Rs.Fields("batchno").Value

            SqlStr = ""

            ' Sale and transfer-out lines for the same pno1 and batch in the range are summed
            ' across both parts. Apostrophes in batchno are doubled, while pno1 goes in unquoted.
            ' first(rate1) takes the rate from the first union row, the sales part.
            SqlStr = "SELECT first(rate1) as rate1, SUM(qty) AS qty, SUM(free) AS free " & _
 "FROM ( select last( saledetail.rate) as rate1, sum(quantity) as qty , sum(freequantity) as free from saledetail inner join sale on saledetail.invno=sale.invno where pno1=" & pno1 & " and batchno='" & Replace(batchno, "'", "''") & "' and sale.invdate between #" & cdt1Str & "# and #" & cdt2Str & "# Union All " & _
 "select last( transferoutdetail.rate) as rate1, sum(quantity) as qty , sum(freequantity) as free from transferoutdetail inner join transferout on transferout.invno=transferoutdetail.invno where pno1=" & pno1 & " and batchno='" & Replace(batchno, "'", "''") & "' and transferout.invdate between #" & cdt1Str & "# and #" & cdt2Str & "# )"


            If Rs2.State = 1 Then
                Rs2.Close()
            End If

            Rs2.Open(SqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' The aggregate query always returns one row. When neither part has movement, its sums
            ' are Null, which ToString gives as "", and the zero row in the Else branch is written
            ' instead.
            If Rs2.Fields("qty").Value.ToString <> "" Or Rs2.Fields("free").Value.ToString <> "" Then

                myform.MSHFlexGrid1.TextMatrix(Row, 3) = Val(Rs2.Fields("qty").Value) & "+" & Val(Rs2.Fields("free").Value)


                freesum = 0


                ' The extra scheme is free quantity given out minus free quantity received. For
                ' example, received 100+10 and sold 90+15 gives 5; at rate 20 the amount is 100. A
                ' zero or negative result shows as 0 and adds nothing.
                freesum = Rs2.Fields("free").Value - Rs.Fields("free").Value

                If freesum > 0 Then
                    myform.MSHFlexGrid1.TextMatrix(Row, 4) = freesum
                Else
                    myform.MSHFlexGrid1.TextMatrix(Row, 4) = 0
                    freesum = 0
                End If

                myform.MSHFlexGrid1.TextMatrix(Row, 5) = Rs2.Fields("rate1").Value

                myform.MSHFlexGrid1.TextMatrix(Row, 6) = Rs2.Fields("rate1").Value * freesum

                ' The same freesum feeds both tqty (report-wide) and tfree (per company).
                tqty = tqty + freesum

                tfree = tfree + freesum

                tamount = tamount + (Rs2.Fields("rate1").Value * freesum)

                gtamount = gtamount + (Rs2.Fields("rate1").Value * freesum)


            Else
                myform.MSHFlexGrid1.TextMatrix(Row, 3) = "0+0"
                myform.MSHFlexGrid1.TextMatrix(Row, 4) = 0
                myform.MSHFlexGrid1.TextMatrix(Row, 5) = 0
                myform.MSHFlexGrid1.TextMatrix(Row, 6) = 0
            End If


            Row = Row + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            Rs.MoveNext()


        Loop

        ' The last company's subtotal is written here, since no later company change triggers it,
        ' under the same tot > 1 rule.
        If tot > 1 Then

            myform.MSHFlexGrid1.TextMatrix(Row, 3) = "Total : " & tot
            myform.MSHFlexGrid1.TextMatrix(Row, 4) = tfree

            myform.MSHFlexGrid1.TextMatrix(Row, 6) = Format(Val(tamount), "########0.00")


            Row = Row + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        End If

        ' One blank row separates the grand total from the last line.
        Row = Row + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.Row = Row
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' RecordCount of the static main recordset gives the number of batch lines listed.
        myform.MSHFlexGrid1.TextMatrix(Row, 3) = "G.Total : " & Rs.RecordCount
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Row = Row
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(Row, 4) = tqty
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.Row = Row
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(Row, 6) = Format(Val(gtamount), "########0.00")

        ' The connection is closed and the progress process ended only on this normal completion
        ' path.
        If cn.State = 1 Then
            cn.Close()
        End If

        pmsCloseProcess(ProcessId)

    End Sub
End Class
