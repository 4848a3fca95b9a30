' Builds an on-screen cross-tab of net sale or transfer-out amounts. Each column is one company,
' and each row is a party grouped under its headquarters (district). The method first composes
' Access-style SQL with dates between # marks, picking sales, transfer-outs or both according to
' P_RTYPE. It then opens a distinct-company query to create one grid column per company, storing
' the company code in ColData, plus a final TOTAL column. Next it walks the amount query in
' district, party, company order, adding each amount into the matching cell and into the
' partytotal and hqrtotal arrays, which feed the headquarters subtotal rows and the grand total
' row. A progress bar is shown first and polled on every record, and a True result from
' JK_ReSetProgressbar makes the routine return early.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
	
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are pasted into the SQL text, so they must already be in a date form the
    ''' database accepts; the MAIN routine passes MM/dd/yyyy. cdt1 and cdt2 only feed the caption.
    ''' P_TCOMP and P_THQR are comma-separated code lists placed inside IN (...). When P_THQR is
    ''' blank, no headquarters filter is applied.
    ''' </summary>
    Public Sub SK_SaleReportCompHqrPartySuMMary(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOMP As String, ByVal P_THQR As String, ByVal P_RTYPE As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Errors are skipped rather than raised, so the Err check after the first query open is
        ' the only point where a failure is reported to the user.
        On Error Resume Next
        Dim erlog As New clsPmsErrorLog
        Dim I As Object
        Dim p_con As New ADODB.Connection
        p_con.Open(constring)
        Dim p_rs1, p_rs2, p_rs3, p_rs4, p_rs5, p_rs12, p_rs6, p_rs13, compare1, temp1, compare2, P_SqlStr1, temp2, temp3 As String
        Dim p_rs As New ADODB.Recordset
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| HQtr Wise Party [Summary] Company Sale Report ||"
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "HQtr Party Wise Sale Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "HQtr Party Wise Sale Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        End If
        ' LetterFormat 0 shows the form; any other value keeps it hidden while the grid is still
        ' filled.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        JK_ShowProgressbar("HQtr Wise Party [Summary] Company Sale", "Preparing...", myform, 0, 0, "")
        ' This first poll happens before any query runs, so a True result leaves with only the
        ' connection to close.
        If JK_ReSetProgressbar("HQtr Wise Party [Summary] Company Sale", "Preparing...", 0, 0, "", -1) = True Then
            p_con.Close()
            Exit Sub
        End If

        p_rs1 = "" : p_rs2 = "" : p_rs3 = "" : p_rs4 = "" : p_rs5 = "" : p_rs12 = "" : p_rs6 = ""
        compare1 = "" : p_rs13 = "" : temp1 = "" : compare2 = "" : P_SqlStr1 = "" : temp2 = "" : temp3 = ""
        Dim rowcount As Integer = 0
        Dim rownumber As Integer = 0
        Dim sumrow As Integer = 0
        Dim crow As Integer = 0
        Dim ccol As Integer = 0
        Dim colcount As Integer = 0
        Dim total As Double = 0
        Dim amt As Double = 0
        Dim col_no As Double = 0
        Dim grandtotal As Double = 0
        Dim blankcolumn As Long
        Dim temp4 As String
        Dim partytotal(), hqrtotal() As Double
        ' With a headquarters list, inner joins plus the district filter are used. Without one,
        ' left joins drop the district filter, so a party with no district can still appear; its
        ' null district name is later shown as "BLANK HQR".
        If LTrim(RTrim(P_THQR)) <> "" Then
            ' Each detail line contributes Quantity times rate minus discount. For example, 10 at
            ' 5 with a discount of 2 adds 48 to the group for that company, district and party.
            p_rs1 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party ,Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.discount) As Amount From ((((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) INNER JOIN district On Party_1.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ") And district.districtnO In (" & P_THQR & ") And val(Product.Pno1) = '0' Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"
            p_rs2 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party ,Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.discount) As Amount From ((((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) INNER JOIN district On Party_1.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ") And district.districtnO In (" & P_THQR & ") Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"
            p_rs3 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party,Sum(Transferoutdetail.Quantity * Transferoutdetail.rate - Transferoutdetail.discount) As Amount From ((((Transferout INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) INNER JOIN district On Party_1.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ") And district.districtnO In (" & P_THQR & ") Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"
            p_rs4 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) INNER JOIN district On Party_1.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ") And district.districtnO In (" & P_THQR & ") And Val(Product.Pno1) = '0'"
            p_rs5 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) INNER JOIN district On Party_1.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ") And district.districtnO In (" & P_THQR & ")"
            p_rs12 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Transferout INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) INNER JOIN district On Party_1.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ") And district.districtnO In (" & P_THQR & ")"
        Else
            p_rs1 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party ,Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ") And val(Product.Pno1) = '0' Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"
            p_rs2 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party ,Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ") Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"
            p_rs3 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party,Sum(Transferoutdetail.Quantity * Transferoutdetail.rate - Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ") Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"
            p_rs4 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Val(Product.Pno1) = '0'"
            p_rs5 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ")"
            p_rs12 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ")"
        End If
        ' The amount query is ordered by district, then party, then company, because the fill loop
        ' detects a new headquarters or a new party only by comparing each row with the previous
        ' one. UNION also drops rows that are exact duplicates. For a P_RTYPE other than 1, 2 or
        ' 3, both strings stay empty and the open below fails.
        If P_RTYPE = 1 Then
            p_rs6 = p_rs1 & " UNION " & p_rs2 & " Order By district,Party,Company"
            p_rs13 = p_rs4 & " UNION " & p_rs5 & " Order By Party"
        ElseIf P_RTYPE = 2 Then
            p_rs6 = p_rs1 & " UNION " & p_rs3 & " Order By district,Party,Company"
            p_rs13 = p_rs4 & " UNION " & p_rs12 & " Order By Party"
        ElseIf P_RTYPE = 3 Then
            p_rs6 = p_rs1 & " UNION " & p_rs2 & " UNION " & p_rs3 & " Order By district,Party,Company"
            p_rs13 = p_rs4 & " UNION " & p_rs5 & " UNION " & p_rs12 & " Order By Party"
        End If
        p_rs = Nothing
        p_rs = New ADODB.Recordset
        ' Clearing Err first means only a failure of this open can trigger the message and early
        ' exit.
        Err.Clear()
        p_rs.Open(p_rs13, p_con, ADODB.CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            JK_CloseProgressbar()
            If p_con.State = 1 Then p_con.Close()
            Exit Sub
        End If

        ' The grid is reset to a single fixed header row. Column 0 holds headquarters and party
        ' names.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        ' Each distinct company becomes one column in the query's Party order. ColData keeps its
        ' Pcode so that amounts can be matched to the column later. Here rowcount counts the
        ' company columns.
        Do Until p_rs.EOF = True
            ccol = myform.MSHFlexGrid1.get_Cols
            myform.MSHFlexGrid1.set_Cols(ccol + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, ccol, p_rs.Fields("Party").Value)
            myform.MSHFlexGrid1.set_ColData(ccol, p_rs.Fields("Pcode").Value)
            myform.MSHFlexGrid1.set_ColWidth(ccol, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(ccol, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(ccol, 7)
            rowcount = rowcount + 1
            p_rs.MoveNext()
        Loop
        ' This adds a blank row under the header; crow is left at 1, which the first headquarters
        ' block relies on.
        crow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = crow + 1
        If IsNothing(p_rs) = False Then
            If p_rs.State = 1 Then p_rs.Close()
            p_rs = Nothing
        End If
        ccol = myform.MSHFlexGrid1.get_Cols
        myform.MSHFlexGrid1.set_Cols(ccol + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, ccol, "TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(ccol, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ccol, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccol, 7)
        ' The arrays are sized to rowcount, giving indexes 0 to rowcount, and company column c
        ' uses index c - 1. For example, 3 companies make rowcount 4, so columns 1 to 3 use
        ' indexes 0 to 2.
        If rowcount > 0 Then
            rowcount = rowcount + 1
        End If
        ReDim partytotal(rowcount)
        ReDim hqrtotal(rowcount)
        p_rs = Nothing
        p_rs = New ADODB.Recordset
        ' With a static cursor, RecordCount is the full row count, so an empty result skips the
        ' whole fill loop and leaves only the header and the TOTAL column.
        p_rs.Open(p_rs6, p_con, ADODB.CursorTypeEnum.adOpenStatic)
        colcount = p_rs.RecordCount
        blankcolumn = p_rs.RecordCount
        If colcount > 0 Then
            Do Until p_rs.EOF = True
                ' The progress bar is polled on every record. A True result closes the recordset
                ' and the connection before returning.
                If JK_ReSetProgressbar("HQtr Wise Party [Summary] Company Sale", "Preparing...", 0, 0, "", -1) = True Then
                    If p_rs.State = 1 Then p_rs.Close()
                    p_con.Close()
                    Exit Sub
                End If
                ' A null or empty district is grouped under the label "BLANK HQR". The same rule
                ' sets compare1 below, so the two values stay comparable.
                If Not IsDBNull(p_rs.Fields("district").Value) AndAlso p_rs.Fields("district").Value <> "" Then
                    temp1 = p_rs.Fields("district").Value
                Else
                    temp1 = "BLANK HQR"
                End If
                ' On the first record compare1 is still empty, so a headquarters heading is always
                ' written first.
                If temp1 <> compare1 Then
                    ' rownumber counts the party rows in the headquarters just finished. Its
                    ' subtotal row is written only when it had more than one party, since a single
                    ' party row already shows the same figures.
                    If rownumber > 1 Then
                        crow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = crow + 1
                        myform.MSHFlexGrid1.row = crow
                        myform.MSHFlexGrid1.col = 0
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(crow, 0, "HQtr TOTAL : ")
                        total = 0
                        ' Columns 1 to Cols - 2 are the company columns, and the last column is
                        ' TOTAL. Each cell takes partytotal at index column - 1, and the row total
                        ' is summed from the formatted cell text.
                        For I = 1 To myform.MSHFlexGrid1.get_Cols - 2
                            myform.MSHFlexGrid1.row = crow
                            myform.MSHFlexGrid1.col = I
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(crow, I, VB.Format(Val(partytotal(I - 1)), "########0.00"))
                            total = Val(total) + Val(myform.MSHFlexGrid1.get_TextMatrix(crow, I))
                        Next I
                        col_no = myform.MSHFlexGrid1.get_Cols - 1
                        myform.MSHFlexGrid1.row = crow
                        myform.MSHFlexGrid1.col = col_no
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(crow, col_no, VB.Format(Val(total), "########0.00"))
                    End If
                    ' For the first group rownumber is 0, so crow is still 1 from the header step.
                    ' Rows stays 2, and the heading lands in row 2, leaving row 1 blank. Later
                    ' groups take crow from Rows, which leaves one blank separator row before the
                    ' yellow heading.
                    If rownumber > 0 Then
                        crow = myform.MSHFlexGrid1.Rows
                    End If
                    myform.MSHFlexGrid1.Rows = crow + 1
                    crow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = crow + 1
                    myform.MSHFlexGrid1.set_TextMatrix(crow, 0, temp1)
                    ' sumrow counts headquarters groups and decides whether the grand total row is
                    ' written.
                    sumrow = sumrow + 1
                    myform.MSHFlexGrid1.Row = crow
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    ' Clearing compare2 forces a new party row even when the new headquarters
                    ' starts with the same party name as the last row. partytotal is zeroed per
                    ' group, while hqrtotal keeps accumulating for the grand total.
                    rownumber = 0
                    temp2 = ""
                    compare2 = ""
                    For I = LBound(partytotal) To UBound(partytotal)
                        partytotal(I) = 0
                    Next I
                End If
                If Not IsDBNull(p_rs.Fields("district").Value) AndAlso p_rs.Fields("district").Value <> "" Then
                    compare1 = p_rs.Fields("district").Value
                Else
                    compare1 = "BLANK HQR"
                End If
                temp2 = p_rs.Fields("Party").Value
                ' A new party row is started only when the party name changes. Its cells are
                ' pre-filled with "0.00" so that the additions below always start from a number.
                If temp2 <> compare2 Then
                    crow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = crow + 1
                    myform.MSHFlexGrid1.set_TextMatrix(crow, 0, p_rs.Fields("Party").Value)
                    rownumber = rownumber + 1
                    For I = 1 To myform.MSHFlexGrid1.get_Cols - 1
                        myform.MSHFlexGrid1.set_TextMatrix(crow, I, "0.00")
                    Next I
                End If
                compare2 = p_rs.Fields("Party").Value
                temp3 = p_rs.Fields("Compno").Value
                ' Concatenating "" lets Val handle a null Amount. Null, zero and negative amounts
                ' all count as 0.
                If Val(p_rs.Fields("Amount").Value & "") > 0 Then
                    amt = p_rs.Fields("Amount").Value
                Else
                    amt = 0
                End If
                ' The company column is found by matching ColData to Val of the company code. If
                ' no column matches, col_no keeps the value left from the previous record.
                For I = 1 To myform.MSHFlexGrid1.get_Cols - 1
                    If myform.MSHFlexGrid1.get_ColData(I) = Val(temp3) Then
                        col_no = I
                        Exit For
                    End If
                Next I
                ' The cell is added to and then reformatted with two decimals and no separators.
                ' For example, "12.50" plus 7.5 becomes 20, which is written as "20.00".
                myform.MSHFlexGrid1.set_TextMatrix(crow, col_no, Val(myform.MSHFlexGrid1.get_TextMatrix(crow, col_no)) + Val(amt))
                myform.MSHFlexGrid1.set_TextMatrix(crow, col_no, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(crow, col_no)), "########0.00"))
                ' The same amount goes into the headquarters subtotal and the grand total
                ' accumulators, at index col_no - 1.
                partytotal(col_no - 1) = Val(partytotal(col_no - 1)) + Val(amt)
                hqrtotal(col_no - 1) = Val(hqrtotal(col_no - 1)) + Val(amt)
                ' The party row's TOTAL cell is updated the same way, so it always equals the sum
                ' of that row's company cells.
                col_no = myform.MSHFlexGrid1.get_Cols - 1
                myform.MSHFlexGrid1.set_TextMatrix(crow, col_no, Val(myform.MSHFlexGrid1.get_TextMatrix(crow, col_no)) + Val(amt))
                myform.MSHFlexGrid1.set_TextMatrix(crow, col_no, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(crow, col_no)), "########0.00"))
                temp4 = temp1 & "-" & temp2
                p_rs.MoveNext()
            Loop
            ' After the loop the progress bar is polled once more before the final subtotal and
            ' grand total rows are written.
            If JK_ReSetProgressbar("HQtr Wise Party [Summary] Company Sale", "Preparing...", 0, 0, "", -1) = True Then
                Exit Sub
            End If
            ' The last headquarters never triggers a change of district inside the loop, so its
            ' subtotal is written here under the same more-than-one-party rule.
            If rownumber > 1 Then
                crow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = crow + 1
                myform.MSHFlexGrid1.row = crow
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(crow, 0, "HQtr TOTAL : ")
                total = 0
                For I = 1 To myform.MSHFlexGrid1.get_Cols - 2
                    myform.MSHFlexGrid1.row = crow
                    myform.MSHFlexGrid1.col = I
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(crow, I, VB.Format(Val(partytotal(I - 1)), "########0.00"))
                    total = Val(total) + Val(myform.MSHFlexGrid1.get_TextMatrix(crow, I))
                Next I
                col_no = myform.MSHFlexGrid1.get_Cols - 1
                myform.MSHFlexGrid1.row = crow
                myform.MSHFlexGrid1.col = col_no
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(crow, col_no, VB.Format(Val(total), "########0.00"))
            End If
            ' The grand total is written only when more than one headquarters group exists. It
            ' gets a blank row and then a yellow row built from hqrtotal.
            If sumrow > 1 Then
                crow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = crow + 1
                crow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = crow + 1
                myform.MSHFlexGrid1.row = crow
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(crow, 0, "G TOTAL : ")
                total = 0
                For I = 1 To myform.MSHFlexGrid1.get_Cols - 2
                    myform.MSHFlexGrid1.row = crow
                    myform.MSHFlexGrid1.col = I
                    myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(crow, I, VB.Format(Val(hqrtotal(I - 1)), "########0.00"))
                    total = Val(total) + Val(myform.MSHFlexGrid1.get_TextMatrix(crow, I))
                Next I
                col_no = myform.MSHFlexGrid1.get_Cols - 1
                myform.MSHFlexGrid1.row = crow
                myform.MSHFlexGrid1.col = col_no
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(crow, col_no, VB.Format(Val(total), "########0.00"))
            End If
        End If
        If IsNothing(p_rs) = False Then
            If p_rs.State = 1 Then p_rs.Close()
            p_rs = Nothing
        End If

        ' A trailing blank row is added, and row 0 is then fixed as the header. This needs at
        ' least two rows, which the blank row from the header step ensures.
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        JK_CloseProgressbar()
        ' The user log gets the form caption and at most the first 200 characters of the heading
        ' label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform = Nothing
        p_con.Close()
        p_rs = Nothing
        GC.Collect()
    End Sub
End Class
