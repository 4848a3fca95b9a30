' Builds a grid that compares, month by month, each party's sale amount and bill amount for each
' chosen company, with a row total per party, a total block per company and a grand total at the
' end. One grouped query is opened twice: rs1 walks its rows in order, while rs2 is filtered to
' the current party and company pair so that all of that pair's months are placed on one grid row.
' The total array holds the current company's column sums, total2 holds the grand sums, and arr5
' and arr6 collect per-row sums that are written only after the walk ends. The progress bar is
' checked throughout, and a True reset ends the report early through MRV_ReleaseReport.
Partial Public Class EvneVex


    ''' <summary>
    ''' c_cmnth, when not empty, must be a comma list of quoted month labels in 'MMM yy' form, such
    ''' as 'JAN 24','MAR 24'. It is both matched against each month here and pasted into the SQL IN
    ''' clause. P_code and c_code are pasted into IN lists as they stand, and rlessdiswsamt = 1
    ''' takes the discount out of the AMT column.
    ''' </summary>
    Public Sub MRV_CompPartyWiseSaleReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Date1 As String, ByVal c_code As String, ByVal c_cmnth As String, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As String, Optional ByVal P_code As String = "", Optional ByVal rlessdiswsamt As Integer = 0)
        On Error Resume Next
        Dim col, strs, strs1, oldrowcnt As Object
        Dim errlog As New clsPmsErrorLog
        Dim saleconn As New ADODB.Connection
        saleconn.Open(constring)
        Dim rno, r, rowcnt As Long
        Dim mcnt As Integer
        Dim arrhead() As String
        Dim strsql As String
        Dim pcol, nocol, compcnt, col3, col1, col2, pwidth As Integer
        Dim sdt1, sdt2, edt1, crdt1, dt1, crdt2, dt2 As Date
        Dim total, total2 As Object
        Dim arr1, arr2 As Double
        Dim arr5(,) As Double
        Dim arr6(,) As Double
        Dim ChkUsing As Boolean = False
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim strpcode As String
        Dim strmnth As String = ""
        Dim lastr As Long

        Call JK_Modprogress.JK_ShowProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", myform, 0, 0, "")

        compcnt = 0
        col3 = 0
        col1 = 0
        col2 = 0
        crdt1 = cdt1
        crdt2 = cdt2
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Text = "|| Monthly Company Comparative Analysis ||"
        myform.Label3.Text = "Monthly Comparison With AMT And BILL AMT [All Company] From : " & Format(cdt1, "dd/MM/yy") & "  To  " & Format(cdt2, "dd/MM/yy")
        sdt1 = crdt1
        edt1 = crdt2
        pcol = 1
        ' Counts the columns. Each month in the range that passes the month filter adds two
        ' columns, AMT and B.AMT. The first two columns and the closing three added below make
        ' pcol = 2 × months + 4, which is the number of grid columns; arrhead is filled from index
        ' 1 to match.
        While sdt1 <= edt1
            ' The comparison is case-blind and includes the quotes, so a month is shown only if
            ' its exact quoted 'MMM yy' label is in the list. An empty list shows every month.
            If c_cmnth = "" Or InStr(1, UCase(c_cmnth), "'" & UCase(Format(sdt1, "MMM yy")) & "'", CompareMethod.Text) > 0 Then
                pcol = pcol + 2
            End If
            Call ReturnDate(sdt1)
            sdt1 = sdt1.AddMonths(CInt(Val(dt2) - Val(dt1) + 1))
        End While
        pcol = pcol + 3
        ReDim arrhead(pcol) 'heading array declaration with resize totalcolumn=n+1
        rno = 1
        arrhead(rno) = "COMPANY / PARTY"
        rno = rno + 1
        arrhead(rno) = "PARTY CITY"
        rno = rno + 1
        sdt2 = crdt1
        ' col3 and col1 are both 2, the grid column (arrhead index minus 1) of the first month's
        ' AMT. col2 ends as the grid column of the last month's B.AMT. For two months, the months
        ' fill grid columns 2 to 5, col2 = 5, and the row totals go in columns 6 and 7.
        col3 = rno - 1
        col1 = rno - 1
        ' Same month walk and filter as the count above, so the headers written here fill exactly
        ' the columns counted there.
        While sdt2 <= crdt2
            If c_cmnth = "" Or InStr(1, UCase(c_cmnth), "'" & UCase(Format(sdt2, "MMM yy")) & "'", CompareMethod.Text) > 0 Then
                arrhead(rno) = UCase(Format(sdt2, "MMM yyyy")) & "(AMT)"
                rno = rno + 1
                arrhead(rno) = UCase(Format(sdt2, "MMM yyyy")) & "(B.AMT)"
                col2 = rno - 1
                rno = rno + 1
            End If

            Call ReturnDate(sdt2)
            sdt2 = sdt2.AddMonths(CInt(Val(dt2) - Val(dt1) + 1))

        End While

        ReDim total(col2 - col + 1)
        ReDim total2(col2 - col + 1)
        ' arr6 and arr5 are indexed by grid row, so the report is limited to 100000 rows.
        ReDim arr6(100000, 0)
        ReDim arr5(100000, 1)
        arrhead(rno) = "TOTAL(AMT)"
        rno = rno + 1
        arrhead(rno) = "TOTAL(B.AMT)"
        rno = rno + 1
        ' Row 0 is the fixed header and the first data goes on row 2, where r starts below. Each
        ' later row is added by reading Rows as the new index and then growing Rows by one.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(pcol)
        myform.MSHFlexGrid1.fixedrows = 1
        For r = 1 To pcol
            myform.MSHFlexGrid1.set_TextMatrix(0, r - 1, arrhead(r))
            ' Widths are in twips, at 120 per header character plus 300, and never below 1300. The
            ' name and city columns get larger minimums next.
            pwidth = Math.Max(1300, Len(arrhead(r)) * 120 + 300)
            myform.MSHFlexGrid1.set_ColWidth(r - 1, pwidth)

        Next
        myform.MSHFlexGrid1.set_ColWidth(0, Math.Max(2500, Len(arrhead(1)) * 120 + 300))
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColWidth(1, Math.Max(2000, Len(arrhead(2)) * 120 + 300))
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        For r = 2 To pcol - 1
            myform.MSHFlexGrid1.set_ColAlignment(r, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(r, 7)


        Next
        myform.MSHFlexGrid1.set_ColAlignmentFixed(pcol - 1, 7)

        myform.Show()
        mcnt = 1


        If DateDiff("M", crdt1, crdt2) = 0 Then
            nocol = 1
        End If
        If P_code <> "" Then
            strpcode = "and sale.pcode in (" & P_code & ")"
        End If
        If c_cmnth <> "" Then
            strmnth = "and (format(sale.invdate,'MMM yy')) in (" & c_cmnth & ") "
        End If

        ' AMT (sss) is quantity × rate and B.AMT (netsss) also takes off the discount and adds
        ' tax, counting a null tax as 0. Rows are one per party, company and month, ordered by
        ' company name and then party name, which is the order the walk below depends on.
        strsql = "select sum(quantity*rate) as sss,sum((quantity*rate)-discount+iif(isnull(tax),0,tax)) as netsss,party.pcode,party.pname,party.city,comp.pcode as compcode,comp.pname as [company],ucase(format(sale.invdate,'MMM yyyy')) as mnth from (((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join party as [comp] on product.company=comp.pcode where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# " & strmnth & "and Product.company in (" & c_code & ") " & strpcode & " group  by party.pcode,party.pname,comp.pcode,comp.pname,party.city,ucase(format(sale.invdate,'MMM yyyy')) order by comp.pname,party.pname"
        ' Same query except that AMT also has the discount taken off.
        If rlessdiswsamt = 1 Then
            strsql = "select sum(quantity*rate-discount) as sss,sum((quantity*rate)-discount+iif(isnull(tax),0,tax)) as netsss,party.pcode,party.pname,party.city,comp.pcode as compcode,comp.pname as [company],ucase(format(sale.invdate,'MMM yyyy')) as mnth from (((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join party as [comp] on product.company=comp.pcode where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# " & strmnth & "and Product.company in (" & c_code & ") " & strpcode & " group  by party.pcode,party.pname,comp.pcode,comp.pname,party.city,ucase(format(sale.invdate,'MMM yyyy')) order by comp.pname,party.pname"
        End If

        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(strsql, saleconn, ADODB.CursorTypeEnum.adOpenStatic)
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        ' rs2 is a second static copy of the same rows so that it can be filtered per party
        ' without moving rs1.
        rs2.Open(strsql, saleconn, ADODB.CursorTypeEnum.adOpenStatic)


        strs = ""
        strs1 = ""
        r = 2
        rno = 0
        If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then
            If Not rs1.EOF Then
                If rs1.RecordCount > 0 Then
                    While Not rs1.EOF
                        ' A True return from the progress reset releases the connection and
                        ' recordsets and leaves the grid as it stands.
                        If JK_Modprogress.JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0, "") Then
                            MRV_ReleaseReport(saleconn, rs1, rs2)
                            Exit Sub
                        End If
                        strs = rs1.Fields("company").Value
                        ' strs1 holds the company of the last row consumed, so this fires on the
                        ' first row and whenever the company changes.
                        If strs <> strs1 Then
                            col1 = col3
                            ' compcnt counts the parties placed for the company just finished. A
                            ' company total row is written only when that company had more than
                            ' one party.
                            If compcnt > 1 Then
                                myform.MSHFlexGrid1.Row = r
                                myform.MSHFlexGrid1.Col = 0
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(r, 0, "COMAPNY TOTAL:" & compcnt)

                                arr1 = 0
                                arr2 = 0
                                Do While col1 <= col2 'col loop

                                    myform.MSHFlexGrid1.Row = r
                                    myform.MSHFlexGrid1.Col = col1
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(r, col1, Format(Val(total(col1)), "########0.00"))

                                    ' Columns at even offsets from col3 are AMT and odd offsets
                                    ' are B.AMT, so arr1 and arr2 sum the two kinds separately for
                                    ' the total columns.
                                    If (col1 - col3) Mod 2 = 0 Then
                                        arr1 = arr1 + Val(total(col1))
                                    Else
                                        arr2 = arr2 + Val(total(col1))
                                    End If
                                    col1 = col1 + 1
                                Loop
                                myform.MSHFlexGrid1.Row = r
                                myform.MSHFlexGrid1.Col = col2 + 1
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(r, col2 + 1, Format(arr1, "########0.00"))

                                myform.MSHFlexGrid1.Row = r
                                myform.MSHFlexGrid1.Col = col2 + 2
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(r, col2 + 2, Format(arr2, "########0.00"))
                                r = myform.MSHFlexGrid1.rows
                                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            End If

                            ' Clears only the per-company totals. total2 keeps adding for the
                            ' grand total.
                            col1 = col3
                            While col1 <= col2
                                total(col1) = 0
                                col1 = col1 + 1
                            End While
                            arr1 = 0
                            compcnt = 0
                            ' The company name gets its own yellow row above its parties.
                            myform.MSHFlexGrid1.Row = r
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            myform.MSHFlexGrid1.set_TextMatrix(r, 0, rs1.Fields("company").Value.ToString)
                            r = myform.MSHFlexGrid1.rows
                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                        End If
                        col1 = col3
                        rs2.Filter = ADODB.FilterGroupEnum.adFilterNone
                        ' Limits rs2 to the month rows of the current party and company. Its
                        ' record count is the number of months this party will fill.
                        rs2.Filter = "pcode=" & CompPartyFilterValue(rs1.Fields("pcode").Value) & " and compcode=" & CompPartyFilterValue(rs1.Fields("compcode").Value)
                        If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then
                            If Not rs2.EOF Then
                                If rs2.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(r, 0, rs1.Fields("pname").Value.ToString)

                                    myform.MSHFlexGrid1.set_TextMatrix(r, 1, rs1.Fields("city").Value.ToString)
                                    While Not rs2.EOF

                                        If col2 > 0 Then
                                            While col1 <= col2
                                                ' Finds the AMT column whose header equals the row's
                                                ' month label. Both come from uppercased 'MMM yyyy'
                                                ' text, so for example JAN 2024(AMT) matches. B.AMT
                                                ' always sits in the next column. A month missing
                                                ' from the headers places nothing.
                                                If LTrim(RTrim(myform.MSHFlexGrid1.get_TextMatrix(0, col1))) = LTrim(RTrim(rs1.Fields("mnth").Value & "(AMT)")) Then
                                                    myform.MSHFlexGrid1.set_TextMatrix(r, col1, Format(Val(rs1.Fields("sss").Value.ToString), "########0.00"))
                                                    ' Each value is rounded to two decimals before it is
                                                    ' added, so the totals equal the sum of the figures
                                                    ' shown.
                                                    total(col1) = total(col1) + Val(Format(Val(rs1.Fields("sss").Value.ToString), "########0.00"))
                                                    total2(col1) = total2(col1) + Val(Format(Val(rs1.Fields("sss").Value.ToString), "########0.00"))
                                                    ' arr5 keeps this row's AMT and B.AMT sums across
                                                    ' all of its months, for the row total columns.
                                                    arr5(r, 0) = arr5(r, 0) + Val(Format(Val(rs1.Fields("sss").Value.ToString), "########0.00"))
                                                    myform.MSHFlexGrid1.set_TextMatrix(r, col1 + 1, Format(Val(rs1.Fields("netsss").Value.ToString), "########0.00"))
                                                    total(col1 + 1) = total(col1 + 1) + Val(Format(Val(rs1.Fields("netsss").Value.ToString), "########0.00"))
                                                    total2(col1 + 1) = total2(col1 + 1) + Val(Format(Val(rs1.Fields("netsss").Value.ToString), "########0.00"))
                                                    arr5(r, 1) = arr5(r, 1) + Val(Format(Val(rs1.Fields("netsss").Value.ToString), "########0.00"))
                                                    ' Each grid row is recorded in arr6 only once, even
                                                    ' when several months land on it. rowcnt is the
                                                    ' number recorded.
                                                    If oldrowcnt <> r Then
                                                        arr6(rno, 0) = r
                                                        rno = rno + 1
                                                        rowcnt = rno
                                                    End If
                                                    oldrowcnt = r
                                                    Exit While
                                                End If
                                                col1 = col1 + 1
                                            End While
                                            col1 = col3
                                        End If

                                        If JK_Modprogress.JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0, "") Then
                                            MRV_ReleaseReport(saleconn, rs1, rs2)
                                            Exit Sub
                                        End If

                                        ' rs1 is moved forward once for each rs2 row, so the
                                        ' values placed come from rs1's current row. This only
                                        ' lines up while each pair's rows are consecutive in rs1
                                        ' and in the same order as in rs2.
                                        If Not rs1.EOF Then
                                            strs1 = rs1.Fields("company").Value
                                        End If

                                        If Not rs1.EOF Then
                                            rs1.MoveNext()
                                        End If
                                        rs2.MoveNext()
                                        ChkUsing = True
                                    End While
                                    r = myform.MSHFlexGrid1.rows
                                    myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                                End If
                            End If
                        End If
                        rs2.Filter = ADODB.FilterGroupEnum.adFilterNone
                        compcnt = compcnt + 1
                        ' When no months were placed, rs1 has not moved, so it is moved one row
                        ' here to keep the outer loop going.
                        If Not ChkUsing Then
                            If Not rs1.EOF Then
                                strs1 = rs1.Fields("company").Value
                            End If
                            If Not rs1.EOF Then
                                rs1.MoveNext()
                            End If
                        End If
                        ChkUsing = False
                    End While
                End If

            End If
        End If
        If JK_Modprogress.JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0, "") Then
            MRV_ReleaseReport(saleconn, rs1, rs2)
            Exit Sub
        End If
        ' Writes each recorded row's AMT and B.AMT totals into the two last columns. The r reached
        ' by the walk is saved first and then restored.
        rno = 0
        lastr = r
        While rno <= rowcnt - 1
            r = CLng(arr6(rno, 0))
            myform.MSHFlexGrid1.set_TextMatrix(r, col2 + 1, Format(Val(arr5(r, 0)), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(r, col2 + 2, Format(Val(arr5(r, 1)), "########0.00"))
            rno = rno + 1
        End While
        r = lastr
        ' The walk ends without a company change, so the last company's total row is written here,
        ' under the same rule of more than one party.
        If compcnt > 1 Then



            col1 = col3
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, "COMAPNY TOTAL:" & compcnt)

            arr1 = 0
            arr2 = 0
            Do While col1 <= col2 'col loop

                myform.MSHFlexGrid1.Row = r
                myform.MSHFlexGrid1.Col = col1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(r, col1, Format(total(col1), "########0.00"))

                If (col1 - col3) Mod 2 = 0 Then
                    arr1 = arr1 + Val(total(col1))
                Else
                    arr2 = arr2 + Val(total(col1))
                End If
                col1 = col1 + 1
            Loop


            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = col2 + 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(r, col2 + 1, Format(arr1, "########0.00"))

            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = col2 + 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(r, col2 + 2, Format(arr2, "########0.00"))
            r = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        End If
        If Not IsNothing(rs2) Then
            If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs2.Close()
            End If
            rs2 = Nothing
        End If

        arr1 = 0
        arr2 = 0

        ' The grand total row uses total2, which was never cleared between companies, and splits
        ' the AMT and B.AMT sums the same way as the company totals.
        r = myform.MSHFlexGrid1.rows
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        col1 = col3
        myform.MSHFlexGrid1.Row = r
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(r, 0, "GRAND TOTAL")

        Do While col1 <= col2 'col loop
            If JK_Modprogress.JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0, "") Then
                MRV_ReleaseReport(saleconn, rs1, rs2)
                Exit Sub
            End If
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = col1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(r, col1, Format(total2(col1), "########0.00"))

            If (col1 - col3) Mod 2 = 0 Then
                arr1 = arr1 + Val(total2(col1))
            Else
                arr2 = arr2 + Val(total2(col1))
            End If
            col1 = col1 + 1
        Loop

        myform.MSHFlexGrid1.Row = r
        myform.MSHFlexGrid1.Col = col2 + 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(r, col2 + 1, Format(arr1, "########0.00"))

        myform.MSHFlexGrid1.Row = r
        myform.MSHFlexGrid1.Col = col2 + 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(r, col2 + 2, Format(arr2, "########0.00"))
        r = myform.MSHFlexGrid1.rows
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

        Call JK_Modprogress.JK_CloseProgressbar()
        saleconn.Close()
        rs1 = Nothing
        rs2 = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Each of the three objects is closed only when it is not Nothing and is still open, so this
    ''' can run at any point of the report.
    ''' </summary>
    Private Sub MRV_ReleaseReport(ByVal conn As ADODB.Connection, ByVal rsa As ADODB.Recordset, ByVal rsb As ADODB.Recordset)
        Call JK_Modprogress.JK_CloseProgressbar()
        If rsa IsNot Nothing AndAlso rsa.State = ADODB.ObjectStateEnum.adStateOpen Then rsa.Close()
        If rsb IsNot Nothing AndAlso rsb.State = ADODB.ObjectStateEnum.adStateOpen Then rsb.Close()
        If conn IsNot Nothing AndAlso conn.State = ADODB.ObjectStateEnum.adStateOpen Then conn.Close()
    End Sub


End Class
