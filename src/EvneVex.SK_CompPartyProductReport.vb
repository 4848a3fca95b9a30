' Builds a cross-tab of quantity and amount on the report form's grid, with one row per party when
' P_RT is 1 or per product when P_RT is 2, and one pair of columns for each product or party that
' traded in the date range. P_RTYPE picks the source: 1 reads Sale and Saledetail, 2 reads
' Transferout and Transferoutdetail, and 3 reads both. SK_CompPartyProductReport_Main passes
' datetype as P_RTYPE, the quoted company list as P_TCOMP, the quoted sales-party list as
' P_TParty, option1 as P_RT and the numeric product list as P_TPno. A first query lays out the
' column headers and a second grouped query fills the cells, which are found by matching header
' text, so the header pass must run first. arr keeps running column sums for the grand total row.
Partial Public Class EvneVex
    Sub SK_CompPartyProductReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TCOMP As String, ByVal P_TParty As String, ByVal P_RT As Integer, ByVal P_TPno As String, ByVal LoginOperator As String)
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim SQLSTR As String = "", SQLSTR1 As String = ""

        Dim tmpmon1 As String = "", tmpmon15 As String = "", tmpmon21 As String = ""

        Dim tmon5 As String, tmon16 As String, tmon21 As String
        Dim tmon11 As Object
        Dim k1 As Integer, k2 As Integer, k3 As Integer, k4 As Integer, k5 As Integer, k6 As Integer, k7 As Integer, k9 As Integer, k19 As Integer
        Dim k11 As Long, k12 As Double, k13 As Double, k18 As Double
        Dim arr() As Object
        Dim m1 As New ADODB.Connection
        m1.Open(constring)
        Dim rs As New ADODB.Recordset
        ' Rebuilds Label3's font in bold, keeping its current name and size.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Label3.Text = "Company/Party Wise Product Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Company/Party Wise Comparative Analysis ||"
        With myform
            ' Either layout puts two fixed columns first, a name and then a city or company, so
            ' data columns always start at index 2.
            If P_RT = 1 Then
                .MSHFlexGrid1.Clear()
                .MSHFlexGrid1.Rows = 1
                .MSHFlexGrid1.Cols = 2
                .MSHFlexGrid1.TextMatrix(0, 0) = "PARTY NAME" : .MSHFlexGrid1.ColWidth(0) = 2500 : .MSHFlexGrid1.ColAlignment(0) = 1 : .MSHFlexGrid1.ColAlignmentFixed(0) = 1
                .MSHFlexGrid1.TextMatrix(0, 1) = "CITY" : .MSHFlexGrid1.ColWidth(1) = 1500 : .MSHFlexGrid1.ColAlignment(1) = 1 : .MSHFlexGrid1.ColAlignmentFixed(1) = 1
                If P_RTYPE = 1 Then
                    rs = Nothing
                    rs = New ADODB.Recordset
                    ' The distinct names found here become column headers, so only products that
                    ' sold in the range and are listed in P_TPno get columns. Cursor type 3 is a
                    ' static cursor, which gives the RecordCount read below.
                    rs.Open("Select Distinct Product.Pname As Sname From (Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1 Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Product.Pno1 In (" & P_TPno & ") Order By Product.Pname", m1, 3, -1)
                ElseIf P_RTYPE = 2 Then
                    rs = Nothing
                    rs = New ADODB.Recordset
                    rs.Open("Select Distinct Product.Pname As Sname From (Transferout INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1 Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Product.Pno1 In (" & P_TPno & ") Order By Product.Pname", m1, 3, -1)
                ElseIf P_RTYPE = 3 Then
                    SQLSTR = "Select Distinct Product.Pname As Sname From (Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1 Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Product.Pno1 In (" & P_TPno & ")"
                    SQLSTR1 = "Select Distinct Product.Pname As Sname From (Transferout INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1 Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Product.Pno1 In (" & P_TPno & ")"
                    rs = Nothing
                    rs = New ADODB.Recordset
                    ' UNION drops duplicate names, so a product that was both sold and transferred
                    ' gets a single column pair.
                    rs.Open(SQLSTR & " UNION " & SQLSTR1 & " Order By Sname", m1, 3, -1)
                End If
            ElseIf P_RT = 2 Then
                .MSHFlexGrid1.Clear()
                .MSHFlexGrid1.Rows = 1
                .MSHFlexGrid1.Cols = 2
                .MSHFlexGrid1.TextMatrix(0, 0) = "PRODUCT NAME" : .MSHFlexGrid1.ColWidth(0) = 2500 : .MSHFlexGrid1.ColAlignment(0) = 1 : .MSHFlexGrid1.ColAlignmentFixed(0) = 1
                .MSHFlexGrid1.TextMatrix(0, 1) = "COMPANY" : .MSHFlexGrid1.ColWidth(1) = 1700 : .MSHFlexGrid1.ColAlignment(1) = 1 : .MSHFlexGrid1.ColAlignmentFixed(1) = 1
                If P_RTYPE = 1 Then
                    ' In product-wise layout the columns are sales parties, limited to the names
                    ' in P_TParty.
                    rs.Open("Select Distinct Party.Pname As Sname From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.pname In (" & P_TParty & ") Order By Party.Pname", m1, 3, -1)
                ElseIf P_RTYPE = 2 Then
                    rs.Open("Select Distinct Party.Pname As Sname From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.pname In (" & P_TParty & ") Order By Party.Pname", m1, 3, -1)
                ElseIf P_RTYPE = 3 Then
                    SQLSTR = "Select Distinct Party.Pname As Sname From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.pname In (" & P_TParty & ")"
                    SQLSTR1 = "Select Distinct Party.Pname As Sname From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.pname In (" & P_TParty & ")"
                    rs.Open(SQLSTR & " UNION " & SQLSTR1 & " Order By Sname", m1, 3, -1)
                End If
            End If

            k1 = rs.RecordCount
            If k1 > 0 Then
                Do Until rs.EOF
                    ' AbsolutePosition is 1 on the first record, which opens the progress display
                    ' and keeps its handle in k3. On later records, a true result from
                    ' pmsProcessStatus closes the recordset and connection and leaves without
                    ' showing the form.
                    k5 = rs.AbsolutePosition : k11 = k5
                    tmon16 = "Company/Party Wise Product Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(k11) = 1 Then
                        k3 = pmsSetProcess("Please Wait !!! Preparing Report.....", tmon16)
                    Else
                        If pmsProcessStatus(k3, "") Then rs.Close() : m1.Close() : Exit Sub
                    End If
                    tmon5 = "Gathering Information....."
                    ' Each name adds two columns: k2 holds the name as the quantity header and
                    ' k2+1 holds AMT. Starting from 2 columns, the first name takes columns 2 and
                    ' 3 and the second takes 4 and 5.
                    k2 = .MSHFlexGrid1.Cols
                    .MSHFlexGrid1.Cols = k2 + 2
                    .MSHFlexGrid1.TextMatrix(0, k2) = rs.Fields("Sname").Value
                    .MSHFlexGrid1.ColWidth(k2) = 2000 : .MSHFlexGrid1.ColAlignment(k2) = 7 : .MSHFlexGrid1.ColAlignmentFixed(k2) = 7
                    .MSHFlexGrid1.TextMatrix(0, k2 + 1) = "AMT" : .MSHFlexGrid1.ColWidth(k2 + 1) = 1500 : .MSHFlexGrid1.ColAlignment(k2 + 1) = 7 : .MSHFlexGrid1.ColAlignmentFixed(k2 + 1) = 7
                    rs.MoveNext()
                Loop
                ' Total columns are added only for two or more names. k6 keeps the count so the
                ' fill loop knows the last two columns are totals.
                If k1 > 1 Then
                    k2 = .MSHFlexGrid1.Cols
                    .MSHFlexGrid1.Cols = k2 + 2
                    .MSHFlexGrid1.TextMatrix(0, k2) = "TOTAL QTY" : .MSHFlexGrid1.ColWidth(k2) = 1500 : .MSHFlexGrid1.ColAlignment(k2) = 7 : .MSHFlexGrid1.ColAlignmentFixed(k2) = 7
                    .MSHFlexGrid1.TextMatrix(0, k2 + 1) = "TOTAL AMT" : .MSHFlexGrid1.ColWidth(k2 + 1) = 1500 : .MSHFlexGrid1.ColAlignment(k2 + 1) = 7 : .MSHFlexGrid1.ColAlignmentFixed(k2 + 1) = 7
                    k6 = k1
                End If
            End If
            If Not IsNothing(rs) Then If rs.State = 1 Then rs.Close()
            rs = Nothing

            ' arr gets one slot per grid column, indices 0 to Cols-1, and collects the grand
            ' totals column by column.
            k19 = .MSHFlexGrid1.Cols - 1

            ReDim arr(k19)
            ' Matches only detail rows whose Pno1 and Pcode are both 0. It is the first branch of
            ' the UNION for types 1 and 2, and type 3 replaces it.
            SQLSTR = "Select party_1.pname As Company, product.pname As Product, party.pname As Party, party.city As City, Sum(saledetail.quantity) As Qty, Sum(saledetail.quantity*saledetail.Rate-saledetail.discount) As Amt FROM (((sale INNER JOIN saledetail On sale.invno = saledetail.invno) INNER JOIN party On sale.pcode = party.pcode) INNER JOIN product On saledetail.pno1 = product.pno1) INNER JOIN party As party_1 On product.company = party_1.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Saledetail.Pno1 = (0) And Sale.Pcode = (0) GROUP BY party_1.pname, product.pname, party.pname, party.city"

            ' Each detail line's amount is quantity times rate less discount, summed per company,
            ' product, party and city. For example, 10 at 5 with a discount of 3 gives 47.
            SQLSTR1 = "Select party_1.pname As Company, product.pname As Product, party.pname As Party, party.city As City, Sum(saledetail.quantity) As Qty, Sum(saledetail.quantity*saledetail.Rate-saledetail.discount) As Amt FROM (((sale INNER JOIN saledetail On sale.invno = saledetail.invno) INNER JOIN party On sale.pcode = party.pcode) INNER JOIN product On saledetail.pno1 = product.pno1) INNER JOIN party As party_1 On product.company = party_1.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Saledetail.Pno1 In (" & P_TPno & ") And Party.Pname In (" & P_TParty & ") And Party_1.Pname In (" & P_TCOMP & ") GROUP BY party_1.pname, product.pname, party.pname, party.city"

            Dim SqlStr2 As String = "Select party_1.pname As Company, product.pname As Product, party.pname As Party, party.city As City, Sum(Transferoutdetail.quantity) As Qty, Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) As Amt FROM (((Transferout INNER JOIN Transferoutdetail On Transferout.invno = Transferoutdetail.invno) INNER JOIN party On Transferout.pcode = party.pcode) INNER JOIN product On Transferoutdetail.pno1 = product.pno1) INNER JOIN party As party_1 On product.company = party_1.pcode Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferoutdetail.Pno1 In (" & P_TPno & ") And Party.Pname In (" & P_TParty & ") And Party_1.Pname In (" & P_TCOMP & ") GROUP BY party_1.pname, product.pname, party.pname, party.city"

            If P_RTYPE = 1 Then SQLSTR = SQLSTR & " UNION " & SQLSTR1 & ""
            If P_RTYPE = 2 Then SQLSTR = SQLSTR & " UNION " & SqlStr2 & ""
            ' UNION ALL keeps a sale row and a transfer row even when their values are identical,
            ' and both later add into the same cell.
            If P_RTYPE = 3 Then SQLSTR = SQLSTR1 & " UNION ALL " & SqlStr2 & ""

            ' Sorting by the row key keeps each party's or product's records together, which the
            ' row-break test below relies on. An unsorted key would get several grid rows.
            If P_RT = 1 Then
                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(SQLSTR & " Order By Party,Product", m1, 3, -1)
            Else
                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(SQLSTR & " Order By Product,Party", m1, 3, -1)
            End If
            k1 = rs.RecordCount
            If k1 > 0 Then
                Do Until rs.EOF
                    If P_RT = 1 Then tmpmon15 = rs.Fields("Party").Value Else tmpmon15 = rs.Fields("Product").Value
                    ' A new grid row starts when the key changes, and k4 keeps pointing at it for
                    ' the records that follow. k7 counts these rows for the grand total test.
                    If tmpmon15 <> tmpmon1 Then
                        k4 = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = k4 + 1 : .MSHFlexGrid1.TextMatrix(k4, 0) = tmpmon15
                        If P_RT = 1 Then
                            ' A DBNull city or company gives an empty ToString, so the cell is
                            ' left blank.
                            If rs.Fields("City").Value.ToString <> "" Then .MSHFlexGrid1.TextMatrix(k4, 1) = rs.Fields("City").Value
                        Else
                            If rs.Fields("Company").Value.ToString <> "" Then .MSHFlexGrid1.TextMatrix(k4, 1) = rs.Fields("Company").Value
                        End If
                        k7 = k7 + 1
                    End If
                    tmpmon1 = tmpmon15
                    If P_RT = 1 Then tmpmon21 = rs.Fields("Product").Value Else tmpmon21 = rs.Fields("Party").Value
                    ' Finds, ignoring case, the quantity column whose header matches the record's
                    ' product or party. k18 stays set after the loop, and its AMT column is k18+1.
                    For tmon11 = 2 To .MSHFlexGrid1.Cols - 1
                        tmon21 = .MSHFlexGrid1.TextMatrix(0, tmon11)
                        If UCase(tmpmon21) = UCase(tmon21) Then k18 = tmon11 : Exit For
                    Next
                    If rs.Fields("Qty").Value.ToString <> "" Then k13 = rs.Fields("Qty").Value Else k13 = 0
                    If rs.Fields("Amt").Value.ToString <> "" Then k12 = rs.Fields("Amt").Value Else k12 = 0
                    If k18 > 0 Then
                        ' Cells are added to rather than overwritten, because type 3 can send two
                        ' records for one cell. The quantity is rounded to at most four decimals
                        ' and passed back through Val, so 3 shows as 3 rather than 3.0, and
                        ' 1.23456 becomes 1.2346.
                        .MSHFlexGrid1.TextMatrix(k4, k18) = Val(.MSHFlexGrid1.TextMatrix(k4, k18)) + Val(k13)
                        .MSHFlexGrid1.TextMatrix(k4, k18) = Format(Val(.MSHFlexGrid1.TextMatrix(k4, k18)), "########0.0###")
                        .MSHFlexGrid1.TextMatrix(k4, k18) = Val(.MSHFlexGrid1.TextMatrix(k4, k18))
                        .MSHFlexGrid1.TextMatrix(k4, k18 + 1) = Val(.MSHFlexGrid1.TextMatrix(k4, k18 + 1)) + Val(k12)
                        ' Amounts keep two decimals, so 47.5 shows as 47.50.
                        .MSHFlexGrid1.TextMatrix(k4, k18 + 1) = Format(Val(.MSHFlexGrid1.TextMatrix(k4, k18 + 1)), "########0.00")

                        ' The same sums go into arr at the same column index, to feed the grand
                        ' total row.
                        arr(k18) = Val(arr(k18)) + Val(k13)
                        arr(k18) = Format(Val(arr(k18)), "########0.0###")
                        arr(k18) = Val(arr(k18))
                        arr(k18 + 1) = Val(arr(k18 + 1)) + Val(k12)
                        arr(k18 + 1) = Format(Val(arr(k18 + 1)), "########0.00")

                        If Val(k6) > 1 Then
                            ' With total columns present, Cols-2 is TOTAL QTY and Cols-1 is TOTAL
                            ' AMT, so each record also adds into its row's totals and into arr.
                            k9 = .MSHFlexGrid1.Cols - 2
                            .MSHFlexGrid1.TextMatrix(k4, k9) = Val(.MSHFlexGrid1.TextMatrix(k4, k9)) + Val(k13)
                            .MSHFlexGrid1.TextMatrix(k4, k9) = Format(Val(.MSHFlexGrid1.TextMatrix(k4, k9)), "########0.0###")
                            .MSHFlexGrid1.TextMatrix(k4, k9) = Val(.MSHFlexGrid1.TextMatrix(k4, k9))
                            .MSHFlexGrid1.TextMatrix(k4, k9 + 1) = Val(.MSHFlexGrid1.TextMatrix(k4, k9 + 1)) + Val(k12)
                            .MSHFlexGrid1.TextMatrix(k4, k9 + 1) = Format(Val(.MSHFlexGrid1.TextMatrix(k4, k9 + 1)), "########0.00")
                            arr(k9) = Val(arr(k9)) + Val(k13)
                            arr(k9) = Format(Val(arr(k9)), "########0.0###")
                            arr(k9) = Val(arr(k9))
                            arr(k9 + 1) = Val(arr(k9 + 1)) + Val(k12)
                            arr(k9 + 1) = Format(Val(arr(k9 + 1)), "########0.00")
                        End If
                    End If
                    rs.MoveNext()
                Loop
                ' A grand total row appears only when there are two or more grid rows. A blank row
                ' is added first as a gap, so the total sits two rows below the last data row.
                If k7 > 1 Then
                    k4 = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = k4 + 1
                    k4 = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = k4 + 1
                    .MSHFlexGrid1.TextMatrix(k4, 0) = "GRAND TOTAL : "
                    ' Only column 0 and columns 2 onward are painted yellow and filled. Column 1
                    ' stays empty.
                    .MSHFlexGrid1.Row = k4 : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellBackColor = Color.Yellow
                    For tmon11 = 2 To .MSHFlexGrid1.Cols - 1
                        .MSHFlexGrid1.Row = k4 : .MSHFlexGrid1.Col = tmon11 : .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.TextMatrix(k4, tmon11) = arr(tmon11)
                    Next
                End If
            End If
            If Not IsNothing(rs) Then If rs.State = 1 Then rs.Close()
            rs = Nothing

            ' An empty row is appended at the end, and FixedRows 1 keeps the header row fixed.
            k4 = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = k4 + 1
            .MSHFlexGrid1.FixedRows = 1
            pmsCloseProcess(k3)
            .Show()
            ' The log entry takes the form caption and at most the first 200 characters of the
            ' label text.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        m1.Close()
        rs = Nothing
        GC.Collect()
    End Sub
End Class
