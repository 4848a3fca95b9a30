' Builds a monthly comparison grid on the passed form, with one row per company account
' (accounttype 2) whose code is in c_code, and an amount and billed-amount column pair for each
' month from cdt1 to cdt2. Months can be limited by c_cmnth. The sub counts the companies to size
' its row and accumulator arrays, then walks the months once to build the headers. It then walks
' them again, rewinding the company recordset for each month and running one sale query per
' company. Per-company sums go into sold_amt and bill_amt, indexed by grid row, and fill the two
' total columns at the end. ToCompanyCodeList turns the raw codes into the numeric list used in
' both company queries.
Partial Public Class EvneVex
    Public Sub CompProductWiseSaleReportCompany_All(ByVal myform As Object, ByVal constring As Object, _
ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Object, ByVal cdt2 As Object, _
ByVal P_Date1 As Object, ByVal c_code As Object, ByVal LoginOperator As Object, _
ByVal RptMenuPath As Object, ByVal RptLegend As Object, ByVal rlessdiswsamt As Object, Optional ByVal c_cmnth As String = "")

        ' Any failing statement is skipped and the next one runs, so a failed open or query leaves
        ' later values unset rather than stopping the report.
        On Error Resume Next

        Dim myErrorLog As New clsPmsErrorLog

        Dim tcon As New ADODB.Connection
        tcon.Open(constring)

        Dim m, i, cnt4, cc As Integer
        Dim tArray() As String
        Dim n_str1, n_str As String

        Dim cnt1, pos3, pos4, j, cnt2 As Integer
        Dim cd1, cd2 As Date
        Dim tcd1, tcd2 As Date
        Dim cd3, cd4 As Date

        Dim sold_amt, bill_amt As Object

        Dim amt_total As Double
        Dim bill_amt_total As Double
        Dim oversold_amt, overbill_amt As Double

        Dim n_rs1 As New ADODB.Recordset
        Dim n_rs2 As New ADODB.Recordset


        m = 1

        ' Only numeric codes reach the SQL text, for example an input of "'12', 7, x" becomes
        ' "12,7".
        Dim codeList As String = ToCompanyCodeList(c_code)

        ' The company count sizes the accumulator arrays and the grid rows before the full company
        ' recordset is opened.
        n_str = "select count(*) as aa from party where accounttype=2 and pcode in (" & codeList & ")"
        n_rs2 = Nothing
        n_rs2 = New ADODB.Recordset
        n_rs2.Open(n_str, tcon, ADODB.CursorTypeEnum.adOpenStatic)
        cc = n_rs2.Fields("aa").Value
        If Not IsNothing(n_rs2) Then
            If n_rs2.State = 1 Then n_rs2.Close()
            n_rs2 = Nothing
        End If

        ' Indices 1 to the company count match grid rows 1 onward, and index 0 is unused.
        ReDim sold_amt(cc)

        ReDim bill_amt(cc)

        Call JK_Modprogress.JK_ShowProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", myform, 0, 0)

        ' Rows are the header, one per company, a blank row and the totals row, plus one spare;
        ' for 5 companies that is 9 rows, with the totals on row 7.
        cc = cc + 4

        n_str = "select party.* from party where accounttype=2 and pcode in (" & codeList & ")"
        n_rs2 = Nothing
        n_rs2 = New ADODB.Recordset
        n_rs2.Open(n_str, tcon, ADODB.CursorTypeEnum.adOpenStatic)

        tcd1 = CDate(cdt1)
        tcd2 = CDate(cdt2)


        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Monthly Company Comparative Analysis ||"

        myform.Label3.Text = "Monthly Comparison With AMT And BILL AMT  [All Company] " & _
        "From : " & Format(cdt1, "dd/MM/yy") & "  To  " & Format(cdt2, "dd/MM/yy")


        cd1 = tcd1
        cd2 = tcd2

        ' Column count starts at 1 for the name column and grows by 2 per selected month; with 3
        ' selected months it becomes 7, and the two total columns make 9.
        cnt1 = 1
        Do Until cd1 > cd2
            ' A month is kept when no filter is given or when c_cmnth contains its quoted
            ' upper-case three-letter month and two-digit year token.
            If c_cmnth = "" Or InStr(1, UCase(c_cmnth), "'" & UCase(Format(cd1, "MMM yy")) & "'", CompareMethod.Text) > 0 Then
                cnt1 = cnt1 + 2
            End If
            ReturnDate(cd1, Nothing, Nothing)
            ' cd3 and cd4 have not been assigned yet, so the difference is 0 and each step is
            ' exactly one month.
            cd1 = cd1.AddMonths(CInt(Val(cd4) - Val(cd3) + 1))
        Loop

        cnt1 = cnt1 + 2

        ReDim tArray(cnt1)

        ' tArray is 1-based, so header text for grid column k sits in tArray(k + 1).
        i = 1
        tArray(i) = "COMPANY NAME"
        i = i + 1
        cd1 = tcd1
        Do Until cd1 > cd2
            If c_cmnth = "" Or InStr(1, UCase(c_cmnth), "'" & UCase(Format(cd1, "MMM yy")) & "'", CompareMethod.Text) > 0 Then
                tArray(i) = UCase(Format(cd1, "MMM yyyy")) & "(AMT)"
                i = i + 1
                tArray(i) = UCase(Format(cd1, "MMM yyyy")) & "(B.AMT)"
                i = i + 1
            End If
            ReturnDate(cd1, Nothing, Nothing)
            cd1 = cd1.AddMonths(CInt(Val(cd4) - Val(cd3) + 1))
        Loop
        tArray(i) = "TOTAL(AMT)"
        i = i + 1
        tArray(i) = "TOTAL(B.AMT)"
        i = i + 1

        myform.MSHFlexGrid1.Rows = cc
        myform.MSHFlexGrid1.set_Cols(cnt1)

        myform.MSHFlexGrid1.fixedrows = 1
        For j = 1 To cnt1
            myform.MSHFlexGrid1.set_TextMatrix(0, j - 1, tArray(j))
            ' Each column is at least 1300 wide or 120 per header character plus 300, for example
            ' 16 characters gives 2220.
            cnt2 = Math.Max(1300, Len(tArray(j)) * 120 + 300)
            myform.MSHFlexGrid1.set_ColWidth(j - 1, cnt2)
        Next

        ' The name column is then widened to at least 2500 regardless of the loop above.
        myform.MSHFlexGrid1.set_ColWidth(0, Math.Max(2500, Len(tArray(1)) * 120 + 300))
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        ' Column 0 keeps alignment 1 (left-centre) while every amount column uses 7
        ' (right-centre).
        For j = 1 To cnt1 - 1
            myform.MSHFlexGrid1.set_ColAlignment(j, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
        Next
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt1 - 1, 7)

        myform.Show()

        ' cnt4 is the grid column of the current month's amount, and the bill amount goes in cnt4
        ' + 1.
        cnt4 = 1
        ' pos4 is set only when the range is not reversed, and it makes company names be written
        ' on every processed month.
        If DateDiff("M", tcd1, tcd2) >= 0 Then
            pos4 = 1
        End If

        Do Until tcd1 > tcd2
            ' Unselected months are skipped without queries, advancing by the length of the period
            ' returned for that date.
            If c_cmnth <> "" And InStr(1, UCase(c_cmnth), "'" & UCase(Format(tcd1, "MMM yy")) & "'", CompareMethod.Text) = 0 Then
                ReturnDate(tcd1, cd3, cd4)
                tcd1 = tcd1.AddMonths(CInt(DateDiff(DateInterval.Month, cd3, cd4) + 1))
            Else
                If JK_Modprogress.JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0) = True Then
                    GoTo CleanUp
                End If

                ' cd3 and cd4 become the bounds of the period containing tcd1, and every company
                ' query for this month uses them through cdt1 and cdt2.
                ReturnDate(tcd1, cd3, cd4)
                cdt1 = cd3
                cdt2 = cd4

                ' Each month rescans the same company list from the start, so row j refers to the
                ' same company every time; with no companies the report ends with headers only.
                If n_rs2.RecordCount > 0 Then
                    n_rs2.MoveFirst()
                Else
                    GoTo CleanUp
                End If

                oversold_amt = 0
                overbill_amt = 0
                amt_total = 0


                j = 1

                ' j counts company rows from 1, so after the loop it is one past the last company
                ' row.
                While Not n_rs2.EOF

                    pos3 = n_rs2.Fields("pcode").Value


                    ' Without the option, sss is gross quantity times rate; netsss subtracts
                    ' discount and adds tax, with null tax counted as 0. The dates are written as
                    ' month-first # literals so the text is read the same way under any locale
                    ' setting.
                    n_str = "select sum(quantity*rate) as sss, sum((quantity*rate)-discount+iif(isnull(tax),0,tax)) as netsss " & _
                           "from  saledetail where (invno in (select sale.invno from  sale where ((invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# ))) and pno1 in " & _
                           "(select pno1 from product where company=" & LTrim(RTrim(Str(pos3))) & "))"

                    'to get discount Excluding tax option working
                    If rlessdiswsamt = 1 Then
                        ' Here sss is also net of discount, so the only difference between the two
                        ' columns is the tax.
                        n_str = "select sum(quantity*rate-discount) as sss, sum((quantity*rate)-discount+iif(isnull(tax),0,tax)) as netsss " & _
                              "from  saledetail where (invno in (select sale.invno from  sale where ((invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# ))) and pno1 in " & _
                              "(select pno1 from product where company=" & LTrim(RTrim(Str(pos3))) & "))"
                    End If


                    n_rs1 = Nothing
                    n_rs1 = New ADODB.Recordset
                    n_rs1.Open(n_str, tcon, ADODB.CursorTypeEnum.adOpenStatic)

                    If pos4 = 1 Then
                        n_str1 = ""
                        n_str1 = n_str1 + n_rs2.Fields("pname").Value
                        myform.MSHFlexGrid1.set_TextMatrix(j, 0, n_str1)
                    End If

                    ' A null sum, meaning no matching sales, and a zero or negative sum both show
                    ' 0.00 and add nothing to the totals.
                    If Not IsDBNull(n_rs1.Fields("SSS").Value) Then
                        If n_rs1.Fields("SSS").Value > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(j, cnt4, Format(Val(n_rs1.Fields("SSS").Value), "########0.00"))
                            oversold_amt = Val(oversold_amt) + n_rs1.Fields("SSS").Value
                            sold_amt(j) = Val(sold_amt(j)) + n_rs1.Fields("SSS").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(j, cnt4, Format(Val(0), "########0.00"))
                        End If
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(j, cnt4, Format(Val(0), "########0.00"))
                    End If

                    If Not IsDBNull(n_rs1.Fields("netsss").Value) Then
                        If n_rs1.Fields("netsss").Value > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(j, cnt4 + 1, Format(Val(n_rs1.Fields("netsss").Value), "########0.00"))
                            overbill_amt = Val(overbill_amt) + n_rs1.Fields("netsss").Value
                            bill_amt(j) = Val(bill_amt(j)) + n_rs1.Fields("netsss").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(j, cnt4 + 1, Format(Val(0), "########0.00"))
                        End If
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(j, cnt4 + 1, Format(Val(0), "########0.00"))
                    End If

                    ' Each company's result set is closed before the next one is opened, so only
                    ' one is open on the connection at a time.
                    If Not IsNothing(n_rs1) Then
                        If n_rs1.State = 1 Then n_rs1.Close()
                        n_rs1 = Nothing
                    End If


                    j = j + 1
                    n_rs2.MoveNext()

                End While 'n_rs2

                If JK_Modprogress.JK_ReSetProgressbar("Monthly Company Comparative Analysis... ", "Preparing...Plz Wait...", 0, 0) = True Then
                    GoTo CleanUp
                End If

                ' Month totals go two rows below the last company (row j + 1), leaving row j
                ' blank, and are highlighted in yellow.
                myform.MSHFlexGrid1.set_TextMatrix(j + 1, cnt4, Format(Val(oversold_amt), "########0.00"))

                myform.MSHFlexGrid1.Row = j + 1
                myform.MSHFlexGrid1.Col = cnt4
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.set_TextMatrix(j + 1, cnt4 + 1, Format(Val(overbill_amt), "########0.00"))

                myform.MSHFlexGrid1.Row = j + 1
                myform.MSHFlexGrid1.Col = cnt4 + 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                ' The next selected month writes two columns further right, and the date advances
                ' by one period length.
                cnt4 = cnt4 + 2
                tcd1 = tcd1.AddMonths(CInt(DateDiff(DateInterval.Month, cd3, cd4) + 1))
            End If
        Loop


        oversold_amt = 0
        bill_amt_total = 0
        i = 1

        ' Company totals fill the last two columns, cnt1 - 2 and cnt1 - 1, and are summed again
        ' for the grand total.
        Do While i < j
            myform.MSHFlexGrid1.set_TextMatrix(i, cnt1 - 2, Format(Val(sold_amt(i)), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, cnt1 - 1, Format(Val(bill_amt(i)), "########0.00"))

            oversold_amt = sold_amt(i) + oversold_amt
            bill_amt_total = bill_amt(i) + bill_amt_total

            i = i + 1
        Loop


        If Not IsNothing(n_rs2) Then
            If n_rs2.State = 1 Then n_rs2.Close()
            n_rs2 = Nothing
        End If


        myform.MSHFlexGrid1.FixedRows = 1
        ' i ends equal to j, so the grand total shares row j + 1 with the month totals and
        ' completes that row's last two columns.
        myform.MSHFlexGrid1.set_TextMatrix(i + 1, 0, "GRAND TOTAL : ")


        myform.MSHFlexGrid1.Row = i + 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(i + 1, cnt1 - 2, Format(Val(oversold_amt), "########0.00"))

        myform.MSHFlexGrid1.Row = i + 1
        myform.MSHFlexGrid1.Col = cnt1 - 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(i + 1, cnt1 - 1, Format(Val(bill_amt_total), "########0.00"))

        myform.MSHFlexGrid1.Row = i + 1
        myform.MSHFlexGrid1.Col = cnt1 - 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


' Cancelling from the progress bar or having no companies jumps here, skipping the total columns
' but still closing the recordset, the progress bar and the connection.
CleanUp:
        If Not IsNothing(n_rs2) Then
            If n_rs2.State = 1 Then n_rs2.Close()
        End If

        Call JK_Modprogress.JK_CloseProgressbar()

        tcon.Close()

        n_rs1 = Nothing
        n_rs2 = Nothing

        GC.Collect()


    End Sub

    ''' <summary>
    ''' Splits on commas, trims spaces and single quotes from each token, and keeps only whole
    ''' numbers with an optional leading sign, written back in invariant-culture digits.
    ''' </summary>
    Private Function ToCompanyCodeList(ByVal codes As Object) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        ' A null input converts to an empty string, which yields one empty token that fails
        ' parsing.
        For Each token As String In Convert.ToString(codes).Split(","c)
            Dim value As Long
            If Long.TryParse(token.Trim().Trim("'"c).Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, value) Then
                parts.Add(value.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        ' If no token parses, the result is an empty string.
        Return String.Join(",", parts.ToArray())
    End Function

End Class
