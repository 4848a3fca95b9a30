' Fills the form's MSHFlexGrid1 with a credit register. One grouped query reads credit-note lines,
' and sales-return and transfer-out-return lines can be unioned in. The method walks the sorted
' rows once and writes one grid row per product line. Running state kept across the loop decides
' where party rows, blank rows, bill totals, party totals and the grand total go: the current
' party, the current note number, line and note counters, and three running sums. Progress is
' opened through pmsSetProcess on the first row and polled through pmsProcessStatus on later rows.
' The form is shown or hidden at the end according to letterformat.
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are spliced between # delimiters, so they must be date text the database can
    ''' read. P_TPROD1, P_Status and P_TPROD2 are spliced into IN (...) lists, so each must already
    ''' be a comma-separated value list. cdt1 and cdt2 only feed the caption text. STYPE = 1 adds
    ''' sales-return lines and qtype = 1 adds transfer-out-return lines.
    ''' </summary>
    Public Function Sk_PartyProdCreditRegister_NOV2009_g25022019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal P_Status As Object, ByVal STYPE As Integer, ByVal qtype As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' From here on, any run-time error is skipped and execution resumes at the next statement.
        ' A failed open or a missing field therefore leaves cells empty instead of raising an
        ' error to the caller.
        On Error Resume Next
        Dim cnnstring As New ADODB.Connection
        cnnstring.Open(constring)
        Dim RsCrReg As New ADODB.Recordset
        Dim sql As String
        Dim sql1 As String
        Dim Strsql As String
        Dim Str1 As String
        Dim Str2 As String
        Dim strData As String
        Dim Dtmp1 As String
        Dim OrdOK As Integer
        Dim Cnt As Integer
        Dim i1 As Integer
        Dim i2 As Long
        Dim k As Long
        Dim ssn As Integer
        Dim sn As String
        Dim llmn As String
        Dim pbilltotal As Double
        Dim pundt_pname As String
        Dim Party_Tot As Integer
        Dim Party_Tot_Val As Double
        Dim Omqty As Integer
        Dim OlDPbillTot As Double
        Dim ACDTNO As Integer
        ' Row 0 holds the headers and row 1 stays empty. Every data row is appended at index Rows,
        ' so output starts at row 2.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.Cols = 10
        myform.MSHFlexGrid1.TextMatrix(0, 0) = "PARTY NAME"
        myform.MSHFlexGrid1.ColWidth(0) = 3000
        ' Alignment 1 is left-centre and 7 is right-centre in the flex grid's alignment values, so
        ' text columns sit left and numeric columns sit right. Widths are in twips.
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
        myform.MSHFlexGrid1.TextMatrix(0, 1) = "CREDIT NO"
        myform.MSHFlexGrid1.ColWidth(1) = 1500
        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 1
        myform.MSHFlexGrid1.TextMatrix(0, 2) = "CDT DATE"
        myform.MSHFlexGrid1.ColWidth(2) = 1200
        myform.MSHFlexGrid1.ColAlignment(2) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(2) = 1
        myform.MSHFlexGrid1.TextMatrix(0, 3) = "PRODUCT NAME"
        myform.MSHFlexGrid1.ColWidth(3) = 3000
        myform.MSHFlexGrid1.ColAlignment(3) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(3) = 1
        myform.MSHFlexGrid1.TextMatrix(0, 4) = "QTY"
        myform.MSHFlexGrid1.ColWidth(4) = 1000
        myform.MSHFlexGrid1.ColAlignment(4) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(4) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 5) = "INV RATE"
        myform.MSHFlexGrid1.ColWidth(5) = 1500
        myform.MSHFlexGrid1.ColAlignment(5) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(5) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 6) = "CURR RATE"
        myform.MSHFlexGrid1.ColWidth(6) = 1500
        myform.MSHFlexGrid1.ColAlignment(6) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(6) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 7) = "DIFF"
        myform.MSHFlexGrid1.ColWidth(7) = 1500
        myform.MSHFlexGrid1.ColAlignment(7) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(7) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 8) = "AMT"
        myform.MSHFlexGrid1.ColWidth(8) = 1500
        myform.MSHFlexGrid1.ColAlignment(8) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(8) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 9) = "STATUS"
        myform.MSHFlexGrid1.ColWidth(9) = 1500
        myform.MSHFlexGrid1.ColAlignment(9) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(9) = 1
        'FORMING FINAL RECORDSET SQL QUERY
        sql = "SELECT party.pname As Party, 'CDT-' + credit.creditno As Sno, credit.creditdate As Sdate, " & _
        "product.pname As Product, creditdetail.rate2 As Invrate, creditdetail.rate1 As Currate, " & _
        "Sum(creditdetail.quantity) AS Qty,(creditdetail.rate2-creditdetail.rate1) As Diff, " & _
        "Sum(creditdetail.Amount-Creditdetail.discount) As Amount, CREDITDETAIL.STATUS FROM ((credit INNER JOIN " & _
        "creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN party ON credit.pcode = party.pcode) " & _
        "INNER JOIN product ON creditdetail.pno1 = product.pno1 Where Credit.Creditdate between # " & p_Dt1 & _
        "# and # " & p_Dt2 & "#  And party.pcode In (" & P_TPROD1 & ") And Creditdetail.Status In (" & _
        P_Status & ") and product.company in (" & P_TPROD2 & ") GROUP BY party.pname, credit.creditno, " & _
        "credit.creditdate, product.pname, creditdetail.rate2, creditdetail.rate1, CREDITDETAIL.STATUS"
        ' With only the credit select, the sort can name the table column. Once a UNION is
        ' appended, ORDER BY must use the output column names, so it switches to PARTY,SNO. The
        ' loop below expects all rows of one party to arrive together, and all lines of one note
        ' to arrive together.
        sql1 = " ORDER BY PARTY.PNAME "
        If STYPE = 1 Then
            ' Return lines are tied to their sale through creditno = invno and filtered on the
            ' sale's invoice date. The WHERE conditions on party, product and sale columns drop
            ' any row whose LEFT JOIN found no match. The 'SRT-' prefix keeps these numbers apart
            ' from 'CDT-' numbers in the Sno comparisons below.
            sql = sql & " UNION SELECT party.pname AS PARTY, 'SRT-' + salesreturndetail.creditno AS SNO, " & _
                "sale.invdate AS SDATE, product.pname AS PRODUCT, salesreturndetail.rate2 AS INVRATE, " & _
                "salesreturndetail.rate1 AS CURRATE, SUM(salesreturndetail.quantity) AS QTY, " & _
                "(salesreturndetail.rate2-salesreturndetail.rate1) AS DIFF, SUM(salesreturndetail.amount-salesreturndetail.discount) AS AMOUNT," & _
                "SALESreturndetail.STATUS " & _
                "FROM ((salesreturndetail LEFT JOIN " & _
                "sale ON sale.invno=salesreturndetail.creditno) LEFT JOIN " & _
                "product ON product.pno1=salesreturndetail.pno1) LEFT JOIN party ON " & _
                "party.pcode=SALE.pcode Where SALE.INVdate between # " & p_Dt1 & _
                "# and # " & p_Dt2 & "#  And party.pcode In (" & P_TPROD1 & ") " & _
                "And SALESRETURNDETAIL.Status In (" & P_Status & ") and product.company in (" & P_TPROD2 & ") " & _
                "GROUP BY party.pname, salesreturndetail.creditno, " & _
                "SALE.invdate, product.pname, salesreturndetail.rate2, salesreturndetail.rate1, salesreturndetail.STATUS"
            sql1 = " ORDER BY PARTY,SNO "
        End If
        If qtype = 1 Then
            ' Transfer-out return lines are tied to TRANSFEROUT through creditno = invno and
            ' filtered on its invoice date. They are prefixed 'TRT-' and carry the same column
            ' order as the credit select, which the UNION requires.
            sql = sql & " UNION SELECT party.pname AS PARTY,'TRT-' + TOUTRETURNDETAIL.creditno AS SNO," & _
                "TRANSFEROUT.invdate AS SDATE,product.pname AS PRODUCT,TOUTRETURNDETAIL.rate2 AS INVRATE,TOUTRETURNDETAIL.rate1 AS CURRATE, " & _
                "SUM(TOUTRETURNDETAIL.quantity) AS QTY, (TOUTRETURNDETAIL.rate2-TOUTRETURNDETAIL.rate1) AS DIFF, SUM(TOUTRETURNDETAIL.amount-TOUTRETURNDETAIL.discount) AS AMOUNT," & _
                "TOUTreturndetail.STATUS " & _
                "FROM ((TOUTRETURNDETAIL LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TOUTRETURNDETAIL.creditno) " & _
                "LEFT JOIN product ON product.pno1=TOUTRETURNDETAIL.pno1)LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode " & _
                "Where TRANSFEROUT.INVdate between # " & p_Dt1 & _
                "# and # " & p_Dt2 & "#  And party.pcode In (" & P_TPROD1 & _
                ") And TOUTRETURNDETAIL.Status In (" & P_Status & ") and product.company in (" & P_TPROD2 & ") GROUP BY party.pname, TOUTRETURNDETAIL.creditno, " & _
                "TRANSFEROUT.invdate, product.pname, TOUTRETURNDETAIL.rate2, TOUTRETURNDETAIL.rate1 , TOUTreturndetail.STATUS"
            sql1 = " ORDER BY PARTY,SNO "
        End If
        RsCrReg = Nothing
        RsCrReg = New ADODB.Recordset
        ' A static cursor is used so that RecordCount reports the real row count. A forward-only
        ' cursor reports -1.
        RsCrReg.Open(sql & sql1, cnnstring, ADODB.CursorTypeEnum.adOpenStatic)
        Cnt = RsCrReg.RecordCount
        k = Cnt + 5
        i2 = 1
        Str2 = "Party/Product Wise Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' A count of zero or less jumps straight to cleanup, so the grid keeps only its header row
        ' and its empty row.
        If Cnt <= 0 Then
            GoTo nodatatodisplay
        End If
        While Not RsCrReg.EOF
            ' AbsolutePosition is 1-based. The first row opens the progress display and stores its
            ' handle in ACDTNO. Every later row polls that handle. A True result closes the
            ' recordset and connection and leaves at once, with the grid partly filled and with
            ' the display code and pmsCloseProcess below skipped.
            i1 = RsCrReg.AbsolutePosition
            i2 = i1
            strData = "Party Product Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(i2) = 1 Then
                ACDTNO = pmsSetProcess("Please Wait !!! Preparing Report.....", strData)
            Else
                If pmsProcessStatus(ACDTNO, "") Then
                    RsCrReg.Close()
                    RsCrReg = Nothing
                    cnnstring.Close()
                    Exit Function
                End If
            End If
            Str1 = "Gathering Information....."
            Dtmp1 = RsCrReg.Fields("Party").Value
            ' On a change of party, totals from the previous party are flushed first. Its last
            ' note gets a bill total only if it had more than one line, and the party gets a party
            ' total only if it had more than one note. A row holding the new party name is then
            ' appended, and the party's first product line is written on that same row. ssn counts
            ' parties.
            If Dtmp1 <> pundt_pname Then
                If Val(Omqty) > 1 Then
                    OrdOK = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = OrdOK + 1
                    myform.MSHFlexGrid1.Row = OrdOK
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.TextMatrix(OrdOK, 0) = "BILL TOTAL : "
                    myform.MSHFlexGrid1.Row = OrdOK
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.TextMatrix(OrdOK, 8) = Format(Val(OlDPbillTot), "########0.00")
                End If
                If Val(Party_Tot) > 1 Then
                    OrdOK = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = OrdOK + 1
                    myform.MSHFlexGrid1.Row = OrdOK
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
                    myform.MSHFlexGrid1.TextMatrix(OrdOK, 0) = "PARTY TOTAL : "
                    myform.MSHFlexGrid1.Row = OrdOK
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
                    myform.MSHFlexGrid1.TextMatrix(OrdOK, 8) = Format(Val(Party_Tot_Val), "########0.00")
                End If
                OrdOK = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = OrdOK + 1
                myform.MSHFlexGrid1.TextMatrix(OrdOK, 0) = RsCrReg.Fields("Party").Value
                Party_Tot = 0
                ssn = ssn + 1
                OlDPbillTot = 0
                Omqty = 0
                Party_Tot_Val = 0
            Else
                ' Same party: a fresh row is appended for this product line.
                OrdOK = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = OrdOK + 1
            End If
            pundt_pname = RsCrReg.Fields("Party").Value
            llmn = RsCrReg.Fields("Sno").Value
            ' A line from the same note as the previous row skips the note header, so only a
            ' note's first line shows its number and date.
            If llmn = sn Then GoTo ssn2
            ' Omqty is the line count of the previous note. The party branch resets it to 0, so
            ' this only fires when the note changes inside one party. Example: party A has
            ' CDT-1/X, CDT-1/Y and CDT-2/Z. X goes on party row 2 and Y on appended row 3. For Z,
            ' row 4 is appended, then the bill total lands on row 5 and Z moves to row 6, leaving
            ' row 4 empty.
            If Val(Omqty) > 1 Then
                OrdOK = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = OrdOK + 1
                myform.MSHFlexGrid1.Row = OrdOK
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.TextMatrix(OrdOK, 0) = "BILL TOTAL"
                myform.MSHFlexGrid1.Row = OrdOK
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.TextMatrix(OrdOK, 8) = Format(Val(OlDPbillTot), "########0.00")
                OrdOK = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = OrdOK + 1
            End If
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 1) = RsCrReg.Fields("Sno").Value
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 2) = Format(RsCrReg.Fields("Sdate").Value, "dd/MM/yy")
            ' Party_Tot counts notes per party, not lines. The bill sum and line count restart for
            ' the new note.
            Party_Tot = Party_Tot + 1
            OlDPbillTot = 0
            Omqty = 0
ssn2:
            sn = RsCrReg.Fields("Sno").Value
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 3) = RsCrReg.Fields("Product").Value
            ' A fractional quantity is shown with up to four decimals. A whole quantity is written
            ' as it stands.
            If RsCrReg.Fields("Qty").Value <> Int(RsCrReg.Fields("Qty").Value) Then
                myform.MSHFlexGrid1.TextMatrix(OrdOK, 4) = Format(RsCrReg.Fields("Qty").Value, "########0.0###")
            Else
                myform.MSHFlexGrid1.TextMatrix(OrdOK, 4) = RsCrReg.Fields("Qty").Value
            End If
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 5) = Format(RsCrReg.Fields("Invrate").Value, "########0.00")
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 6) = Format(RsCrReg.Fields("Currate").Value, "########0.00")
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 7) = Format(RsCrReg.Fields("Diff").Value, "########0.00")
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 8) = Format(RsCrReg.Fields("Amount").Value, "########0.00")
            ' Status codes other than E, P, B and F leave the STATUS cell empty.
            If RsCrReg.Fields("STATUS").Value = "E" Then
                myform.MSHFlexGrid1.TextMatrix(OrdOK, 9) = "EXPIRY"
            ElseIf RsCrReg.Fields("STATUS").Value = "P" Then
                myform.MSHFlexGrid1.TextMatrix(OrdOK, 9) = "PRICE DIFF"
            ElseIf RsCrReg.Fields("STATUS").Value = "B" Then
                myform.MSHFlexGrid1.TextMatrix(OrdOK, 9) = "BREAKAGE"
            ElseIf RsCrReg.Fields("STATUS").Value = "F" Then
                myform.MSHFlexGrid1.TextMatrix(OrdOK, 9) = "SALES RET"
            End If
            ' All three sums re-read the formatted AMT cell with Val, so they add values already
            ' rounded to two decimals. The format has no group separators, which Val would stop
            ' at.
            OlDPbillTot = Val(OlDPbillTot) + Val(myform.MSHFlexGrid1.TextMatrix(OrdOK, 8))
            Party_Tot_Val = Val(Party_Tot_Val) + Val(myform.MSHFlexGrid1.TextMatrix(OrdOK, 8))
            pbilltotal = Val(pbilltotal) + Val(myform.MSHFlexGrid1.TextMatrix(OrdOK, 8))
            Omqty = Omqty + 1
            Strsql = Dtmp1
            RsCrReg.MoveNext()
        End While
        ' After the last row, the pending bill total and party total are flushed under the same
        ' conditions used at a party change.
        If Val(Omqty) > 1 Then
            OrdOK = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = OrdOK + 1
            myform.MSHFlexGrid1.Row = OrdOK
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 0) = "BILL TOTAL : "
            myform.MSHFlexGrid1.Row = OrdOK
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 8) = Format(Val(OlDPbillTot), "########0.00")
        End If
        If Val(Party_Tot) > 1 Then
            OrdOK = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = OrdOK + 1
            myform.MSHFlexGrid1.Row = OrdOK
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 0) = "PARTY TOTAL : "
            myform.MSHFlexGrid1.Row = OrdOK
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 8) = Format(Val(Party_Tot_Val), "########0.00")
        End If
        ' A grand total appears only when more than one party was listed. One empty spacer row is
        ' appended before the total row.
        If Val(ssn) > 1 Then
            OrdOK = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = OrdOK + 1
            OrdOK = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = OrdOK + 1
            myform.MSHFlexGrid1.Row = OrdOK
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 0) = "GRAND TOTAL : "
            myform.MSHFlexGrid1.Row = OrdOK
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(OrdOK, 8) = Format(Val(pbilltotal), "########0.00")
        End If
' Reached both after the loop and from the no-data jump. State 1 means the recordset is open.
nodatatodisplay:
        If Not IsNothing(RsCrReg) Then
            If RsCrReg.State = 1 Then RsCrReg.Close()
            RsCrReg = Nothing
        End If
        ' One trailing empty row is added, row 0 is frozen as the header, and the current cell is
        ' placed on row 1, column 0.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        If cdt1 = h_cdt1 Then
            ' A new bold font is built from the label's current font name and size. Assigning a
            ' new Font object is how the style changes.
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Label3.Text = "Party/Product Wise Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Label3.Text = "Party/Product Wise Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        myform.Text = "|| Party/Product Wise Credit Register[P DIFF] Accounts ||"
        ' letterformat 0 shows the form. Any other value hides it, but the grid is filled either
        ' way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The progress display is closed through the handle saved on the first row, and the
        ' connection is closed. GC.Collect forces a collection so the dropped ADODB wrappers can
        ' be reclaimed.
        Call pmsCloseProcess(ACDTNO)
        cnnstring.Close()
        RsCrReg = Nothing
        GC.Collect()
        Exit Function
    End Function
End Class
