' Builds a month-by-month sales grid on the form's MSHFlexGrid1, grouped by company and then by
' party, from one ADODB query over sale lines. Column headings are laid out first from cdt1 to
' cdt2. The query sums quantity times rate per party, company and month, and its result is opened
' twice: rs drives the company breaks, and rs1, filtered to one party and company, walks that
' party's months while rs moves in step with it. Per-column company totals (paycol), grand totals
' (totamtcol) and per-row totals (pamount, indexed by grid row and listed in qty) build up during
' the walk and are written out at the end.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

    'Monthly Company Comparative Analysis

    Public Sub MRV_CompPartyWiseSaleReport_G100821(ByVal myform As Object, ByVal constring As Object, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Object, ByVal cdt2 As Object, ByVal P_Date1 As Object, ByVal c_code As Object, ByVal c_cmnth As Object, ByVal LoginOperator As Object, ByVal RptMenuPath As Object, ByVal RptLegend As Object)
        ' Errors do not stop the routine. Only the main query open below checks Err, so other
        ' failures just leave cells blank or values at their defaults.
        On Error Resume Next
        Dim i As Object
        Dim temstr As Object
        Dim m As Object
        Dim clsErrorlog As New clsPmsErrorLog
        Dim cnn As New ADODB.Connection
        Call cnn.Open(constring)
        Dim mcol As Long
        Dim mrec As Long
        Dim tptr1 As Long
        Dim ro As Integer
        Dim col As Integer
        Dim strtcol As Integer
        Dim stptr As Integer
        Dim ptr As Integer
        Dim rptr As Integer
        Dim mdate() As String
        Dim str As String
        Dim rateptr As Integer
        Dim qtyptr As Long
        Dim totalptr As Integer
        Dim totamount As Integer
        Dim frstcolheading As System.DateTime
        Dim colheading As System.DateTime
        Dim fstmnt As System.DateTime
        Dim enddate As System.DateTime
        Dim lastmnt As System.DateTime
        Dim Frstdy As System.DateTime
        Dim lastdy As System.DateTime
        Dim paycol As Object
        Dim totamtcol As Object
        Dim grnd As Double
        ' The first dimension of pamount is a grid row number, and qty lists the grid rows that
        ' received an amount; the second dimension of both is only ever 0.
        Dim pamount(,) As Double, qty(,) As Double
        Dim rowno As Object
        Dim cmp As Object
        Dim cmp1 As Object
        Dim gtot As Object
        Dim crecno As Object
        Dim mrecld As Long
        Dim bul1 As Boolean
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim strdate As String
        Dim Sales As Boolean
        Call JK_ShowProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", myform)
        col = 0
        stptr = 0
        ptr = 0
        totamount = 0
        ' cdt1 and cdt2 set the column range, while p_Dt1, p_Dt2, c_cmnth and c_code only restrict
        ' the query. The last two are spliced into IN lists, so they must arrive already quoted
        ' and comma-separated.
        fstmnt = cdt1
        enddate = cdt2

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Monthly Company Comparative Analysis ||"
        myform.Label3.Text = "Monthly Comparison [All Company] From : " & Format(cdt1, "dd/MM/yy") & "  To  " & Format(cdt2, "dd/MM/yy")
        frstcolheading = fstmnt
        lastmnt = enddate
        strtcol = 1
        ' Counts columns: one per pass from cdt1 to cdt2, plus the label column and the TOTAL
        ' column. Example: three passes take strtcol from 1 to 4, and the +1 below makes 5, so
        ' mdate(1) is the label, mdate(2..4) the months and mdate(5) TOTAL.
        Do While frstcolheading <= lastmnt
            strtcol = strtcol + 1
            Call ReturnDate(frstcolheading, Nothing, Nothing)
            frstcolheading = frstcolheading.AddMonths(CInt(Val(lastdy) - Val(Frstdy) + 1))
        Loop
        strtcol = strtcol + 1
        ReDim mdate(strtcol)

        mcol = 1
        mdate(mcol) = "COMPANY / PARTY"
        mcol = mcol + 1
        '======================================
        '   HEADING DATE PUT
        '======================================

        colheading = fstmnt
        ' stptr becomes 1, the first month column in the grid, because a grid column is its mdate
        ' index minus one.
        stptr = mcol - 1
        ptr = mcol - 1
        ' Month headings are upper-case 'MMM yyyy', the same form the query returns in mnth, so
        ' the text match below can find the column. totamount ends as the grid index of the last
        ' month; in the three-month example it is 3, and TOTAL sits at totamount + 1 = 4.
        Do While mcol < strtcol
            mdate(mcol) = UCase(Format(colheading, "MMM yyyy"))
            Call ReturnDate(colheading, Nothing, Nothing)
            colheading = colheading.AddMonths(CInt(Val(lastdy) - Val(Frstdy) + 1))
            totamount = mcol - 1
            mcol = mcol + 1
        Loop
        ReDim paycol(totamount - i + 1)
        ReDim totamtcol(totamount - i + 1)
        ' Sized by grid row, so pamount can hold totals for rows up to 100000.
        ReDim pamount(100000, 0)
        ReDim qty(100000, 0)
        mdate(mcol) = "TOTAL"
        mcol = mcol + 1
        ' Row 0 is the fixed heading row, and data starts at tptr1 = 2, which leaves row 1 blank.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(strtcol)

        myform.MSHFlexGrid1.fixedrows = 1
        ' mdate is 1-based while grid columns are 0-based, hence mrec - 1.
        For mrec = 1 To strtcol
            myform.MSHFlexGrid1.Set_TextMatrix(0, mrec - 1, mdate(mrec))
            myform.MSHFlexGrid1.Set_ColWidth(mrec - 1, 1500)
        Next mrec
        myform.MSHFlexGrid1.Set_ColWidth(0, 2500)
        myform.MSHFlexGrid1.Set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.Set_ColAlignmentFixed(0, 1)
        For mrec = 1 To strtcol - 1
            myform.MSHFlexGrid1.Set_ColAlignment(mrec, 7)
            myform.MSHFlexGrid1.Set_ColAlignmentfixed(mrec, 7)
            myform.MSHFlexGrid1.Set_ColWidth(mrec, 1300)
        Next

        myform.MSHFlexGrid1.Set_ColAlignmentFixed(strtcol - 1, 7)
        myform.Show()
        ro = 1
        If DateDiff("M", fstmnt, enddate) = 0 Then
            totalptr = 1
        End If

        ' Ordering by company name and then party name keeps each company's rows together, which
        ' the company-break test below needs. c_cmnth is matched against 'MMM yy', while the
        ' returned mnth is 'MMM yyyy'.
        str = "select sum(quantity*rate) as sss,party.pcode,party.pname,comp.pcode as compcode,comp.pname as [company],ucase(format(sale.invdate,'MMM yyyy')) as mnth from (((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join party as [comp] on product.company=comp.pcode where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and (format(sale.invdate,'MMM yy')) in (" & c_cmnth & ") and Product.company in (" & c_code & ") group  by party.pcode,party.pname,comp.pcode,comp.pname,ucase(format(sale.invdate,'MMM yyyy')) order by comp.pname,party.pname"
        rs = Nothing
        rs = New Recordset
        ' Clearing Err first makes the check below reflect only this open. On failure the message
        ' is shown and the connection and recordsets are released before leaving.
        Err.Clear()
        rs.Open(str, cnn, CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Call MRV_ReleaseReport(cnn, rs, rs1)
            Exit Sub
        End If
        rs1 = Nothing
        rs1 = New Recordset
        ' A second copy of the same result is opened so it can be filtered per party without
        ' moving rs.
        rs1.Open(str, cnn, CursorTypeEnum.adOpenStatic)
        cmp = ""
        temstr = ""
        tptr1 = 2
        qtyptr = 0

        If rs.State = 1 Then
            If rs.EOF = False Then
                If rs.RecordCount > 0 Then
                    Do While rs.EOF = False

                        ' When the progress call returns True, the report is abandoned after
                        ' releasing the connection and both recordsets. The same check recurs in
                        ' the inner loop and before the grand total.
                        If JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0) = True Then
                            Call MRV_ReleaseReport(cnn, rs, rs1)
                            Exit Sub
                        End If

                        cmp = rs.Fields("company").Value
                        ' temstr holds the previous row's company, so this branch runs on the
                        ' first row and at every company change.
                        If cmp <> temstr Then
                            ptr = stptr
                            ' col counts the party rows of the finished company, so a company with
                            ' a single party gets no total row. The label appends that count, and
                            ' grnd sums the month cells into the TOTAL column.
                            If col > 1 Then

                                myform.MSHFlexGrid1.Row = tptr1
                                myform.MSHFlexGrid1.Col = 0
                                myform.MSHFlexGrid1.CellFontBold = True

                                myform.MSHFlexGrid1.Set_TextMatrix(tptr1, 0, "COMAPNY TOTAL:" & col)


                                Do While ptr <= totamount
                                    myform.MSHFlexGrid1.Row = tptr1
                                    myform.MSHFlexGrid1.Col = ptr
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    myform.MSHFlexGrid1.Set_TextMatrix(tptr1, ptr, Format(Val(paycol(ptr)), "########0.00"))
                                    grnd = grnd + Val(paycol(ptr))
                                    ptr = ptr + 1
                                Loop
                                myform.MSHFlexGrid1.Row = tptr1
                                myform.MSHFlexGrid1.Col = totamount + 1
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.Set_TextMatrix(tptr1, totamount + 1, Format(grnd, "########0.00"))

                                tptr1 = myform.MSHFlexGrid1.rows
                                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            End If
                            ' paycol is cleared for the next company whether or not a total row
                            ' was written.
                            ptr = stptr
                            Do While ptr <= totamount
                                paycol(ptr) = 0
                                ptr = ptr + 1
                            Loop
                            grnd = 0
                            col = 0

                            ' The company name row is highlighted, and the next party row starts
                            ' one row below it.
                            myform.MSHFlexGrid1.Row = tptr1
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            myform.MSHFlexGrid1.Set_TextMatrix(tptr1, 0, rs.Fields("company").Value.ToString)
                            tptr1 = myform.MSHFlexGrid1.rows
                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                        End If
                        ptr = stptr
                        rs1.Filter = FilterGroupEnum.adFilterNone
                        ' Narrows rs1 to the current party and company; a null key becomes the
                        ' literal NULL through CompPartyFilterValue.
                        rs1.Filter = "pcode=" & CompPartyFilterValue(rs.Fields("pcode").Value) & " and compcode=" & CompPartyFilterValue(rs.Fields("compcode").Value)

                        If rs1.State = 1 Then
                            If rs1.EOF = False Then
                                If rs1.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.Set_TextMatrix(tptr1, 0, rs.Fields("pname").Value.ToString)
                                    ' Walks each month row of this party and company, advancing rs
                                    ' along with rs1 so both stay on the same record; this relies
                                    ' on those rows standing next to each other in rs. Example: a
                                    ' party with sales in two months gives two rs1 rows, rs moves
                                    ' twice, and both amounts land on grid row tptr1.
                                    Do While rs1.EOF = False
                                        If totamount > 0 Then
                                            ' Scans the month headings from stptr for the one
                                            ' equal to mnth. With no match, nothing is written or
                                            ' added for this record.
                                            Do While ptr <= totamount
                                                If LTrim(RTrim(myform.MSHFlexGrid1.get_TextMatrix(0, ptr))) = LTrim(RTrim(rs.Fields("mnth").Value)) Then
                                                    myform.MSHFlexGrid1.Set_TextMatrix(tptr1, ptr, Format(Val(rs.Fields("sss").Value.ToString), "########0.00"))
                                                    ' The amount is rounded to two decimals through
                                                    ' Format before it is added to the company, grand
                                                    ' and row totals, so the totals agree with the
                                                    ' displayed cells.
                                                    paycol(ptr) = paycol(ptr) + Val(Format(Val(rs.Fields("sss").Value.ToString), "########0.00"))
                                                    totamtcol(ptr) = totamtcol(ptr) + Val(Format(Val(rs.Fields("sss").Value.ToString), "########0.00"))
                                                    pamount(tptr1, 0) = pamount(tptr1, 0) + Val(Format(Val(rs.Fields("sss").Value.ToString), "########0.00"))

                                                    ' crecno remembers the last row recorded, so each
                                                    ' grid row enters qty once even when several months
                                                    ' land on it; mrecld keeps the count.
                                                    If crecno <> tptr1 Then
                                                        qty(qtyptr, 0) = tptr1
                                                        qtyptr = qtyptr + 1
                                                        mrecld = qtyptr
                                                    End If
                                                    crecno = tptr1
                                                    Exit Do
                                                End If
                                                ptr = ptr + 1
                                            Loop
                                            ptr = stptr
                                        End If


                                        If JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0) = True Then
                                            Call MRV_ReleaseReport(cnn, rs, rs1)
                                            Exit Sub
                                        End If
                                        If rs.EOF = False Then
                                            temstr = rs.Fields("company").Value
                                        End If
                                        If rs.EOF = False Then
                                            rs.MoveNext()
                                        End If
                                        rs1.MoveNext()
                                        ' bul1 tells the outer loop that rs has already been
                                        ' advanced here and must not be moved again.
                                        bul1 = True
                                    Loop

                                    tptr1 = myform.MSHFlexGrid1.rows
                                    myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                                End If
                            End If
                        End If

                        rs1.Filter = FilterGroupEnum.adFilterNone
                        col = col + 1
                        ' When the filter found no rows, rs is advanced here instead, so the outer
                        ' loop still moves forward.
                        If bul1 = False Then

                            If rs.EOF = False Then
                                temstr = rs.Fields("company").Value
                            End If
                            If rs.EOF = False Then
                                rs.MoveNext()
                            End If
                        End If
                        bul1 = False
                    Loop

                End If
            End If
        End If
        If JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0) = True Then
            Call MRV_ReleaseReport(cnn, rs, rs1)
            Exit Sub
        End If

        ' Writes each recorded row's month sum from pamount into the TOTAL column.
        qtyptr = 0
        Do While qtyptr <= mrecld - 1
            mrec = qty(qtyptr, 0)
            myform.MSHFlexGrid1.Set_TextMatrix(mrec, totamount + 1, Format(Val(pamount(mrec, 0)), "########0.00"))
            qtyptr = qtyptr + 1
        Loop
        ' Writes the last company's total, since no later company change will trigger it.
        If col > 1 Then

            ptr = stptr
            myform.MSHFlexGrid1.Row = tptr1
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Set_TextMatrix(tptr1, 0, "COMAPNY TOTAL:" & col)

            Do While ptr <= totamount
                myform.MSHFlexGrid1.Row = tptr1
                myform.MSHFlexGrid1.Col = ptr
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Set_TextMatrix(tptr1, ptr, Format(paycol(ptr), "########0.00"))
                grnd = grnd + Val(paycol(ptr))
                ptr = ptr + 1
            Loop
            myform.MSHFlexGrid1.Row = tptr1
            myform.MSHFlexGrid1.Col = totamount + 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Set_TextMatrix(tptr1, totamount + 1, Format(grnd, "########0.00"))
            tptr1 = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        End If

        ' rs1 is closed here because only the grid is read from now on.
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then
                rs1.Close()
            End If
            rs1 = Nothing
        End If
        grnd = 0

        ' The grand total row uses totamtcol, which is never reset between companies, and sums it
        ' across the months into the TOTAL column.
        tptr1 = myform.MSHFlexGrid1.rows
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        ptr = stptr
        myform.MSHFlexGrid1.Row = tptr1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Set_TextMatrix(tptr1, 0, "GRAND TOTAL")
        Do While ptr <= totamount
            If JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0) = True Then
                Call MRV_ReleaseReport(cnn, rs, rs1)
                Exit Sub
            End If
            myform.MSHFlexGrid1.Row = tptr1
            myform.MSHFlexGrid1.Col = ptr
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.Set_TextMatrix(tptr1, ptr, Format(totamtcol(ptr), "########0.00"))
            grnd = grnd + Val(totamtcol(ptr))
            ptr = ptr + 1
        Loop

        myform.MSHFlexGrid1.Row = tptr1
        myform.MSHFlexGrid1.Col = totamount + 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Set_TextMatrix(tptr1, totamount + 1, Format(grnd, "########0.00"))
        tptr1 = myform.MSHFlexGrid1.rows
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

        Call JK_CloseProgressbar()
        ' Logs the form caption and the first 200 characters of the heading text for
        ' LoginOperator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cnn.Close()
        rs = Nothing
        rs1 = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns a field value into text for an ADO Filter expression. Nothing or DBNull become the
    ''' literal NULL; anything else is converted with CStr and used unquoted.
    ''' </summary>
    Private Function CompPartyFilterValue(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
        Return CStr(v)
    End Function
End Class
