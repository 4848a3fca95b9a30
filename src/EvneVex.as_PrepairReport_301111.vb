' Builds a monthly sales summary in the grid of a supplied form. The summary is by brand at one of
' four product levels, for chosen salesmen, headquarters districts or customers, taken from sales,
' transfers out or both. One method does all the work. It lays out a five-column header, then
' assembles an inner Jet SQL query from the ReportOn and ProductType choices, and wraps it in an
' outer query that regroups by month and, if asked, by brand and group. It then walks the result
' once, writing one row per month and inserting heading and subtotal rows whenever the brand or
' group changes, and ends with a grand total. On Error Resume Next skips every runtime error, and
' the method ends by writing the caption and title to the user log and closing its own connection.
Partial Public Class EvneVex
    ''' <summary>
    ''' Reads everything from its arguments and writes its result only into myform. ReportOn picks
    ''' salesman (1), headquarters (2) or customer (any other value). ProductType picks product
    ''' level 1 to 4 as the Brand. DataFrom picks sales (1), transfers out (2) or both (any other
    ''' value). Item1Code and Item2Code are pasted into SQL IN lists unchanged, so each must already
    ''' be a comma-separated list, for example 3,7,12. isGroup turns on brand headings, SGroup
    ''' merges groups within a brand, and Mgroup adds group headings and subtotals.
    ''' </summary>
    Public Sub as_PrepairReport_301111(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal Item1Code As String, ByVal Item2Code As String, ByVal isGroup As Boolean, ByVal DataFrom As Integer, ByVal ReportOn As Integer, ByVal ProductType As Integer, ByVal SGroup As Boolean, ByVal Mgroup As Boolean, ByVal loginoperator As String)
        ' Every runtime error is skipped from here on. A failed connection, a bad query or a
        ' missing field therefore leaves the grid partly built instead of raising to the caller,
        ' and a failed statement leaves its target variable unchanged.
        On Error Resume Next
        Dim Cancel As Object
        Dim mflxgrid1 As Object
        Dim asql As String
        Dim gf_Curr As Double
        Dim gf_Prev As Double
        Dim gf_CurrQty As Double
        Dim gf_PrevQty As Double
        Dim k_error = New clsPmsErrorLog
        Dim cn4a As New ADODB.Connection
        ' The open is not checked. If it fails, the recordset open later fails too, RecordCount is
        ' never read, cnt3 stays 0 and only the header row is shown.
        cn4a.Open(constring)
        Dim msg As String
        Dim i As Long
        Dim cnt1 As Integer
        Dim subtotgrpcnt As Integer
        Dim tot1 As Double
        Dim tot2 As Double
        Dim tot3 As Double
        Dim tot4 As Double
        Dim tot5 As Double
        Dim tot6 As Double
        Dim tot7 As Double
        Dim tot8 As Double
        Dim fincnt As Double
        Dim queryStr As String
        Dim processCaption As String
        Dim CurrMonth As String
        Dim PrevMonth As String
        Dim Car2 As String
        Dim Car3 As String
        Dim Car4 As String
        Dim Car5 As String
        Dim Car6 As String
        ' rsTemp4 is replaced with a fresh recordset before use, and at the end it is closed only
        ' if its State shows it open.
        Dim rsTemp4 As New ADODB.Recordset
        ' reportTitle starts empty, so the label set just below first shows only the date range
        ' until the full title is built further down.
        Dim reportTitle As String = ""
        Dim Pmsproces As Integer
        ' Cancel is declared in this method and never assigned, so which branch runs depends only
        ' on how its unset value compares with 0.
        If Cancel = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' A new bold Font is built from the label's current name and size, because a Font's style
        ' cannot be changed in place.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| SM-HQ-PY BRAND QTY Wise Sales Report (Monthly) Special Report ||"
        ' The label shows dates day first with a two-digit year, for example 05/04/12, while the
        ' queries below use month-first Jet literals; only the display differs.
        myform.Label3.Text = reportTitle & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        With myform
            ' mflxgrid1 is a late-bound reference to the form's grid, so the property calls below
            ' act directly on the control.
            mflxgrid1 = .MSHFlexGrid1
            ' Five columns are set: the caption column followed by quantity, weight, cases and net
            ' amount.
            mflxgrid1.set_Cols(5)
            ' Setting Rows to 0 and then adding one row throws away any earlier report and leaves
            ' exactly one row, index 0, for the header.
            mflxgrid1.Rows = 0
            mflxgrid1.Rows = mflxgrid1.Rows + 1
            ' Column 0 holds the month name on detail rows and the brand, group or total caption
            ' on heading and total rows, so its header names both.
            mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 0, "MONTH / BRAND NAME")
            mflxgrid1.set_ColWidth(0, 2400)
            ' Alignment code 1 left-aligns the caption column. Code 7, used for the four numeric
            ' columns below, right-aligns them. Both are vertically centred, so numbers line up at
            ' their right edge.
            mflxgrid1.set_ColAlignment(0, 1)
            mflxgrid1.set_ColAlignmentFixed(0, 1)
            ' QTY is the sum of billed plus free quantity.
            mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 1, "QTY")
            mflxgrid1.set_ColWidth(1, 1000)
            mflxgrid1.set_ColAlignment(1, 7)
            mflxgrid1.set_ColAlignmentFixed(1, 7)
            ' WEIGHT is each line's total quantity times the product's weight, summed.
            mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 2, "WEIGHT")
            mflxgrid1.set_ColWidth(2, 1000)
            mflxgrid1.set_ColAlignment(2, 7)
            mflxgrid1.set_ColAlignmentFixed(2, 7)
            ' CASE is quantity divided by the product's case size, summed over case sizes.
            mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 3, "CASE")
            mflxgrid1.set_ColWidth(3, 1000)
            mflxgrid1.set_ColAlignment(3, 7)
            mflxgrid1.set_ColAlignmentFixed(3, 7)
            ' NET AMT sums billed quantity times rate, less discount. Free quantity adds nothing
            ' to it.
            mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 4, "NET AMT")
            mflxgrid1.set_ColWidth(4, 1500)
            mflxgrid1.set_ColAlignment(4, 7)
            mflxgrid1.set_ColAlignmentFixed(4, 7)
            ' In grouped mode column 0 is widened for brand and group names, and a blank spacer
            ' row 1 is added. This is why the cursor is later put on row 2 instead of row 1.
            If isGroup = True Then
                mflxgrid1.set_ColWidth(0, 3000)
                mflxgrid1.Rows = mflxgrid1.Rows + 1
            End If
            ' ReportOn decides which party field ties a document to the chosen codes. For salesmen
            ' it is the invoice's salespersonno, and Item1Code holds salesman party codes.
            If ReportOn = 1 Then
                reportTitle = "SalesMan"
                ' Car6 names the level shown on group subtotal rows, printed in upper case, for
                ' example SALESMAN TOTAL : 4.
                Car6 = "SalesMan"
                If ProductType = 1 Then
                    ' The inner query returns one row per salesman, brand, month and product case
                    ' size. totCases divides totQty by noofcase only when noofcase is above 0,
                    ' otherwise it gives 0, so a product with no case size counts no cases instead
                    ' of dividing by zero. For example, 30 units with noofcase 12 give 2.5 cases.
                    ' Because noofcase is in the GROUP BY, one brand and month can come back as
                    ' several rows, one per case size, and the outer query adds them up.
                    asql = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel1.Sname as Brand, " & " Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno) inner join prodlevel1 on prodlevel2.level1no=prodlevel1.sno WHERE SM.pcode IN (" & Item1Code & ") AND ProdLevel1.Sno IN (" & Item2Code & ") " & _
                    "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY sm.pname, sm.pcode,ProdLevel1.Sname , Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' Car3 repeats the same query over transferout and transferoutdetail,
                    ' selecting the same columns in the same order. UNION ALL pairs columns by
                    ' position, so the order must match the sale query exactly.
                    Car3 = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel1.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity)* [product].[weight]) AS totWeight, " & _
                    "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM (((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON transferout.salespersonno = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno)inner join prodlevel1 on prodlevel2.level1no=prodlevel1.sno WHERE SM.pcode IN (" & Item1Code & ") AND ProdLevel1.Sno IN (" & Item2Code & ") " & _
                    "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY sm.pname, sm.pcode,ProdLevel1.Sname , Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"

                ElseIf ProductType = 2 Then
                    ' Level 2 needs one join fewer than level 1. Product reaches ProdLevel4
                    ' through LevelProducts, then climbs to ProdLevel3 and ProdLevel2, and the
                    ' brand name and the IN filter both use ProdLevel2.
                    asql = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel2.Sname as Brand, " & " Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM ((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno WHERE SM.pcode IN (" & Item1Code & ") AND ProdLevel2.Sno IN (" & Item2Code & ") " & _
                    "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY sm.pname, sm.pcode,ProdLevel2.Sname, Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' This is the transfer-out twin of the level 2 query. A change to either query
                    ' has to be made to the other so that the union and the later field reads
                    ' still match.
                    Car3 = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel2.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM ((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON transferout.salespersonno = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno WHERE SM.pcode IN (" & Item1Code & ") AND ProdLevel2.Sno IN (" & Item2Code & ") " & _
                    "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY sm.pname, sm.pcode,ProdLevel2.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"


                ElseIf ProductType = 3 Then
                    ' Level 3 climbs only from ProdLevel4 to ProdLevel3 and uses ProdLevel3's
                    ' Sname and Sno.
                    asql = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel3.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno WHERE SM.pcode IN (" & Item1Code & ") AND ProdLevel3.Sno IN (" & Item2Code & ") " & _
                    "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY sm.pname, sm.pcode,ProdLevel3.Sname, Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' As in the sale form, monthNo is two-digit month text such as 03 and
                    ' monthyear is the four-digit year. These fixed-width texts keep the later
                    ' sort in calendar order.
                    Car3 = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel3.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON transferout.salespersonno = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno WHERE SM.pcode IN (" & Item1Code & ") AND ProdLevel3.Sno IN (" & Item2Code & ") " & _
                    "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY sm.pname, sm.pcode,ProdLevel3.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"


                ElseIf ProductType = 4 Then
                    ' Level 4 needs no climb: the brand is the ProdLevel4 row linked directly
                    ' through LevelProducts. At every level, a product with no LevelProducts link
                    ' is dropped by the inner joins.
                    asql = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel4.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode WHERE SM.pcode IN (" & Item1Code & ") AND ProdLevel4.Sno IN (" & Item2Code & ") " & _
                    "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY sm.pname, sm.pcode,ProdLevel4.Sname, Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' The transfer-out twin of the level 4 salesman query is joined on
                    ' transferout.salespersonno.
                    Car3 = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel4.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON transferout.salespersonno = SM.pcode WHERE SM.pcode IN (" & Item1Code & ") AND ProdLevel4.Sno IN (" & Item2Code & ") " & _
                    "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY sm.pname, sm.pcode,ProdLevel4.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"

                End If


            ElseIf ReportOn = 2 Then
                ' Headquarters mode joins party on the document's own pcode and reaches the
                ' district through partydistrict. Here Item1Code holds district numbers, not party
                ' codes.
                reportTitle = "HQtr"
                Car6 = "HQtr"

                ' Car6 is set to HQtr, so group subtotal rows read HQTR TOTAL.
                If ProductType = 1 Then
                    ' GroupName and GroupCode are the district name and number here, and the IN
                    ' filter tests sm.partydistrict. Documents whose party's district is not in
                    ' the list are left out.
                    asql = "SELECT IIf(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, district.districtno AS GroupCode,ProdLevel1.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM ((((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON sale.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno) inner join prodlevel1 on prodlevel2.level1no=prodlevel1.sno) left join district on sm.partydistrict=district.districtno WHERE sm.partydistrict IN (" & Item1Code & ") AND ProdLevel1.Sno IN (" & Item2Code & ") " & _
                    "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY district.districtname, district.districtno,ProdLevel1.Sname, Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' The transfer-out twin links party through transferout.pcode, the party on
                    ' the transfer document.
                    Car3 = "SELECT IIf(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, district.districtno AS GroupCode,ProdLevel1.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM ((((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON transferout.pcode= SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno)inner join prodlevel1 on prodlevel2.level1no=prodlevel1.sno) left join district on sm.partydistrict=district.districtno WHERE sm.partydistrict IN (" & Item1Code & ") AND ProdLevel1.Sno IN (" & Item2Code & ") " & _
                    "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY district.districtname, district.districtno,ProdLevel1.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"

                ElseIf ProductType = 2 Then
                    ' This is the level 1 headquarters query cut short at ProdLevel2. The district
                    ' join is always last in the chain, after the product levels.
                    asql = "SELECT IIf(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, district.districtno AS GroupCode,ProdLevel2.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON sale.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno) left join district on sm.partydistrict=district.districtno WHERE sm.partydistrict IN (" & Item1Code & ") AND ProdLevel2.Sno IN (" & Item2Code & ") " & _
                    "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY district.districtname, district.districtno,ProdLevel2.Sname, Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' Like the sale query, this groups by district name and number, so every
                    ' district in the list becomes its own group under each brand.
                    Car3 = "SELECT IIf(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, district.districtno AS GroupCode,ProdLevel2.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM (((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON transferout.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno) left join district on sm.partydistrict=district.districtno WHERE sm.partydistrict IN (" & Item1Code & ") AND ProdLevel2.Sno IN (" & Item2Code & ") " & _
                    "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY district.districtname, district.districtno,ProdLevel2.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"


                ElseIf ProductType = 3 Then
                    ' Level 3 headquarters query: ProdLevel4 and ProdLevel3 only, then the
                    ' district.
                    asql = "SELECT IIf(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, district.districtno AS GroupCode,ProdLevel3.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM ((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON sale.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) left join district on sm.partydistrict=district.districtno WHERE sm.partydistrict IN (" & Item1Code & ") AND ProdLevel3.Sno IN (" & Item2Code & ") " & _
                    "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY district.districtname, district.districtno,ProdLevel3.Sname, Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' The transfer-out twin of the level 3 headquarters query has the same filter
                    ' on sm.partydistrict.
                    Car3 = "SELECT IIf(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, district.districtno AS GroupCode,ProdLevel3.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                    "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                    "FROM ((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                    "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                    "LEFT JOIN party AS SM ON transferout.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) left join district on sm.partydistrict=district.districtno WHERE sm.partydistrict IN (" & Item1Code & ") AND ProdLevel3.Sno IN (" & Item2Code & ") " & _
                    "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY district.districtname, district.districtno,ProdLevel3.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"


                ElseIf ProductType = 4 Then
                    ' At level 4 the district join follows straight after party, because no
                    ' product levels are climbed.
                    asql = "SELECT IIf(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, district.districtno AS GroupCode,ProdLevel4.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                                "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                                "FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                                "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                                "LEFT JOIN party AS SM ON sale.pcode = SM.pcode) left join district on sm.partydistrict=district.districtno WHERE sm.partydistrict IN (" & Item1Code & ") AND ProdLevel4.Sno IN (" & Item2Code & ") " & _
                                "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                "GROUP BY district.districtname, district.districtno,ProdLevel4.Sname , Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' The GROUP BY lists district.districtname, not the IIf expression. All rows
                    ' whose district row is missing therefore fall into one group, shown as BLANK.
                    Car3 = "SELECT IIf(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, district.districtno AS GroupCode,ProdLevel4.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                                "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                                "FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                                "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                                "LEFT JOIN party AS SM ON transferout.pcode = SM.pcode) left join district on sm.partydistrict=district.districtno WHERE sm.partydistrict IN (" & Item1Code & ") AND ProdLevel4.Sno IN (" & Item2Code & ") " & _
                                "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                "GROUP BY district.districtname, district.districtno,ProdLevel4.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"

                End If

            Else
                ' Any ReportOn other than 1 or 2 reports by customer. The filter tests the
                ' document's own pcode, and SM is that same party, so GroupName is the customer
                ' name.
                reportTitle = "Customer"
                ' Car6 is set to Customer, so group subtotal rows read CUSTOMER TOTAL.
                Car6 = "Customer"

                If ProductType = 1 Then
                    ' If the party row is missing, GroupName falls back to BLANK through the IIf.
                    ' The document is still kept, because the filter is on sale.pcode and not on
                    ' SM.
                    asql = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel1.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                                "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                                "FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                                "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                                "LEFT JOIN party AS SM ON sale.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno) inner join prodlevel1 on prodlevel2.level1no=prodlevel1.sno WHERE sale.pcode IN (" & Item1Code & ") AND ProdLevel1.Sno IN (" & Item2Code & ") " & _
                                "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                "GROUP BY sm.pname, sm.pcode,ProdLevel1.Sname, Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' Transfers out are filtered on transferout.pcode in the same way.
                    Car3 = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel1.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                               "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                               "FROM (((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                               "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                               "LEFT JOIN party AS SM ON transferout.pcode= SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno)inner join prodlevel1 on prodlevel2.level1no=prodlevel1.sno WHERE transferout.pcode IN (" & Item1Code & ") AND ProdLevel1.Sno IN (" & Item2Code & ") " & _
                               "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                               "GROUP BY sm.pname, sm.pcode, ProdLevel1.Sname,Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"

                ElseIf ProductType = 2 Then
                    ' Customer level 2 has the same shape as the salesman query, but party is
                    ' joined on sale.pcode and the filter is on sale.pcode.
                    asql = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel2.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                                "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                                "FROM ((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                                "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                                "LEFT JOIN party AS SM ON sale.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno WHERE sale.pcode IN (" & Item1Code & ") AND ProdLevel2.Sno IN (" & Item2Code & ") " & _
                                "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                "GROUP BY sm.pname, sm.pcode,ProdLevel2.Sname, Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' The transfer-out twin at level 2 keeps the same column order as its sale
                    ' query.
                    Car3 = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel2.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                               "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                               "FROM ((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                               "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                               "LEFT JOIN party AS SM ON transferout.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno) inner join prodlevel2 on prodlevel3.level2no=prodlevel2.sno WHERE transferout.pcode IN (" & Item1Code & ") AND ProdLevel2.Sno IN (" & Item2Code & ") " & _
                               "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                               "GROUP BY sm.pname, sm.pcode,ProdLevel2.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"

                ElseIf ProductType = 3 Then
                    ' Customer level 3 climbs only from ProdLevel4 to ProdLevel3.
                    asql = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel3.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                                "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                                "FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                                "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                                "LEFT JOIN party AS SM ON sale.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno WHERE sale.pcode IN (" & Item1Code & ") AND ProdLevel3.Sno IN (" & Item2Code & ") " & _
                                "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                "GROUP BY sm.pname, sm.pcode,ProdLevel3.Sname, Format(sale.invdate, 'mmm yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' The transfer-out twin at level 3 groups by customer, ProdLevel3 name and
                    ' month text, plus case size.
                    Car3 = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel3.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                                "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                                "FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                                "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                                "LEFT JOIN party AS SM ON transferout.pcode = SM.pcode) inner join prodlevel3 on prodlevel4.level3no=prodlevel3.sno WHERE transferout.pcode IN (" & Item1Code & ") AND ProdLevel3.Sno IN (" & Item2Code & ") " & _
                                "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                "GROUP BY sm.pname, sm.pcode,ProdLevel3.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"


                ElseIf ProductType = 4 Then
                    ' Customer level 4 joins no product levels beyond LevelProducts and
                    ' ProdLevel4.
                    asql = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel4.Sname as Brand, " & "Format(sale.invdate, 'mmm yyyy') AS monthname, " & "SUM(saledetail.quantity + saledetail.freequantity) AS TotQty, " & "SUM((saledetail.quantity + saledetail.freequantity) * [product].[weight]) AS totWeight, " & _
                                "SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(sale.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                                "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " & _
                                "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                                "LEFT JOIN party AS SM ON sale.pcode = SM.pcode WHERE sale.pcode IN (" & Item1Code & ") AND ProdLevel4.Sno IN (" & Item2Code & ") " & _
                                "AND sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                "GROUP BY sm.pname, sm.pcode,ProdLevel4.Sname, Format(sale.invdate, 'MMM yyyy'), [product].[noofcase], format(sale.invdate, 'mm'), format(sale.invdate, 'yyyy')"

                    ' Level 4 customer transfers, grouped the same way as the sale query.
                    Car3 = "SELECT IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS GroupName, SM.pcode AS GroupCode,ProdLevel4.Sname as Brand, " & "Format(transferout.invdate, 'mmm yyyy') AS monthname, " & "SUM(transferoutdetail.quantity + transferoutdetail.freequantity) AS TotQty, " & "SUM((transferoutdetail.quantity + transferoutdetail.freequantity) * [product].[weight]) AS totWeight, " & _
                                "SUM((transferoutdetail.quantity * transferoutdetail.rate) - transferoutdetail.discount) AS NetAmt, iif([product].[noofcase] > 0, totQty / [product].[noofcase], 0) AS totCases, format(transferout.invdate, 'mm') AS monthNo, format(invdate, 'yyyy') AS monthyear " & _
                                "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " & _
                                "INNER JOIN LevelProducts ON [product].[pno1] = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " & _
                                "LEFT JOIN party AS SM ON transferout.pcode = SM.pcode WHERE transferout.pcode IN (" & Item1Code & ") AND ProdLevel4.Sno IN (" & Item2Code & ") " & _
                                "AND transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                "GROUP BY sm.pname, sm.pcode,ProdLevel4.Sname, Format(transferout.invdate, 'mmm yyyy'), [product].[noofcase], format(transferout.invdate, 'mm'), format(transferout.invdate, 'yyyy')"

                End If
            End If
            ' The title text is chosen from ProductType. Any value other than 1, 2 or 3 gets the
            ' Sub-Group wording.
            If ProductType = 1 Then
                reportTitle = " Brand Wise Monthly Sale Report"
            ElseIf ProductType = 2 Then
                reportTitle = " Sub-Brand Wise Monthly Sale Report"
            ElseIf ProductType = 3 Then
                reportTitle = " Group Wise Monthly Sale Report"
            Else
                reportTitle = " Sub-Group Wise Monthly Sale Report"
            End If
            ' Car2, Car4 and Car5 hold the column prefix, the GROUP BY and the ORDER BY of the
            ' outer query. They are cleared first so that each branch below sets all three.
            Car4 = ""
            Car5 = ""
            Car2 = ""
            ' Grouping mode decides which inner columns survive into the outer query, and so which
            ' fields the loop can read.
            If isGroup = True Then
                If SGroup = True Then
                    ' With SGroup the outer query drops groupname, so all salesmen, districts or
                    ' customers merge and each brand gets one row per month.
                    Car2 = " Brand, "
                    Car4 = " group by Brand,monthname,monthno,monthyear "
                    Car5 = " order by Brand,monthyear,monthno"
                    reportTitle = reportTitle & " [Grouped]"
                Else
                    ' Without SGroup each brand is split by group, and groupname becomes available
                    ' for the Mgroup headings read in the loop. The Mgroup rows need this column.
                    Car2 = " Brand,groupname,groupcode, "
                    Car4 = " group by Brand,groupname,groupcode,monthname,monthno,monthyear "
                    Car5 = " order by Brand,groupname,monthyear,monthno"
                    reportTitle = reportTitle & " [Grouped]"
                End If
            Else
                ' Without isGroup everything for a month is added into one row. A single space
                ' keeps the SELECT text well formed.
                Car2 = " "
                Car4 = " group by monthname,monthno,monthyear "
                ' Ordering by monthyear and then monthNo sorts the texts in calendar order because
                ' both are fixed-width digits: 2011 with 12 comes before 2012 with 01, whereas
                ' sorting by monthname would put Apr before Jan.
                Car5 = " order by monthyear,monthno"
            End If
            ' Each outer query adds up the inner rows again, because the inner rows are split by
            ' case size and, for both sources, by source. For example, a brand with 20 units in
            ' cases of 10 and 6 units in cases of 12 gives totqty 26 and totcases 2 + 0.5 = 2.5.
            If DataFrom = 1 Then
                queryStr = "Select " & Car2 & " monthname,sum(totqty) as totqty,sum(totweight) as totweight,sum(totcases) as totcases,sum(netamt) as netamt from (" & asql & ") " & Car4 & Car5
                reportTitle = reportTitle & " (Sale)"
            ElseIf DataFrom = 2 Then
                queryStr = "Select " & Car2 & " monthname,sum(totqty) as totqty,sum(totweight) as totweight,sum(totcases) as totcases,sum(netamt) as netamt from (" & Car3 & ") " & Car4 & Car5
                reportTitle = reportTitle & " (Tout)"
            Else
                ' UNION ALL keeps a sale row and a transfer row with equal values as two rows, so
                ' both are counted. UNION would merge them and lose one amount.
                queryStr = "Select " & Car2 & " monthname,sum(totqty) as totqty,sum(totweight) as totweight,sum(totcases) as totcases,sum(netamt) as netamt from (" & asql & "union all " & Car3 & ") " & Car4 & Car5
                reportTitle = reportTitle & " (Sale/Tout)"
            End If
            ' Now that reportTitle is complete, the label is rewritten. This text is also what the
            ' user log records later.
            .Label3.Text = reportTitle & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            rsTemp4 = Nothing
            rsTemp4 = New ADODB.Recordset
            ' A static cursor is opened so that RecordCount gives the real count before the walk.
            ' The empty check and the ungrouped TOTAL row both use it.
            rsTemp4.Open(queryStr, cn4a, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Dim cnt3 As Double
            cnt3 = rsTemp4.RecordCount
            ' tot1 to tot4 hold the current brand's totals and tot5 to tot8 the whole report's,
            ' each in the order quantity, weight, cases, net amount.
            tot1 = 0
            tot2 = 0
            tot3 = 0
            tot4 = 0
            tot5 = 0
            tot6 = 0
            tot7 = 0
            tot8 = 0
            Dim subtotbrandcnt As Double
            ' subtotbrandcnt counts detail rows under the current brand, and subtotgrpcnt counts
            ' those under the current group. A subtotal row is written only when its count is
            ' above 1, since a single row would just repeat itself.
            subtotbrandcnt = 0
            Dim j As Integer
            j = 0
            If cnt3 > 0 Then
                Dim varbrand As String
                ' varbrand holds the brand of the last heading written. The empty string forces a
                ' heading for the first record.
                varbrand = ""
                Do While Not rsTemp4.EOF
                    ' AbsolutePosition is 1 on the first record of the static cursor, which
                    ' triggers the pmsSetProcess call. Every later record polls pmsProcessStatus
                    ' instead.
                    cnt1 = rsTemp4.AbsolutePosition
                    i = cnt1
                    processCaption = "SM-HQ-PY-BRAND QTY Wise Sales Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(i) = 1 Then
                        ' The handle returned here is polled by pmsProcessStatus and passed to
                        ' pmsCloseProcess at the end.
                        Pmsproces = pmsSetProcess("Please Wait !!! Preparing Report.....", processCaption)
                    Else
                        ' When the status is True the report stops at once. The recordset and
                        ' connection are closed, the rows written so far stay in the grid, and the
                        ' code after the loop, including the user log entry, does not run.
                        If pmsProcessStatus(Pmsproces, "") = True Then
                            rsTemp4.Close()
                            cn4a.Close()
                            Exit Sub
                        End If
                    End If
                    msg = "Gathering Information....."
                    If isGroup Then
                        ' A brand change closes off the previous brand before opening the new one:
                        ' first the inner group subtotal, then the brand subtotal, then the new
                        ' yellow heading. This order matches groups being nested inside brands.
                        If varbrand = "" Or varbrand <> rsTemp4.Fields("Brand").Value Then
                            If Mgroup = True Then
                                ' gf_CurrQty, gf_Prev, gf_PrevQty and gf_Curr are the group totals
                                ' of quantity, weight, cases and net amount, written to columns 1
                                ' to 4 in that order.
                                If subtotgrpcnt > 1 Then
                                    mflxgrid1.Rows = mflxgrid1.Rows + 1
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 0, UCase(Car6) & " TOTAL : " & subtotgrpcnt)
                                    ' Row and Col select one cell so that CellFontBold affects
                                    ' only that cell. Each numeric cell is selected in turn after
                                    ' its text is set.
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 0
                                    mflxgrid1.CellFontBold = True
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 1, Format(gf_CurrQty, ""))
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 1
                                    mflxgrid1.CellFontBold = True
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 2, Format(gf_Prev, "#0.00"))
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 2
                                    mflxgrid1.CellFontBold = True
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 3, Format(gf_PrevQty, "#0.00"))
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 3
                                    mflxgrid1.CellFontBold = True
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 4, Format(gf_Curr, "#0.00"))
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 4
                                    mflxgrid1.CellFontBold = True
                                End If
                            End If
                            ' For example, a brand with rows for Jan, Feb and Mar gets BRAND TOTAL
                            ' : 3 with the three months added together. A brand with one month
                            ' gets no total row.
                            If subtotbrandcnt > 1 Then
                                mflxgrid1.Rows = mflxgrid1.Rows + 1
                                mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 0, "BRAND TOTAL : " & subtotbrandcnt)
                                mflxgrid1.Row = mflxgrid1.Rows - 1
                                mflxgrid1.Col = 0
                                mflxgrid1.CellFontBold = True

                                mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 1, Format(tot1, ""))
                                mflxgrid1.Row = mflxgrid1.Rows - 1
                                mflxgrid1.Col = 1
                                mflxgrid1.CellFontBold = True
                                mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 2, Format(tot2, "#0.00"))
                                mflxgrid1.Row = mflxgrid1.Rows - 1
                                mflxgrid1.Col = 2
                                mflxgrid1.CellFontBold = True
                                mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 3, Format(tot3, "#0.00"))
                                mflxgrid1.Row = mflxgrid1.Rows - 1
                                mflxgrid1.Col = 3
                                mflxgrid1.CellFontBold = True
                                mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 4, Format(tot4, "#0.00"))
                                mflxgrid1.Row = mflxgrid1.Rows - 1
                                mflxgrid1.Col = 4
                                mflxgrid1.CellFontBold = True
                                mflxgrid1.Row = mflxgrid1.Rows - 1
                                ' This loop makes every column of the total row bold again, over
                                ' however many columns the grid has.
                                For j = 0 To mflxgrid1.get_Cols - 1
                                    mflxgrid1.Col = j
                                    mflxgrid1.CellFontBold = True
                                Next
                            End If
                            mflxgrid1.Rows = mflxgrid1.Rows + 1
                            ' The brand heading row carries only the name in column 0, and its
                            ' numeric columns stay empty.
                            mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 0, rsTemp4.Fields("Brand").Value)
                            mflxgrid1.Row = mflxgrid1.Rows - 1
                            mflxgrid1.Col = 0
                            mflxgrid1.CellBackcolor = Color.Yellow
                            varbrand = rsTemp4.Fields("Brand").Value
                            ' All brand and group totals and counts are reset here. PrevMonth is
                            ' cleared so that the first group under the new brand always gets its
                            ' heading, even when its name equals the last group of the previous
                            ' brand.
                            tot1 = 0
                            tot2 = 0
                            tot3 = 0
                            tot4 = 0
                            gf_CurrQty = 0
                            gf_Prev = 0
                            gf_PrevQty = 0
                            gf_Curr = 0
                            subtotgrpcnt = 0
                            PrevMonth = ""
                            subtotbrandcnt = 0
                            ' fincnt counts brand headings and later decides whether a grand total
                            ' is shown.
                            fincnt = fincnt + 1
                            mflxgrid1.Row = mflxgrid1.Rows - 1
                            mflxgrid1.Col = 0
                            mflxgrid1.CellBackColor = Color.Yellow
                            mflxgrid1.CellFontBold = True
                        End If
                        If Mgroup = True Then
                            ' CurrMonth and PrevMonth hold group names here and are compared after
                            ' trimming spaces. Names that differ only in leading or trailing
                            ' spaces count as the same group.
                            CurrMonth = rsTemp4.Fields("groupname").Value
                            If LTrim(RTrim(CurrMonth)) <> LTrim(RTrim(PrevMonth)) Then
                                PrevMonth = CurrMonth
                                ' The group that just ended gets its subtotal before the new
                                ' group's heading, under the same more-than-one-row rule.
                                If subtotgrpcnt > 1 Then
                                    mflxgrid1.Rows = mflxgrid1.Rows + 1
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 0, UCase(Car6) & " TOTAL : " & subtotgrpcnt)
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 0
                                    mflxgrid1.CellFontBold = True
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 1, Format(gf_CurrQty, ""))
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 1
                                    mflxgrid1.CellFontBold = True
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 2, Format(gf_Prev, "#0.00"))
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 2
                                    mflxgrid1.CellFontBold = True
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 3, Format(gf_PrevQty, "#0.00"))
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 3
                                    mflxgrid1.CellFontBold = True
                                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 4, Format(gf_Curr, "#0.00"))
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                    mflxgrid1.Col = 4
                                    mflxgrid1.CellFontBold = True
                                    mflxgrid1.Row = mflxgrid1.Rows - 1
                                End If
                                ' The group heading is bold, with a yellow cell in column 0, one
                                ' level below the brand heading.
                                mflxgrid1.Rows = mflxgrid1.Rows + 1
                                mflxgrid1.Row = mflxgrid1.Rows - 1
                                mflxgrid1.Col = 0
                                mflxgrid1.CellFontBold = True
                                mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 0, rsTemp4.Fields("groupname").Value)
                                mflxgrid1.Row = mflxgrid1.Rows - 1
                                mflxgrid1.Col = 0
                                mflxgrid1.CellBackcolor = Color.Yellow
                                ' Group totals start again from zero for the new group.
                                gf_CurrQty = 0
                                gf_Prev = 0
                                gf_PrevQty = 0
                                gf_Curr = 0
                                subtotgrpcnt = 0
                            End If
                        End If
                    End If
                    ' Every record gives one detail row, labelled with its month name such as Mar
                    ' 2012. Its values are added to the brand, grand and group totals at the same
                    ' time.
                    mflxgrid1.Rows = mflxgrid1.Rows + 1
                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 0, rsTemp4.Fields("monthname").Value)
                    ' Format with an empty pattern prints the quantity in general form without
                    ' fixed decimals. Weight, cases and amount use #0.00, so 1234.5 becomes
                    ' 1234.50 and 0.256 becomes 0.26.
                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 1, Format(rsTemp4.Fields("totQty").Value, ""))
                    tot1 = tot1 + rsTemp4.Fields("totQty").Value
                    tot5 = tot5 + rsTemp4.Fields("totQty").Value
                    gf_CurrQty = gf_CurrQty + rsTemp4.Fields("totQty").Value
                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 2, Format(rsTemp4.Fields("totWeight").Value, "#0.00"))
                    ' ADO field names are not case-sensitive, so totweight and totWeight read the
                    ' same column.
                    tot2 = tot2 + rsTemp4.Fields("totweight").Value
                    tot6 = tot6 + rsTemp4.Fields("totWeight").Value
                    gf_Prev = gf_Prev + rsTemp4.Fields("totweight").Value
                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 3, Format(rsTemp4.Fields("totcases").Value, "#0.00"))
                    tot3 = tot3 + rsTemp4.Fields("totCases").Value
                    tot7 = tot7 + rsTemp4.Fields("totCases").Value
                    gf_PrevQty = gf_PrevQty + rsTemp4.Fields("totCases").Value
                    mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 4, Format(rsTemp4.Fields("netamt").Value, "#0.00"))
                    tot4 = tot4 + rsTemp4.Fields("NetAmt").Value
                    tot8 = tot8 + rsTemp4.Fields("NetAmt").Value
                    gf_Curr = gf_Curr + rsTemp4.Fields("NetAmt").Value
                    subtotbrandcnt = subtotbrandcnt + 1
                    subtotgrpcnt = subtotgrpcnt + 1
                    rsTemp4.MoveNext()
                Loop

                ' After the last record, the open group and brand have not been closed by a
                ' change, so their subtotals are written here under the same count rules.
                If isGroup = True Then
                    If Mgroup = True And subtotgrpcnt > 1 Then
                        mflxgrid1.Rows = mflxgrid1.Rows + 1
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 0, UCase(Car6) & " TOTAL : " & subtotgrpcnt)
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 0
                        mflxgrid1.CellFontBold = True
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 1, Format(gf_CurrQty, ""))
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 1
                        mflxgrid1.CellFontBold = True
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 2, Format(gf_Prev, "#0.00"))
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 2
                        mflxgrid1.CellFontBold = True
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 3, Format(gf_PrevQty, "#0.00"))
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 3
                        mflxgrid1.CellFontBold = True
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 4, Format(gf_Curr, "#0.00"))
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 4
                        mflxgrid1.CellFontBold = True
                    End If
                    If subtotbrandcnt > 1 Then
                        mflxgrid1.Rows = mflxgrid1.Rows + 1
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 0, "BRAND TOTAL : " & subtotbrandcnt)
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 0
                        mflxgrid1.CellFontBold = True

                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 1, Format(tot1, ""))
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 1
                        mflxgrid1.CellFontBold = True
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 2, Format(tot2, "#0.00"))
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 2
                        mflxgrid1.CellFontBold = True
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 3, Format(tot3, "#0.00"))
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 3
                        mflxgrid1.CellFontBold = True
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 1, 4, Format(tot4, "#0.00"))
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        mflxgrid1.Col = 4
                        mflxgrid1.CellFontBold = True
                        mflxgrid1.Row = mflxgrid1.Rows - 1
                        For j = 0 To mflxgrid1.get_Cols - 1
                            mflxgrid1.Col = j
                            mflxgrid1.CellFontBold = True
                        Next
                    End If
                    ' The grand total appears only when more than one brand was listed. Three rows
                    ' are added and the total is written at Rows - 2, leaving a blank row on each
                    ' side: with 20 rows before, rows 20 and 22 stay blank and the total goes on
                    ' row 21.
                    If fincnt > 1 Then
                        mflxgrid1.Rows = mflxgrid1.Rows + 3
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 0, "GRAND TOTAL : " & fincnt)
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 1, Format(tot5, ""))
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 2, Format(tot6, "#0.00"))
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 3, Format(tot7, "#0.00"))
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 4, Format(tot8, "#0.00"))
                        mflxgrid1.Row = mflxgrid1.Rows - 2
                        For j = 0 To mflxgrid1.get_Cols - 1
                            mflxgrid1.Col = j
                            mflxgrid1.CellFontBold = True

                            mflxgrid1.CellBackColor = Color.Yellow
                        Next
                    End If
                Else
                    ' Without grouping, cnt3 is the number of month rows, so the label reads for
                    ' example TOTAL: 6. A single month shows no total.
                    If cnt3 > 1 Then
                        mflxgrid1.Rows = mflxgrid1.Rows + 3
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 0, "TOTAL: " & cnt3)
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 1, Format(tot5, ""))
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 2, Format(tot6, "#0.00"))
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 3, Format(tot7, "#0.00"))
                        mflxgrid1.set_TextMatrix(mflxgrid1.Rows - 2, 4, Format(tot8, "#0.00"))
                        mflxgrid1.Row = mflxgrid1.Rows - 2
                        For j = 0 To mflxgrid1.get_Cols - 1
                            mflxgrid1.Col = j
                            mflxgrid1.CellFontBold = True
                            mflxgrid1.CellBackColor = Color.Yellow
                        Next
                    End If
                End If
            End If
            ' A grid holding only the header gets one empty row, so that one row remains below the
            ' fixed header.
            If mflxgrid1.Rows = 1 Then mflxgrid1.Rows = mflxgrid1.Rows + 1
            ' Row 0 is frozen as the header.
            mflxgrid1.FixedRows = 1
            ' The cursor starts on column 1 of the first data row. That is row 2 when grouped,
            ' because row 1 is the blank spacer.
            mflxgrid1.Col = 1
            If isGroup Then
                mflxgrid1.Row = 2
            Else
                mflxgrid1.Row = 1
            End If
            ' Only the local late-bound reference is dropped. The control on the form keeps its
            ' contents.
            mflxgrid1 = Nothing
            ' The log entry takes the form caption and the first 200 characters of the title
            ' label, which by now includes the date range.
            WriteUserlog((.Text), Mid(.Label3.Text, 1, 200), constring, loginoperator)
            ' When there were no records, pmsSetProcess was never called and Pmsproces is still 0
            ' here.
            Call pmsCloseProcess(Pmsproces)
            If Not IsNothing(rsTemp4) Then
                ' State 1 is adStateOpen, so a recordset that failed to open is not closed again.
                If rsTemp4.State = 1 Then
                    rsTemp4.Close()
                End If
                rsTemp4 = Nothing
            End If
        End With
        cn4a.Close()
        rsTemp4 = Nothing
        ' GC.Collect forces a full collection after the connection is closed and the recordset
        ' reference is released.
        GC.Collect()
    End Sub


End Class
