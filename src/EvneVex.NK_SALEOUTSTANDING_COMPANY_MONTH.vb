' Builds a grid of outstanding dues by month for the chosen companies, with each company's parties
' listed beneath it. A first query fixes the month columns from sale and transfer-out invoices
' that still have unpaid balances. That recordset is rewound and walked again for every party row
' and every company total row, so cells line up with headers only because each walk takes the
' months in the same order with the same column step. Per-column sums are kept in three arrays
' indexed by grid column and emptied after each company's total row. qtype chooses sales (1),
' transfer-outs (2) or both (3), and W_DETAIL chooses three columns per month or only the dues
' column.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex

    Public Sub NK_SALEOUTSTANDING_COMPANY_MONTH(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal IN_CREDIT As Object, ByVal W_DETAIL As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Failing statements are skipped without notice, except the month query, whose error is
        ' checked right after it runs.
        On Error Resume Next
        Dim m_ErrorLog As New clsPmsErrorLog

        Dim dbcon As ADODB.Connection
        dbcon = New ADODB.Connection


        dbcon.Open(constring)

        Dim col, i, j, TOTAL, rno As Integer

        Dim strsql As String
        Dim strsqlP As String

        Dim Rs As ADODB.Recordset
        Dim RsQ As ADODB.Recordset
        Dim RsP As ADODB.Recordset
        Dim RsIQ As ADODB.Recordset
        Dim RsIP As ADODB.Recordset

        Dim BROKER, group_Renamed, BANO, SGRADE, STHNO, P_TPROD, otitle As String
        Dim dt1, dt2, cdt, invdate As String
        Dim n As Integer
        Dim mtotalstr1 As String
        Dim mtotalstr As String
        Dim grosstr(), amt(), dueamt() As Object
        Dim mcnt As Integer
        Dim KEY As String
        Dim PNAME As String
        Dim PCODE As String
        Dim INV_DUE_AMT As Double
        Dim COMPANY_DUE_AMT As Double
        Rs = New ADODB.Recordset
        RsQ = New ADODB.Recordset
        RsP = New ADODB.Recordset
        RsIQ = New ADODB.Recordset
        RsIP = New ADODB.Recordset

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "Sale Outstanding Company Month Wise"
        myform.Label3.Text = "Sale Outstanding Company Month Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On " & Format(DateTime.Today, "dd/MM/yy")

        ' LetterFormat 0 shows the form; any other value builds the same grid on a hidden form.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rows start at 3: row 0 holds headers, row 1 stays blank, and the first company name goes
        ' in row 2. Each later row is added by raising Rows just before it is written.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(1)


        col = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "PARTY/COMPANY NAME")
        myform.MSHFlexGrid1.set_ColWidth(col, 3500)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)

        col = col + 1

        ' P_TPROD1 is a comma list of company codes placed inside IN(...), and p_Dt1 and p_Dt2 go
        ' between Access-style # date delimiters. Each month with at least one unpaid invoice
        ' becomes one entry shown as MMM-yy, and UNION merges months found in both tables. Sorting
        ' on the two-digit year, then the month, keeps the columns in date order, so Dec-23 comes
        ' before Jan-24.
        strsql = "select distinct format(sale.invdate,'MMM-yy') aS INVDATE, format(sale.invdate,'yy') as ye ,format(sale.invdate,'MM') as mo from (sale left join saledetail on saledetail.invno=sale.invno) left join product on product.pno1=saledetail.pno1 where product.company in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and sale.gross>sale.paid UNION select FORMAT(transferout.invdate,'MMM-YY') AS INVDATE,format(transferout.invdate,'yy') as ye, format(transferout.invdate,'MM') as mo from (transferout left join transferoutdetail on transferoutdetail.invno=transferout.invno) left join product on product.pno1=transferoutdetail.pno1 where product.company in(" & P_TPROD1 & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferout.gross>transferout.paid ORDER BY ye, mo"
        RsQ = Nothing
        RsQ = New ADODB.Recordset
        ' Err is cleared first, so the check below sees only a failure from this Open. The user
        ' then gets the message and no report is built.
        Err.Clear()
        RsQ.Open(strsql, dbcon, ADODB.CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If dbcon.State = 1 Then dbcon.Close()
            Exit Sub
        End If
        ' In this one-line If, every statement after Else runs only when no month was found. So an
        ' empty range closes everything and leaves only the name header.
        If RsQ.RecordCount > 0 Then RsQ.MoveFirst() Else RsQ.Close() : dbcon.Close() : Exit Sub

        ' Each month adds SALE, PAID and DUES columns when W_DETAIL is 1, or only a DUES column
        ' otherwise. After the loop, col is the first free column.
        Do While Not RsQ.EOF
            If W_DETAIL = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 3)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, RsQ.Fields("invdate").Value & "-SALE")
                myform.MSHFlexGrid1.set_ColWidth(col, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
                col = col + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, col, RsQ.Fields("invdate").Value & "-PAID")
                myform.MSHFlexGrid1.set_ColWidth(col, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
                col = col + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, col, RsQ.Fields("invdate").Value & "-DUES")
                myform.MSHFlexGrid1.set_ColWidth(col, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
                col = col + 1
            Else
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, RsQ.Fields("invdate").Value & "-DUES")
                myform.MSHFlexGrid1.set_ColWidth(col, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
                col = col + 1
            End If
            RsQ.MoveNext()
        Loop

        ' With two months and W_DETAIL 1, the months fill columns 1 to 6 and col is 7, so the
        ' arrays get indices 0 to 7 and TOTAL goes in column 7. With W_DETAIL 0 they fill columns
        ' 1 and 2, and TOTAL goes in column 3.
        ReDim grosstr(col), amt(col), dueamt(col)
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(col, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)


        col = col + 1
        ' i is the next grid row to write. Company headers, party rows and company total rows all
        ' share it.
        i = 2

        ' The code list that filtered product.company is matched here against party.pcode, so each
        ' company row is named from the party table. If no code matches, the report ends with only
        ' its headers.
        strsql = "select party.pname,party.pcode from party where party.pcode in(" & P_TPROD1 & ")"
        RsP = Nothing
        RsP = New ADODB.Recordset
        RsP.Open(strsql, dbcon, ADODB.CursorTypeEnum.adOpenStatic)
        If RsP.RecordCount > 0 Then RsP.MoveFirst() Else RsP.Close() : RsQ.Close() : dbcon.Close() : Exit Sub

        Do While Not RsP.EOF

            ' AbsolutePosition is 1 for the first company, which opens the progress dialog and
            ' keeps its handle in n. Each later company first asks that dialog whether to stop. If
            ' it should, the recordsets and connection are closed.
            rno = RsP.AbsolutePosition()
            Dim key_Renamed As Long = rno
            mtotalstr1 = "Sale Outstanding Company Month Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            If Val(key_Renamed) = 1 Then
                n = pmsSetProcess("Please Wait !!! Preparing Report.....", mtotalstr1)
            Else
                If pmsProcessStatus(n, "") = True Then RsP.Close() : RsQ.Close() : dbcon.Close() : Exit Sub
            End If


            mtotalstr = "Gathering Information....."

            myform.MSHFlexGrid1.set_TextMatrix(i, 0, RsP.Fields("PNAME").Value)

            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            P_TPROD = RsP.Fields("PCODE").Value

            ' Parties are limited to account type 1, the current company and an unpaid balance,
            ' not to the date range. Dates take effect only through the month columns.
            If qtype = 3 Then
                strsql = "select distinct party.pname, party.pcode from ((party inner join sale on sale.pcode=party.pcode) inner join saledetail on saledetail.invno=sale.invno)inner join product on product.pno1=saledetail.pno1 where party.accounttype=1 and product.company=" & P_TPROD & " AND SALE.GROSS > SALE.PAID union " & _
             "select distinct party.pname, party.pcode from ((party inner join transferout on transferout.pcode=party.pcode) inner join transferoutdetail on transferoutdetail.invno=transferout.invno)inner join product on product.pno1=transferoutdetail.pno1 where party.accounttype=1 and product.company=" & P_TPROD & " AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID order by party.pname "
            ElseIf qtype = 1 Then
                strsql = "select distinct party.pname, party.pcode from ((party inner join sale on sale.pcode=party.pcode) inner join saledetail on saledetail.invno=sale.invno)inner join product on product.pno1=saledetail.pno1 where party.accounttype=1 and product.company=" & P_TPROD & " AND SALE.GROSS > SALE.PAID order by party.pname"
            ElseIf qtype = 2 Then
                strsql = "select distinct party.pname, party.pcode from ((party inner join transferout on transferout.pcode=party.pcode) inner join transferoutdetail on transferoutdetail.invno=transferout.invno)inner join product on product.pno1=transferoutdetail.pno1 where party.accounttype=1 and product.company=" & P_TPROD & " AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID order by party.pname "
            End If
            RsIP = Nothing
            RsIP = New ADODB.Recordset
            RsIP.Open(strsql, dbcon, ADODB.CursorTypeEnum.adOpenStatic)

            ' A company with no qualifying party goes straight to its total row.
            If RsIP.RecordCount > 0 Then RsIP.MoveFirst()
            Do While Not RsIP.EOF
                PCODE = RsIP.Fields("PCODE").Value

                ' col restarts at 1 for each party, and RsQ is rewound, so this party's cells land
                ' under the same month headers.
                col = 1
                myform.MSHFlexGrid1.set_TextMatrix(i, 0, RsIP.Fields("PNAME").Value)
                If RsQ.RecordCount > 0 Then RsQ.MoveFirst()

                Do While Not RsQ.EOF

                    invdate = RsQ.Fields("invdate").Value

                    ' Sums are filtered by month string, party and company. IIF with ISNULL turns
                    ' an empty SUM into 0, so the query yields one row even when nothing matches,
                    ' and col still advances by the month's full step.
                    strsql = "SELECT IIF(ISNULL(SUM(sale.gross))=FALSE,SUM(sale.gross),0) AS GROSS, IIF(ISNULL(SUM(sale.paid))=FALSE,SUM(sale.paid),0) AS PAID,IIF(ISNULL(SUM(sale.gross-sale.paid))=FALSE,SUM(sale.gross-sale.paid),0) AS DUEAMT from ((sale INNER JOIN saledetail ON sale.invno=saledetail.invno)LEFT JOIN product ON product.pno1=saledetail.pno1) where FORMAT(SALE.INVDATE,'MMm-yy')='" & invdate & "' and sale.pcode= " & PCODE & " AND PRODUCT.COMPANY IN (" & P_TPROD & ") AND SALE.GROSS > SALE.PAID"
                    strsqlP = "SELECT IIF(ISNULL(SUM(transferout.gross))=FALSE,SUM(transferout.gross),0) AS GROSS, IIF(ISNULL(SUM(transferout.paid))=FALSE,SUM(transferout.paid),0) AS PAID,IIF(ISNULL(SUM(transferout.gross-transferout.paid))=FALSE,SUM(transferout.gross-transferout.paid),0) AS DUEAMT from ((transferout INNER JOIN transferoutdetail ON transferout.invno=transferoutdetail.invno)LEFT JOIN product ON product.pno1=transferoutdetail.pno1) where FORMAT(transferout.INVDATE,'MMM-yy')='" & invdate & "' and transferout.pcode= " & PCODE & " AND PRODUCT.COMPANY IN (" & P_TPROD & ") AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID"
                    If qtype = 1 Then
                        RsIQ.Open(strsql, dbcon, ADODB.CursorTypeEnum.adOpenStatic)
                    ElseIf qtype = 2 Then
                        RsIQ.Open(strsqlP, dbcon, ADODB.CursorTypeEnum.adOpenStatic)
                    ElseIf qtype = 3 Then
                        ' For qtype 3, the two month queries are joined with UNION ALL so that
                        ' equal totals from both tables are both kept, and an outer query adds
                        ' them. Both strings are rebuilt at the top of each pass, so overwriting
                        ' them here does not carry into the next month.
                        strsqlP = strsql & " union all " & strsqlP
                        strsql = "SELECT IIF(ISNULL(SUM(gross))=FALSE,SUM(gross),0) AS GROSS, IIF(ISNULL(SUM(paid))=FALSE,SUM(paid),0) AS PAID,IIF(ISNULL(SUM(gross-paid))=FALSE,SUM(gross-paid),0) AS DUEAMT from (" & strsqlP & ")"
                        RsIQ.Open(strsql, dbcon, ADODB.CursorTypeEnum.adOpenStatic)
                    End If

                    If RsIQ.RecordCount > 0 Then

                        ' Each amount is written to the party row and added into the array slot
                        ' for the same column. The company total row can then read it back by
                        ' position.
                        If W_DETAIL = 1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, col, RsIQ.Fields("GROSS").Value)
                            grosstr(col) = grosstr(col) + RsIQ.Fields("GROSS").Value
                            col = col + 1
                            myform.MSHFlexGrid1.set_TextMatrix(i, col, RsIQ.Fields("PAID").Value)
                            amt(col) = amt(col) + RsIQ.Fields("PAID").Value
                            col = col + 1
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(i, col, RsIQ.Fields("DUEAMT").Value)
                        dueamt(col) = dueamt(col) + RsIQ.Fields("DUEAMT").Value
                        col = col + 1
                        INV_DUE_AMT = INV_DUE_AMT + RsIQ.Fields("DUEAMT").Value
                        RsIQ.Close()
                    End If

                    RsQ.MoveNext()
                Loop
                ' The party's dues across all months go in the TOTAL column with two decimals, so
                ' 1234.5 shows as 1234.50. The amount then feeds the company total and is reset
                ' for the next party.
                myform.MSHFlexGrid1.set_TextMatrix(i, col, Format(INV_DUE_AMT, "#####0.00"))
                COMPANY_DUE_AMT = COMPANY_DUE_AMT + INV_DUE_AMT
                INV_DUE_AMT = 0
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                i = i + 1

                RsIP.MoveNext()
            Loop
            RsIP.Close()


            invdate = cdt1
            cdt = Format(cdt2, "dd/MM/YYYY")
            col = 1
            ' The company total row walks the months again with the same step. It reads each
            ' column's accumulated sum and zeroes it, so the next company starts from nothing.
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "C Total : ")
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            If RsQ.RecordCount > 0 Then RsQ.MoveFirst()
            Do While Not RsQ.EOF

                invdate = RsQ.Fields("invdate").Value

                If W_DETAIL = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, col, grosstr(col))
                    grosstr(col) = 0
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = col
                    myform.MSHFlexGrid1.CellFontBold = True

                    col = col + 1

                    myform.MSHFlexGrid1.set_TextMatrix(i, col, amt(col))
                    amt(col) = 0

                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = col
                    myform.MSHFlexGrid1.CellFontBold = True


                    col = col + 1

                End If

                myform.MSHFlexGrid1.set_TextMatrix(i, col, dueamt(col))
                dueamt(col) = 0
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = col
                myform.MSHFlexGrid1.CellFontBold = True


                col = col + 1


                RsQ.MoveNext()
            Loop


            ' The last cell holds the sum of this company's party totals. It is reset before the
            ' next company starts.
            myform.MSHFlexGrid1.set_TextMatrix(i, col, Format(COMPANY_DUE_AMT, "#####0.00"))
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = col
            myform.MSHFlexGrid1.CellFontBold = True
            COMPANY_DUE_AMT = 0
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            i = i + 1

            RsP.MoveNext()
        Loop


        If Not IsNothing(RsP) Then
            If RsP.State = ADODB.ObjectStateEnum.adStateOpen Then RsP.Close()
            RsP = Nothing
        End If

        ' The log entry gets the caption, the operator and at most the first 200 characters of the
        ' heading.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        Call pmsCloseProcess(n)

        dbcon.Close()


        Rs = Nothing
        RsQ = Nothing
        RsP = Nothing
        RsIP = Nothing
        RsIQ = Nothing

        ' All recordset references are dropped before this forced collection, so the collection
        ' can reclaim them.
        GC.Collect()

    End Sub

End Class
