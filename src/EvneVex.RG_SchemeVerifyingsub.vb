' Builds a scheme verification report in the form's grid. It compares free quantities received
' through purchases and transfers-in with free quantities given out through sales and
' transfers-out, per product batch, over one date range. An outer query lists each received batch,
' and a second query per row sums what went out for the same product and batch. Any outgoing free
' quantity above the received free quantity is shown as extra scheme and valued at a rate from the
' outgoing query. Rows appear under yellow company headings, with a subtotal after companies that
' have more than one batch and a grand total at the end.
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are spliced between # delimiters as Access-style date literals in every
    ''' query, while cdt1 and cdt2 only feed the heading text.
    ''' </summary>
    Sub RG_SchemeVerifyingsub(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String)
        ' With On Error Resume Next, a failing statement is skipped rather than ending the report,
        ' so a bad field read can leave a grid cell blank while the loop carries on.
        On Error Resume Next
        Dim clsLog As New clsPmsErrorLog
        Dim cn As New Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim stTemp As String, stSql As String
        Dim pBar As Integer
        Dim ind As Integer, ind2 As Integer
        Dim dblTotQty As Double, dblTotFree As Double, dblAmount As Double, dblAmount1 As Double, dblCount As Double
        Dim stMsg As String
        Dim Ind3 As Long
        Dim rs1 As New Recordset, rs2 As New Recordset
        ' Row 0 holds the headings and row 1 stays empty, which is why writing starts at ind = 2.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY / PRODUCT NAME")
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "BATCH")
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "PUR. SCHEME")
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "SALE SCHEME")
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "EXTRA SCHEME")
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "RATE")
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")
        ' In MSHFlexGrid alignment values, 1 is left-centre (text columns 0 to 3) and 7 is
        ' right-centre (numeric columns 4 to 6).
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColWidth(0, 4000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColWidth(1, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColWidth(4, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColWidth(5, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Scheme Verifying Report"
        myform.Label3.Text = "Scheme Verifying Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Show()
        ind = 2
        dblTotQty = 0
        dblTotFree = 0
        dblAmount = 0
        dblAmount1 = 0
        ' Each branch of the union groups received batches with free quantity above zero. The
        ' outer grouping merges a batch found in both purchases and transfers-in into one row.
        ' Ordering by company first is what lets the loop detect company changes.
        stSql = "select pno1, company,pname,batchno,sum(qty)  as qty,sum(free) as free from (SELECT product.pno1,  party.pname as company, product.pname, purchasedetail.batchno, sum( purchasedetail.qtybilled) as qty, sum(purchasedetail.qtyfree) As Free FROM ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode WHERE purchase.sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and purchasedetail.qtyfree>0 " & _
                "group by product.pno1,party.pname ,product.pname, purchasedetail.batchno" & _
                " Union All SELECT product.pno1, party.pname as company, product.pname, transferindetail.batchno, sum( transferindetail.qtybilled) as qty,sum( transferindetail.qtyfree) as free FROM ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode WHERE transferin.sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and transferindetail.qtyfree>0 group by product.pno1, party.pname ,product.pname, transferindetail.batchno) group by pno1,company,pname,batchno ORDER BY company,pname,batchno"

        rs1 = Nothing
        rs1 = New Recordset
        ' A static cursor is used so that AbsolutePosition and RecordCount give real values
        ' further down.
        rs1.Open(stSql, cn, CursorTypeEnum.adOpenStatic)
        Dim s As String
        Dim stPname As String
        Dim stBatchno As String, stPno As String
        Do While rs1.EOF = False
            ind2 = rs1.AbsolutePosition
            Ind3 = ind2
            stTemp = "Scheme verifying Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' The first record creates the progress display. Every later record polls it, and a
            ' True result closes the connection and exits without the totals or the log entry.
            If (Val(Ind3) = 1) Then
                pBar = pmsSetProcess("Please Wait !!! Preparing Report.....", stTemp)
            Else
                If pmsProcessStatus(pBar, "") Then
                    rs1.Close()
                    rs2.Close()
                    cn.Close()
                    rs1 = Nothing
                    rs2 = Nothing
                    Exit Sub
                End If
            End If

            stMsg = "Gathering Information....."
            s = rs1.Fields("company").Value
            ' stPname starts empty, so the first record writes a company heading unless its
            ' company name is blank.
            If LTrim(RTrim(s)) <> LTrim(RTrim(stPname)) Then
                ' A subtotal is written only when the previous company had more than one batch
                ' row. For example, three batches give "Total : 3", while a single batch gets no
                ' subtotal.
                If dblCount > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(ind, 3, "Total : " & CStr(dblCount))
                    myform.MSHFlexGrid1.set_TextMatrix(ind, 4, dblTotQty)
                    myform.MSHFlexGrid1.set_TextMatrix(ind, 6, Format(Val(dblAmount), "########0.00"))
                    ind = ind + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                ' Selecting the cell through Col and Row is what makes CellBackColor apply to this
                ' heading cell only.
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Row = ind
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(ind, 0, rs1.Fields("company").Value)
                ind = ind + 1
                ' Every written row grows Rows by one so that the next index ind exists before it
                ' is written.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                dblCount = 0
                dblTotQty = 0
                dblAmount = 0
            End If
            stPname = rs1.Fields("company").Value
            dblCount = dblCount + 1
            myform.MSHFlexGrid1.set_TextMatrix(ind, 0, rs1.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(ind, 1, rs1.Fields("batchno").Value)

            ' Column 2 shows received quantities as billed+free, for example "100+10".
            myform.MSHFlexGrid1.set_TextMatrix(ind, 2, rs1.Fields("qty").Value & "+" & rs1.Fields("free").Value)
            stPno = rs1.Fields("pno1").Value
            stBatchno = rs1.Fields("batchno").Value

            stSql = ""
            ' Each branch sums outgoing quantities for this product and batch and takes its Last
            ' rate. The outer select adds both branches and keeps the First rate. The batch number
            ' has its quotes doubled for the SQL literal, while pno1 goes in unquoted as a number.
            stSql = "SELECT first(rate1) as rate1, SUM(qty) AS qty, SUM(free) AS free FROM " & _
                    "( select last( saledetail.rate) as rate1, sum(quantity) as qty , sum(freequantity) as free from saledetail inner join sale on saledetail.invno=sale.invno where pno1=" & stPno & " and batchno='" & Replace(stBatchno, "'", "''") & "' and sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# Union All select last( transferoutdetail.rate) as rate1, sum(quantity) as qty , sum(freequantity) as free from transferoutdetail inner join transferout on transferout.invno=transferoutdetail.invno where pno1=" & stPno & " and batchno='" & Replace(stBatchno, "'", "''") & "' and transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# )"
            rs2 = Nothing
            rs2 = New Recordset
            rs2.Open(stSql, cn, CursorTypeEnum.adOpenStatic)
            ' The aggregate always returns one row, but its sums are Null when nothing went out,
            ' and a Null's ToString is empty, which sends the row to the "0+0" branch.
            If rs2.Fields("qty").Value.ToString <> "" Or rs2.Fields("free").Value.ToString <> "" Then
                myform.MSHFlexGrid1.set_TextMatrix(ind, 3, Val(rs2.Fields("qty").Value) & "+" & Val(rs2.Fields("free").Value))
                Dim sc As Double = 0

                ' Extra scheme is outgoing free minus received free. For example, 15 given free
                ' against 10 received gives 5, while a zero or negative result is shown and
                ' counted as 0.
                sc = rs2.Fields("free").Value - rs1.Fields("free").Value

                If sc > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(ind, 4, sc)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(ind, 4, 0)
                    sc = 0
                End If

                myform.MSHFlexGrid1.set_TextMatrix(ind, 5, rs2.Fields("rate1").Value.ToString)
                ' The amount is the rate times the extra quantity, for example 12.50 × 5 = 62.50,
                ' and it is left blank when there is no rate.
                If IsDBNull(rs2.Fields("rate1").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(ind, 6, rs2.Fields("rate1").Value * sc)
                End If
                ' dblTotQty and dblAmount reset at each company heading for subtotals, while
                ' dblTotFree and dblAmount1 never reset and feed the grand total.
                dblTotFree = dblTotFree + sc
                dblTotQty = dblTotQty + sc
                If IsDBNull(rs2.Fields("rate1").Value) = False Then
                    dblAmount = dblAmount + (rs2.Fields("rate1").Value * sc)
                End If
                If IsDBNull(rs2.Fields("rate1").Value) = False Then
                    dblAmount1 = dblAmount1 + (rs2.Fields("rate1").Value * sc)
                End If

            Else

                ' No outgoing sale or transfer for this batch, so there is no extra scheme and no
                ' value.
                myform.MSHFlexGrid1.set_TextMatrix(ind, 3, "0+0")
                myform.MSHFlexGrid1.set_TextMatrix(ind, 4, 0)
                myform.MSHFlexGrid1.set_TextMatrix(ind, 5, 0)
                myform.MSHFlexGrid1.set_TextMatrix(ind, 6, 0)

            End If

            ind = ind + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            rs1.MoveNext()
        Loop
        ' The last company's subtotal has to be written here, because the heading check only fires
        ' when a following company appears.
        If dblCount > 1 Then

            myform.MSHFlexGrid1.set_TextMatrix(ind, 3, "Total : " & CStr(dblCount))
            myform.MSHFlexGrid1.set_TextMatrix(ind, 4, dblTotQty)
            myform.MSHFlexGrid1.set_TextMatrix(ind, 6, Format(Val(dblAmount), "########0.00"))
            ind = ind + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        ' The extra row increment leaves one blank row between the data and the grand total.
        ind = ind + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.Row = ind
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' RecordCount is the number of product-batch rows returned by the outer query, across all
        ' companies.
        myform.MSHFlexGrid1.set_TextMatrix(ind, 3, "G.Total : " & rs1.RecordCount)
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Row = ind
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(ind, 4, dblTotFree)
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.Row = ind
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(ind, 6, Format(Val(dblAmount1), "########0.00"))
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' The heading text is cut to its first 200 characters before being written to the user
        ' log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(pBar)
        cn.Close()
        rs1 = Nothing
        rs2 = Nothing
        ' Runs a full garbage collection after the recordset references have been dropped.
        GC.Collect()
    End Sub

End Class
