' Rebuilds the stockgodown table from scratch as a running balance of stock per product (pno1),
' batch and godown, computed from every inward and outward document table. One UNION ALL query
' summarises each document table per batch, pno1 and godown, tagging inward totals as 'A' (in
' qty1) and outward totals as 'B' (in qty). Each summary row is then looked up in stockgodown by
' pno1, batchno and godownname, and either inserted or added to or subtracted from the existing
' quantity. For example, an opening stock of 100 and sales of 30 for one batch in one godown leave
' a row with 100 - 30 = 70. The caller supplies only an ADO connection string; the routine opens,
' uses and closes its own connection.
Partial Public Class EvneVex

    Sub RG_VerifyStockGodown(ByVal constring As String)
        ' With this in effect, any statement that raises an error is skipped and the next one
        ' runs, and nothing is reported back to the caller.
        On Error Resume Next
        Dim errorlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' Every query, the delete and all record writes below go through this one connection.
        cn.Open(constring)

        ' Holds the RecordCount of the stockgodown lookup; zero selects the insert branch,
        ' anything else the update branch.
        Dim iii As Double
        ' Counts every summary row handled, whichever branch it takes.
        Dim cntrec As Integer
        Dim sqlstr, sqlstr1, sqlstr2, sqlstr3, sqlstr4, sqlstr5, sqlstr6, sqlstr7, sqlstr8, sqlstr9, sqlstr10, sqlstr11, sqlstr12 As String
        Dim sqlstr13, sqlstr14, sqlstr15, sqlstr16, sqlstr17, sqlstr18, sqlstr19, sqlstr20, sqlstr21, sqlstr22, sqlstr23 As String
        Dim sql_str1 As String
        Dim RS1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset

        ' Each SELECT in the union returns the same eight columns in the same order (tp, batchno,
        ' pno1, qty, qty1, godownname, expdate, entdate), because UNION ALL pairs columns by
        ' position. Inward selects put 0 in qty and their total in qty1. A Null godown becomes ''
        ' so the later lookup can match it as an empty string.
        sqlstr = "SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum([a].[quantity]+[a].[quantityfree]) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM prodstockopening AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        ' Outward selects put their total in qty and 0 in qty1. For sales, the replacement
        ' quantity repqty counts as stock leaving along with billed and free quantities.
        sqlstr1 = "SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[freequantity]+[a].repqty) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM saledetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr2 = "SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[freequantity]+[a].repqty) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Packdetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr8 = "SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[freequantity]) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Sampledetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr4 = "SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[freequantity]+[a].repqty) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Transferoutdetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr21 = "SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[freequantity]) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Shortagedetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr5 = "SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[freequantity]) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Breakagedetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr11 = " SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[freequantity]) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Holddetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr20 = "SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[freequantity]) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Releasedetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr14 = "SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[freequantity]) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Replaceoutdetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        ' Only debit note lines with Status 'F' reduce stock; other statuses are left out of the
        ' balance.
        sqlstr3 = " SELECT 'B' AS tp, a.batchno, a.pno1, Sum([a].[quantity]+[a].[quantityfree]) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Debitdetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  where a.Status = 'F' GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"

        sqlstr22 = "SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum([a].[quantity]+[a].[freequantity]) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Surplusdetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        ' Purchases add billed, free and replacement quantities, all of which count as stock
        ' received.
        sqlstr13 = "SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum([a].[qtybilled]+[a].[qtyfree]+ A.qtyrepl) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Purchasedetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr6 = "SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum([a].[Qtybilled]+[a].[qtyfree]) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Challandetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        ' As with debit notes, only credit note lines with Status 'F' count, here as inward stock.
        sqlstr16 = "SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum([a].[quantity]+[a].[quantityfree]) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM creditdetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  WHERE a.Status = 'F' GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr7 = "SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum([a].[qtybilled]+[a].[qtyfree]+[a].qtyrepl) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Transferindetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr10 = "SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum(a.quantity + a.quantityfree) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Replaceindetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  WHERE a.Status = 'F' GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr12 = "SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum(a.quantity + a.quantityfree) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Salesreturndetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr19 = "SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum(a.quantity + a.quantityfree) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM Packreturndetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr18 = " SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum(a.quantity + a.quantityfree) AS Qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM toutreturndetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr17 = " SELECT 'B' AS tp, a.batchno, a.pno1, Sum(a.quantity + a.quantityfree) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM PurReturnDetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        sqlstr9 = " SELECT 'B' AS tp, a.batchno, a.pno1, Sum(a.quantity + a.quantityfree) AS Qty,0 as qty1, IIf([a].[godownname] Is Null,'',[a].[godownname]) AS godownname,b.expdate,b.entdate FROM TinReturnDetail AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.godownname,b.expdate,b.entdate"
        ' StockTransfer is read twice: once by destination godown ToGno as inward and once by
        ' source godown FromGno as outward. A transfer of 10 from G1 to G2 therefore adds 10 to G2
        ' and removes 10 from G1, leaving the product's total unchanged.
        sqlstr23 = " SELECT 'A' AS tp, a.batchno, a.pno1,0 as qty, Sum(a.quantity) AS Qty1, IIf([a].[ToGno] Is Null,'',[a].[ToGno]) AS godownname,b.expdate,b.entdate FROM StockTransfer AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.ToGno,b.expdate,b.entdate"
        sqlstr15 = " SELECT 'B' AS tp, a.batchno, a.pno1, Sum(a.quantity) AS Qty,0 as qty1, IIf([a].[FromGno] Is Null,'',[a].[FromGno]) AS godownname,b.expdate,b.entdate FROM StockTransfer AS a LEFT JOIN stock AS b ON (a.pno1 = b.pno1) AND (a.batchno = b.batchno)  GROUP BY a.batchno, a.pno1, a.FromGno,b.expdate,b.entdate"

        ' UNION ALL keeps identical rows from different tables, so two documents with the same
        ' batch, godown and total are both counted. Ordering by pno1 then tp puts each product's
        ' 'A' rows before its 'B' rows, since 'A' sorts before 'B'.
        sql_str1 = sqlstr & " UNION ALL  " & sqlstr1 & " UNION ALL  " & sqlstr2 & " UNION ALL  " & sqlstr8 & " UNION ALL  " & sqlstr4 & " UNION ALL  " & sqlstr21 & " UNION ALL  " & sqlstr5 & " UNION ALL  " & sqlstr11 & " UNION ALL  " & sqlstr20 & " UNION ALL  " & sqlstr14 & " UNION ALL  " & sqlstr3 & " UNION ALL  " & sqlstr22 & " UNION ALL  " & sqlstr13 & " UNION ALL  " & sqlstr6 & " UNION ALL  " & sqlstr16 & " UNION ALL  " & sqlstr7 & " UNION ALL  " & sqlstr10 & " UNION ALL  " & sqlstr12 & " UNION ALL  " & sqlstr19 & " UNION ALL  " & sqlstr18 & " UNION ALL  " & sqlstr17 & " UNION ALL  " & sqlstr9 & " UNION ALL  " & sqlstr23 & " UNION ALL  " & sqlstr15 & " order by pno1,tp"
        ' Every existing balance is removed first, so each run rebuilds the table entirely from
        ' the document tables rather than adding to old totals.
        cn.Execute("delete * from stockGodown")
        RS1 = Nothing
        RS1 = New ADODB.Recordset
        ' The combined summary is read once, forward through the rows; nothing is written back to
        ' it.
        RS1.Open(sql_str1, cn, ADODB.CursorTypeEnum.adOpenStatic)
        While RS1.EOF = False


            ' Builds the key for one balance row. pno1 is inserted without quotes, so it is
            ' treated as a number. Batch and godown have single quotes doubled, and appending ""
            ' turns a Null into an empty string.
            sqlstr21 = "select * from stockgodown where pno1=" & RS1.Fields("pno1").Value & " and batchno='" & Replace(RS1.Fields("batchno").Value & "", "'", "''") & "' and godownname='" & Replace(RS1.Fields("godownname").Value & "", "'", "''") & "'"
            rs2 = Nothing
            rs2 = New ADODB.Recordset
            ' The lookup is opened with a static cursor and pessimistic locking, which gives an
            ' exact RecordCount and a recordset that can take AddNew and field updates.
            rs2.Open(sqlstr21, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
            iii = rs2.RecordCount
            ' No balance exists yet for this product, batch and godown, so a new row is created
            ' and given its key fields.
            If iii = 0 Then
                cntrec = cntrec + 1
                rs2.AddNew()
                rs2.Fields("pno1").Value = RS1.Fields("pno1").Value
                rs2.Fields("batchno").Value = RS1.Fields("batchno").Value
                ' The tag decides both the sign and the source column: 'A' adds qty1 and 'B'
                ' subtracts qty. The other column is always 0 for that tag.
                If RS1.Fields("tp").Value = "A" Then
                    rs2.Fields("quantity").Value = rs2.Fields("quantity").Value + RS1.Fields("qty1").Value
                Else
                    rs2.Fields("quantity").Value = rs2.Fields("quantity").Value - RS1.Fields("qty").Value
                End If
                ' The stored godown name is the ''-substituted value from the query, matching what
                ' the lookup on the next pass will search for.
                rs2.Fields("godownname").Value = RS1.Fields("godownname").Value
            Else
                ' A balance already exists, so the movement is applied to its current quantity.
                ' Several rows for one key arrive when several document tables touch the same
                ' batch and godown.
                cntrec = cntrec + 1
                If RS1.Fields("tp").Value = "A" Then
                    rs2.Fields("quantity").Value = rs2.Fields("quantity").Value + RS1.Fields("qty1").Value
                Else
                    rs2.Fields("quantity").Value = rs2.Fields("quantity").Value - RS1.Fields("qty").Value
                End If
            End If
            ' Writes the pending insert or change to stockgodown, so the next summary row's lookup
            ' sees the updated balance.
            rs2.UpdateBatch(ADODB.AffectEnum.adAffectAll)
            rs2.UpdateBatch(ADODB.AffectEnum.adAffectAll)
            ' The lookup recordset is closed and released on each pass before the next key is
            ' opened.
            If Not IsNothing(rs2) Then
                If rs2.State = 1 Then
                    rs2.Close()
                End If
                rs2 = Nothing
            End If
            ' Advances to the next summary row; the loop ends when RS1 reaches EOF.
            RS1.MoveNext()
        End While
        ' After the loop the summary recordset is closed if it is still open, and then released.
        If Not IsNothing(RS1) Then
            If RS1.State = 1 Then
                RS1.Close()
            End If
            RS1 = Nothing
        End If
        ' Closes the connection opened at the start.
        cn.Close()

    End Sub

End Class
