' Fills a two-column flex grid with case-point totals from sales in a date range, for the chosen
' parties and companies. One query returns per-invoice quantities of point-bearing products,
' sorted by party and then product. The loop walks these rows and starts a party row whenever the
' party code changes. When partyPnt is 0 it also starts a product row whenever the product
' changes. Each row's points are whole cases times Cspoint, added to the current line (gAmt), the
' party (pPoint) and the report (pValue); rndVal 1 rounds per invoice and shows whole numbers, and
' other values show two decimals. After the loop the last party's total and a grand total are
' written, the process window is closed and a user log entry is made.
Partial Public Class EvneVex



    Public Sub RG_PartyProductPointReport(ByVal Form11 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RT As Object, ByVal partyPnt As Integer, ByVal P_TPROD1 As String, ByVal P_Comp As Object, ByVal rndVal As Integer, ByVal LoginOperator As String)
        Dim rcnt As Integer
        Dim gAmt As Double
        ' A failing statement is skipped and the next one runs, so a failed field read leaves the
        ' variable holding its value from the previous row.
        On Error Resume Next

        Dim obj As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim M2 As String, mstr As String
        Dim i As Integer, x As Long, st As String
        Dim P1 As Long, P2 As Long, P3 As String
        Dim pcd1 As Long, pcd2 As Long
        Dim pValue As Double, pPoint As Double
        Dim snor As Integer, sTot As Integer, pQty1 As Integer, pTtlParty As Integer

        cn.Open(constring)                                         ''Conectioon OPning


        Dim RSsmN As New ADODB.Recordset
        ' Starting with 3 rows and snor at 1, each later add raises Rows and snor together, so row
        ' 1 stays empty and one blank row always trails the last filled one.
        Form11.MSHFlexGrid1.Rows = 3
        Form11.MSHFlexGrid1.Cols = 2

        Form11.MSHFlexGrid1.TextMatrix(0, 0) = "PARTY NAME / PRODUCT"
        Form11.MSHFlexGrid1.TextMatrix(0, 1) = "POINTS"

        Form11.MSHFlexGrid1.ColWidth(0) = 3000
        Form11.MSHFlexGrid1.ColAlignment(0) = 1
        Form11.MSHFlexGrid1.ColAlignmentfixed(0) = 1


        Form11.MSHFlexGrid1.ColWidth(1) = 1500
        Form11.MSHFlexGrid1.ColAlignment(1) = 7
        Form11.MSHFlexGrid1.ColAlignmentFixed(1) = 7



        Form11.Label3.Font = New System.Drawing.Font(Form11.Label3.Font.name.ToString, Form11.Label3.Font.size, System.Drawing.FontStyle.Bold)
        Form11.Text = ("|| Party Wise CS Point Accounts Register ||")
        Form11.Label3.Text = ("Party Wise CS Point From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy"))
        Form11.MSHFlexGrid1.Fixedrows = 1

        Form11.Show()
        pQty1 = 0
        P1 = 0 : pcd1 = 0 : P2 = 0 : pcd2 = 0 : P3 = ""


        ' Grouping includes sale.invno, so each party-product pair comes back once per invoice.
        ' The sort by party and product keeps each party's rows together, which the change checks
        ' below rely on. P_Comp and P_TPROD1 are pasted in as comma lists of codes.
        M2 = ("SELECT product.pno1, party.pname, product.pname AS product, product.Cspoint, Sum(saledetail.quantity) AS qty, product.noofcase, party.pcode, sale.invno FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN product ON saledetail.pno1 = product.pno1 WHERE (((product.Cspoint)>0) AND ((sale.invdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "#)) AND product.company in (" & P_Comp & ") AND party.pcode in (" & P_TPROD1 & ") and  saledetail.quantity> product.noofcase and product.noofcase>0 " & ("GROUP BY product.pno1,party.pname, product.pname, product.Cspoint, product.noofcase, party.pcode, sale.invno ORDER BY party.pname, product.pname"))
        RSsmN = Nothing
        RSsmN = New ADODB.Recordset

        RSsmN.Open(M2, cn, ADODB.CursorTypeEnum.adOpenStatic, LockType:=ADODB.LockTypeEnum.adLockUnspecified)


        snor = 1
        pPoint = 0
        sTot = 0
        pValue = 0
        pTtlParty = 0
        Do While RSsmN.EOF <> True
            i = RSsmN.AbsolutePosition
            x = i
            mstr = ("Party Wise CS Point Account Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy"))
            ' The progress window opens on the first row. On later rows a true pmsProcessStatus
            ' ends the report, keeping the rows built so far.
            If Val(x) = 1 Then
                rcnt = pmsSetProcess("Please Wait !!! Preparing Report.....", mstr)
            Else
                If pmsProcessStatus(rcnt, "") Then
                    Exit Sub
                End If
            End If
            st = "Gathering Information....."
            P1 = RSsmN.Fields("pcode").Value
            P2 = RSsmN.Fields("pno1").Value


            ' A new party code first closes the previous party. A TOTAL row is added only if that
            ' party had more than one product line, so a single-product party gets no total row.
            ' pcd1 starts at 0, so the first row opens a party unless its code is 0.
            If P1 <> pcd1 Then
                If sTot > 1 Then
                    Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                    snor = snor + 1

                    Form11.MSHFlexGrid1.row = snor
                    Form11.MSHFlexGrid1.col = 0
                    Form11.MSHFlexGrid1.cellfontbold = True
                    Form11.MSHFlexGrid1.TextMatrix(snor, 0) = "TOTAL : " & sTot

                    Form11.MSHFlexGrid1.row = snor
                    Form11.MSHFlexGrid1.col = 1
                    Form11.MSHFlexGrid1.cellfontbold = True




                    If rndVal = 1 Then
                        Form11.MSHFlexGrid1.TextMatrix(snor, 1) = pPoint

                    Else
                        Form11.MSHFlexGrid1.TextMatrix(snor, 1) = Format(Val(pPoint), "#####0.00")

                    End If

                End If
                Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                snor = snor + 1
                Form11.MSHFlexGrid1.Col = 0
                Form11.MSHFlexGrid1.Row = snor
                ' Counts parties. This count is shown in the grand total when partyPnt is not 0.
                pQty1 = pQty1 + 1
                If partyPnt = 0 Then
                    Form11.MSHFlexGrid1.CellBackColor = Color.Yellow
                End If

                Form11.MSHFlexGrid1.TextMatrix(snor, 0) = RSsmN.Fields("pname").Value
                sTot = 0
                pPoint = 0
                gAmt = 0
            End If
            ' With partyPnt 0 a product row is added on each product or party change, and sTot and
            ' pTtlParty count product lines. Otherwise sTot stays 0, and gAmt runs for the whole
            ' party on the party's row.
            If P2 <> pcd2 Or P1 <> pcd1 Then
                If partyPnt = 0 Then
                    gAmt = 0
                    Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                    snor = snor + 1
                    P3 = RSsmN.Fields("product").Value
                    Form11.MSHFlexGrid1.TextMatrix(snor, 0) = P3
                    sTot = sTot + 1
                    pTtlParty = pTtlParty + 1
                End If
            End If

            Dim ttqty As Double
            ttqty = 0
            ' Int keeps whole cases: qty 25 with noofcase 12 gives 2, and a Cspoint of 1.5 then
            ' adds 3. With rndVal 1 each invoice is rounded before summing, so 2.4 and 2.4 add up
            ' to 4, not 5.
            ttqty = Int(RSsmN.Fields("qty").Value / RSsmN.Fields("noofcase").Value)
            '15.06.2011 poora se hoga.round
            If rndVal = 1 Then
                gAmt = gAmt + Math.Round(RSsmN.Fields("Cspoint").Value * ttqty)
            Else
                gAmt = gAmt + (RSsmN.Fields("Cspoint").Value * ttqty)
            End If


            If rndVal = 1 Then


                ' The cell is rewritten on every invoice row, so it ends up holding the line's
                ' full total.
                Form11.MSHFlexGrid1.TextMatrix(snor, 1) = gAmt
            Else
                Form11.MSHFlexGrid1.TextMatrix(snor, 1) = Format(gAmt, "#####0.00")
            End If

            If rndVal = 1 Then


                pPoint = pPoint + Math.Round(RSsmN.Fields("Cspoint").Value * ttqty)
                pValue = pValue + Math.Round(RSsmN.Fields("Cspoint").Value * ttqty)
            Else
                pPoint = pPoint + (RSsmN.Fields("Cspoint").Value * ttqty)
                pValue = pValue + (RSsmN.Fields("Cspoint").Value * ttqty)
            End If

            pcd1 = RSsmN.Fields("pcode").Value
            pcd2 = RSsmN.Fields("pno1").Value


            RSsmN.MoveNext()
        Loop



        ' The last party never meets a code change, so its total is written here. With more than
        ' one product line, a new row gets P3 and gAmt, which the TOTAL then replaces. With one
        ' line, the last product row is rewritten with the same values.
        If partyPnt = 0 Then
            If sTot > 1 Then
                Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                snor = snor + 1
            End If
            Form11.MSHFlexGrid1.TextMatrix(snor, 0) = P3

            If rndVal = 1 Then


                Form11.MSHFlexGrid1.TextMatrix(snor, 1) = gAmt
            Else
                Form11.MSHFlexGrid1.TextMatrix(snor, 1) = Format(gAmt, "#####0.00")
            End If

            If sTot > 1 Then
                Form11.MSHFlexGrid1.row = snor
                Form11.MSHFlexGrid1.col = 0
                Form11.MSHFlexGrid1.cellfontbold = True
                Form11.MSHFlexGrid1.TextMatrix(snor, 0) = "TOTAL : " & sTot

                Form11.MSHFlexGrid1.row = snor
                Form11.MSHFlexGrid1.col = 1
                Form11.MSHFlexGrid1.cellfontbold = True




                If rndVal = 1 Then
                    Form11.MSHFlexGrid1.TextMatrix(snor, 1) = pPoint

                Else
                    Form11.MSHFlexGrid1.TextMatrix(snor, 1) = Format(Val(pPoint), "#####0.00")

                End If

            End If

        Else
            ' In party mode the last party's row already shows gAmt. pPoint matches it because
            ' both reset at each party change, so this only bolds the cell and writes the same
            ' value.
            Form11.MSHFlexGrid1.row = snor
            Form11.MSHFlexGrid1.col = 1
            Form11.MSHFlexGrid1.cellfontbold = True



            If rndVal = 1 Then


                Form11.MSHFlexGrid1.TextMatrix(snor, 1) = pPoint
            Else
                Form11.MSHFlexGrid1.TextMatrix(snor, 1) = Format(Val(pPoint), "#####0.00")
            End If
        End If

        If Not IsNothing(RSsmN) Then
            If RSsmN.State = 1 Then
                RSsmN.Close()
            End If
            RSsmN = Nothing
        End If


        ' Adding two rows leaves a blank line between the last party and the grand total.
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 2
        snor = snor + 2
        Form11.MSHFlexGrid1.Col = 0
        Form11.MSHFlexGrid1.Row = snor
        Form11.MSHFlexGrid1.CellBackColor = Color.Yellow


        ' The count shows product lines in product mode and parties in party mode.
        If partyPnt = 0 Then
            Form11.MSHFlexGrid1.TextMatrix(snor, 0) = "GRAND TOTAL : " & pTtlParty

        Else
            Form11.MSHFlexGrid1.TextMatrix(snor, 0) = "GRAND TOTAL : " & pQty1
        End If
        Form11.MSHFlexGrid1.Col = 1
        Form11.MSHFlexGrid1.Row = snor
        Form11.MSHFlexGrid1.CellBackColor = Color.Yellow
        If rndVal = 1 Then
            Form11.MSHFlexGrid1.TextMatrix(snor, 1) = pValue
        Else
            Form11.MSHFlexGrid1.TextMatrix(snor, 1) = Format(Val(pValue), "#####0.00")
        End If

        pmsCloseProcess(rcnt)
        ' Logs the report title and at most the first 200 characters of the period label under
        ' LoginOperator.
        WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        RSsmN = Nothing
        GC.Collect()
    End Sub


End Class
