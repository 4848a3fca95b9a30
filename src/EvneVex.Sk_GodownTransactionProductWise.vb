' Builds a godown-wise stock ledger in the form's MSHFlexGrid for a date range, reading through
' one ADODB connection opened from the given connection string. For each godown picked by number,
' it unions twenty-three transaction queries filtered by that godown's name. Ten of these queries
' are tagged 'A' for stock coming in and thirteen are tagged 'B' for stock going out. It then
' walks the combined rows, writing a yellow product header with the opening stock whenever the
' product name changes, followed by one row per document with in and out quantities and a running
' product balance. Opening stock, in and out totals, and amounts accumulate across every godown
' and feed a closing T.Balance row. A progress bar wraps the work and can end it early, and a
' user-log entry is written once the grid is complete.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports ADODB
Partial Public Class EvneVex


    ''' <summary>
    ''' Two forms of the date range are taken. p_Dt1 and p_Dt2 are text pasted between # delimiters
    ''' into each query's Between filter, which includes both ends. cdt1 and cdt2 are Date values
    ''' used for the caption, and cdt1 is also the date handed to the opening-stock lookup. P_TCOM
    ''' is pasted into an SQL IN list of GODOWNNO values, so it must already be text that forms a
    ''' valid list. LetterFormat 0 shows the form; any other value keeps it hidden while the grid is
    ''' still filled.
    ''' </summary>
    Public Sub Sk_GodownTransactionProductWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' While this is in effect, a statement that raises an error is skipped and execution
        ' continues at the next one. A failing connection, query or grid call therefore does not
        ' stop the report, and any variable that statement would have set keeps its earlier value.
        On Error Resume Next
        Dim AmtFigure As Object
        Dim MyDemoObj As New clsPmsErrorLog
        ' This single connection serves the godown list and every per-godown transaction query; it
        ' is closed near the end of the routine.
        Dim [MyBase] As New ADODB.Connection
        [MyBase].Open(constring)
        Dim NSn As Integer
        Dim Column As Integer
        Dim Godn As String
        Dim GodnSql As String
        Dim GodownQry As String
        Dim PrvProduct As String
        Dim CurProduct As String
        Dim AllQry As String
        Dim SaleQry As String
        Dim PackQry As String
        Dim SampleQry As String
        Dim TransferOutQry As String
        Dim ShortQry As String
        Dim BreakQry As String
        Dim HoldQry As String
        Dim ReleaseQry As String
        Dim ROutQry As String
        Dim DebitQry As String
        Dim SurplusQry As String
        Dim PurchaseQry As String
        Dim ChallanQry As String
        Dim CreditQry As String
        Dim TransferInQry As String
        Dim RInQry As String
        Dim SaleRetQry As String
        Dim PackRetQry As String
        Dim TransferOutRetQry As String
        Dim PurRetQry As String
        Dim TransferInRetQry As String
        Dim StrInQry As String
        Dim StrOutQry As String
        ' Per-row figures: inqty, TInQty and InRepl hold the row's inward quantity, free and
        ' replacement, and grpTot is their sum. Outqty, OutFree, OutRepl and PrevTot are the
        ' outward counterparts. All of them are zeroed before each transaction row is processed.
        Dim PrevTot As Double
        Dim OutRepl As Double
        Dim OutFree As Double
        Dim Outqty As Double
        Dim InRepl As Double
        Dim grpTot As Double
        Dim TInQty As Double
        Dim inqty As Double
        ' GrandTot is the running balance of the current product. It is zeroed only when the
        ' product changes, so it accumulates across that product's consecutive rows.
        Dim GrandTot As Double
        Dim tr As Double
        Dim TRepl As Double
        Dim TFree As Double
        ' TransRst is reopened once per godown for the union query; GodownRst holds the list of
        ' godowns chosen through P_TCOM.
        Dim TransRst As New ADODB.Recordset
        Dim GodownRst As New ADODB.Recordset

        ' Hiding the form still lets the grid be filled, so the result can be used without
        ' displaying it.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' Dates are shown with a two-digit year, e.g. 5 April of a year ending in 24 appears as
        ' 05/04/24.
        myform.Label3.Text = "Godown Wise Stock Ledger From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy") & ",  Godown :  " & Godn
        myform.Text = "|| Godown Wise Stock Ledger (Special Report) ||"

        Dim vopQty As Double
        ' progressiveBal, InTotal, OuTotal and GrandAmount are never reset inside the loops, so
        ' they sum over every product of every godown and are written only to the final T.Balance
        ' row.
        Dim progressiveBal As Double
        Dim InTotal As Double
        Dim OuTotal As Double
        Dim GrandAmount As Double

        With myform
            ' Clear empties every cell and Rows = 1 keeps only row 0, which then receives the
            ' column captions.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1

            ' There are fifteen columns, indexed 0 to 14. Each block below sets a column's caption
            ' in row 0, its width, and its alignment for the body and the fixed row.
            .MSHFlexGrid1.set_Cols(15)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
            .MSHFlexGrid1.set_ColWidth(0, 1100)
            ' Alignment 1 is left-centre in the MSHFlexGrid alignment constants. The numeric
            ' columns from OP QTY onward use 7, right-centre, so the figures line up.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            ' Column 1 holds the godown name on godown header rows, the product name on product
            ' header rows, and the prefixed document number on transaction rows.
            .MSHFlexGrid1.set_TextMatrix(0, 1, "GODOWN / PRODUCT / NO")
            .MSHFlexGrid1.set_ColWidth(1, 2500)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            ' OP QTY is filled only on a product header row, with the opening stock returned for
            ' that product and godown.
            .MSHFlexGrid1.set_TextMatrix(0, 2, "OP QTY")
            .MSHFlexGrid1.set_ColWidth(2, 1200)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "IN QTY")
            .MSHFlexGrid1.set_ColWidth(3, 1200)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "FREE")
            .MSHFlexGrid1.set_ColWidth(4, 1000)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "RPL")
            .MSHFlexGrid1.set_ColWidth(5, 1000)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "IN TOTAL")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "OUT QTY")
            .MSHFlexGrid1.set_ColWidth(7, 1200)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "FREE")
            .MSHFlexGrid1.set_ColWidth(8, 1000)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "RPL")
            .MSHFlexGrid1.set_ColWidth(9, 1000)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 10, "OUT TOTAL")
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

            ' PROD BALANCE shows GrandTot after each transaction row, the product's running
            ' balance.
            .MSHFlexGrid1.set_TextMatrix(0, 11, "PROD BALANCE")
            .MSHFlexGrid1.set_ColWidth(11, 1600)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(11, 7)

            ' CASES takes whatever RG_ReturnNoCase returns for the row's document number.
            .MSHFlexGrid1.set_TextMatrix(0, 12, "CASES")
            .MSHFlexGrid1.set_ColWidth(12, 1100)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(12, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 13, "RATE")
            .MSHFlexGrid1.set_ColWidth(13, 1200)
            .MSHFlexGrid1.set_ColAlignment(13, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(13, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 14, "AMT")
            .MSHFlexGrid1.set_ColWidth(14, 1600)
            .MSHFlexGrid1.set_ColAlignment(14, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(14, 7)

            ' Godn starts as the raw P_TCOM text and is replaced by each godown's name inside the
            ' loop.
            Godn = P_TCOM
            ' Reading Rows and then adding one leaves Column as the index of the newly appended
            ' last row. The same two-step pattern appears wherever a row is added; here it leaves
            ' a blank row under the captions.
            Column = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = Column + 1
            ' The progress bar is shown before any query runs. The later JK_ReSetProgressbar
            ' checks refer to it.
            Call JK_ShowProgressbar("Godown Wise Stock Ledger ", "Preparing...", myform, 0, 0, "")
            ' Godown numbers select the rows and names order them. Every transaction query
            ' afterwards filters on the godown name, not the number.
            GodownQry = "SELECT GODOWN.GODOWNNAME, GODOWN.GODOWNNO FROM GODOWN where GODOWN.GODOWNNO IN(" & P_TCOM & ")  ORDER BY GODOWNNAME"
            GodownRst = Nothing
            GodownRst = New ADODB.Recordset
            ' A static cursor gives a usable RecordCount and EOF for the loop below.
            GodownRst.Open(GodownQry, [MyBase], ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            While GodownRst.EOF = False
                Column = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = Column + 1
                ' CellFontBold and CellBackColor act on the cell chosen by Row and Col, so both
                ' are set first to make the godown name cell bold and yellow.
                .MSHFlexGrid1.Row = Column
                .MSHFlexGrid1.Col = 1

                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(Column, 1, GodownRst.Fields("GODOWNNAME").Value)
                Godn = GodownRst.Fields("GODOWNNAME").Value
                ' The name is trimmed to match the ltrim(rtrim(...)) applied to each Godownname
                ' column, and single quotes are doubled so the name can sit inside an SQL string
                ' literal, e.g. A'S becomes A''S.
                GodnSql = Replace(LTrim(RTrim(Godn)), "'", "''")

                ' A True return from the progress-bar check leaves the routine at once, skipping
                ' the remaining godowns, the totals row, the user log and the progress-bar close.
                If JK_ReSetProgressbar("Godown Wise Stock Ledger ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                ' Every query returns the same ten columns in the same order: Type, Sno, Sdate,
                ' Pno1, Product, Qty, Free, Rpl, Rate and Amount. Rows are grouped per document,
                ' product and rate, so one document carrying a product at two rates yields two
                ' rows. Amount is (quantity + free + replacement) × rate summed, e.g. 10 + 2 + 0
                ' at rate 5 gives 60.
                SaleQry = "SELECT 'B' As Type,'SALE-' + Sale.Invno As Sno,Sale.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(saledetail.quantity) As Qty,Sum(saledetail.freequantity) As Free,Sum(saledetail.repQty) As Rpl,saledetail.Rate,Sum((saledetail.Quantity + saledetail.freequantity + saledetail.repQty) * SaleDetail.rate) As Amount FROM (Sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN PRoduct On Saledetail.Pno1 = Product.Pno1 Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Saledetail.Godownname)) = '" & GodnSql & "' Group By Sale.Invno,Sale.Invdate,Product.Pno1,Product.Pname,saledetail.rate"
                PackQry = "SELECT 'B' As Type,'PACK-' + Pack.Invno As Sno,Pack.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Packdetail.quantity) As Qty,Sum(Packdetail.freequantity) As Free,Sum(Packdetail.repqty) As Rpl,Packdetail.Rate, Sum((Packdetail.Quantity + Packdetail.freequantity + Packdetail.repQty) * Packdetail.rate) As Amount FROM (Pack INNER JOIN Packdetail ON Pack.invno = Packdetail.invno) INNER JOIN PRoduct On Packdetail.Pno1 = Product.Pno1 Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Packdetail.Godownname)) = '" & GodnSql & "' Group By Pack.Invno,Pack.Invdate,Product.Pno1,Product.Pname,Packdetail.rate"
                ' Sample, shortage, breakage, hold, release, replace-out, surplus, challan,
                ' credit, debit, replace-in and all return queries put the constant '0' in Rpl.
                ' Their Amount therefore covers only quantity and free.
                SampleQry = "SELECT 'B' As Type,'SMP-' + Sample.Invno As Sno,Sample.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Sampledetail.quantity) As Qty,Sum(Sampledetail.freequantity) As Free,'0' As Rpl, Sampledetail.Rate,Sum((Sampledetail.quantity + Sampledetail.freequantity) * Sampledetail.Rate) As Amount FROM (Sample INNER JOIN Sampledetail ON Sample.invno = Sampledetail.invno) INNER JOIN PRoduct On Sampledetail.Pno1 = Product.Pno1 Where Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Sampledetail.Godownname)) = '" & GodnSql & "' Group By Sample.Invno,Sample.Invdate,Product.Pno1,Product.Pname,Sampledetail.Rate"
                TransferOutQry = "SELECT 'B' As Type,'TOUT-' + Transferout.Invno As Sno,Transferout.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Transferoutdetail.quantity) As Qty,Sum(Transferoutdetail.freequantity) As Free,Sum(Transferoutdetail.repqty) As Repl,Transferoutdetail.rate,Sum((Transferoutdetail.quantity + Transferoutdetail.freequantity + Transferoutdetail.repqty) * Transferoutdetail.rate) As Amount FROM (Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN PRoduct On Transferoutdetail.Pno1 = Product.Pno1 Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Transferoutdetail.Godownname)) = '" & GodnSql & "' Group By Transferout.Invno,Transferout.Invdate,Product.Pno1,Product.Pname,Transferoutdetail.rate"
                ' Str on a numeric Invno yields a leading space for positive numbers, which the
                ' trim removes before prefixing, e.g. 45 becomes SHRT-45.
                ShortQry = "SELECT 'B' As Type,'SHRT-' + Ltrim(Rtrim(Str(Shortage.Invno))) As Sno,Shortage.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Shortagedetail.quantity) As Qty,Sum(Shortagedetail.freequantity) As Free,'0' As Rpl,Shortagedetail.rate,Sum((Shortagedetail.quantity + Shortagedetail.freequantity) * Shortagedetail.rate) As Amount FROM (Shortage INNER JOIN Shortagedetail ON Shortage.invno = Shortagedetail.invno) INNER JOIN PRoduct On Shortagedetail.Pno1 = Product.Pno1 Where Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Shortagedetail.Godownname)) = '" & GodnSql & "' Group By Shortage.Invno,Shortage.Invdate,Product.Pno1,Product.Pname,Shortagedetail.rate"
                BreakQry = "SELECT 'B' As Type,'BRK-' + Ltrim(Rtrim(Str(Breakage.Invno))) As Sno,Breakage.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Breakagedetail.quantity) As Qty,Sum(Breakagedetail.freequantity) As Free,'0' As Rpl,Breakagedetail.rate,Sum((Breakagedetail.quantity + Breakagedetail.freequantity ) * Breakagedetail.rate) As Amount FROM (Breakage INNER JOIN Breakagedetail ON Breakage.invno = Breakagedetail.invno) INNER JOIN PRoduct On Breakagedetail.Pno1 = Product.Pno1 Where Breakage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Breakagedetail.Godownname)) = '" & GodnSql & "' Group By Breakage.Invno,Breakage.Invdate,Product.Pno1,Product.Pname,Breakagedetail.rate"
                HoldQry = "SELECT 'B' As Type,'HOLD-' + Ltrim(Rtrim(Str(Hold.Invno))) As Sno,Hold.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Holddetail.quantity) As Qty,Sum(Holddetail.freequantity) As Free,'0' As Rpl,Holddetail.rate,Sum((Holddetail.quantity + Holddetail.freequantity ) * Holddetail.rate) As Amount FROM (Hold INNER JOIN Holddetail ON Hold.invno = Holddetail.invno) INNER JOIN PRoduct On Holddetail.Pno1 = Product.Pno1 Where Hold.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Holddetail.Godownname)) = '" & GodnSql & "' Group BY Hold.Invno,Hold.Invdate,Product.Pno1,Product.Pname,Holddetail.rate"
                ReleaseQry = "SELECT 'B' As Type,'RLS-' + Ltrim(Rtrim(Str(Release.Invno))) As Sno,Release.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Releasedetail.quantity) As Qty,Sum(Releasedetail.freequantity) As Free,'0' As Rpl,Releasedetail.rate,Sum((Releasedetail.quantity + Releasedetail.freequantity ) * Releasedetail.rate) As Amount FROM (Release INNER JOIN Releasedetail ON Release.invno = Releasedetail.invno) INNER JOIN PRoduct On Releasedetail.Pno1 = Product.Pno1 Where Release.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Releasedetail.Godownname)) = '" & GodnSql & "' Group By Release.Invno,Release.Invdate,Product.Pno1,Product.Pname,Releasedetail.rate"
                ' Queries joined through Party on Product.Company are inner joins. They only count
                ' products whose Company matches some Party.Pcode.
                ROutQry = "SELECT 'B' As Type,'ROUT-' + Ltrim(Rtrim(Str(Replaceout.Invno))) As Sno,Replaceout.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Replaceoutdetail.quantity) As Qty,Sum(Replaceoutdetail.freequantity) As Free,'0' As Rpl,Replaceoutdetail.rate,Sum((Replaceoutdetail.quantity + Replaceoutdetail.freequantity ) * Replaceoutdetail.rate) As Amount FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceoutdetail ON product.pno1 = Replaceoutdetail.pno1) INNER JOIN Replaceout ON Replaceoutdetail.invno = Replaceout.invno Where Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Replaceoutdetail.Godownname)) = '" & GodnSql & "' Group By Replaceout.Invno,Replaceout.Invdate,Product.Pno1,Product.Pname,Replaceoutdetail.rate"
                ' Debit, credit and replace-in rows count only detail lines whose Status is 'F'.
                ' They read quantityfree and rate1 in place of the freequantity and rate used
                ' elsewhere.
                DebitQry = "SELECT 'B' As Type,'DBT-' + Debit.Creditno As Sno,Debit.Creditdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Debitdetail.quantity) As Qty,Sum(Debitdetail.quantityfree) As Free,'0' As Rpl,(Debitdetail.rate1) As Rate,Sum((Debitdetail.quantity + Debitdetail.quantityfree ) * Debitdetail.rate1) As Amount FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Debitdetail ON product.pno1 = Debitdetail.pno1) INNER JOIN Debit ON Debitdetail.creditno = Debit.creditno Where Debitdetail.Status = 'F' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Debitdetail.Godownname)) = '" & GodnSql & "' Group By Debit.Creditno,Debit.Creditdate,Product.Pno1,Product.Pname,Debitdetail.rate1"
                ' From here on the queries are tagged 'A' and are added to the inward columns,
                ' except the purchase-return, transfer-in-return and stock-transfer-out queries,
                ' which stay 'B'.
                SurplusQry = "SELECT 'A' As Type,'SUR-' + Ltrim(Rtrim(Str(Surplus.Invno))) As Sno,Surplus.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Surplusdetail.quantity) As Qty,Sum(Surplusdetail.freequantity) As Free,'0' As Rpl,Surplusdetail.rate,Sum((Surplusdetail.quantity + Surplusdetail.freequantity) * Surplusdetail.rate) As Amount FROM (Surplus INNER JOIN Surplusdetail ON Surplus.invno = Surplusdetail.invno) INNER JOIN PRoduct On Surplusdetail.Pno1 = Product.Pno1 Where Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Surplusdetail.Godownname)) = '" & GodnSql & "' Group By Surplus.Invno,Surplus.Invdate,Product.Pno1,Product.Pname,Surplusdetail.rate"
                PurchaseQry = "SELECT 'A' As Type,'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Purchasedetail.Qtybilled) As Qty,Sum(Purchasedetail.qtyfree) As Free,Sum(Purchasedetail.qtyrepl) As Repl,Purchasedetail.Purchaserate,Sum((Purchasedetail.Qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) * Purchasedetail.Purchaserate) As Amount FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Purchasedetail ON product.pno1 = Purchasedetail.pno1) INNER JOIN Purchase ON Purchasedetail.Sno = Purchase.Sno Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Purchasedetail.Godownname)) = '" & GodnSql & "' Group By Purchase.Sno,Purchase.Sdate,Product.Pno1,Product.Pname,Purchasedetail.Purchaserate"
                ChallanQry = "SELECT 'A' As Type,'CHLN-' + Challan.Sno As Sno,Challan.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Challandetail.Qtybilled) As Qty,Sum(Challandetail.qtyfree) As Free,'0' As Rpl,Challandetail.salerate,Sum((Challandetail.Qtybilled + Challandetail.qtyfree) * Challandetail.salerate) As Amount FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Challandetail ON product.pno1 = Challandetail.pno1) INNER JOIN Challan ON Challandetail.Sno = Challan.Sno Where Challan.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Challandetail.Godownname)) = '" & GodnSql & "' Group By Challan.Sno,Challan.Sdate,Product.Pno1,Product.Pname,Challandetail.salerate"
                CreditQry = "SELECT 'A' As Type,'CDT-' + Credit.Creditno As Sno,Credit.Creditdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(creditdetail.quantity) As Qty,Sum(creditdetail.quantityfree) As Free,'0' As Rpl,(creditdetail.rate1) as Rate,Sum((creditdetail.quantity + creditdetail.quantityfree ) * creditdetail.rate1) As Amount FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN creditdetail ON product.pno1 = creditdetail.pno1) INNER JOIN credit ON creditdetail.creditno = credit.creditno Where Creditdetail.Status = 'F' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Creditdetail.Godownname)) = '" & GodnSql & "' Group By Credit.Creditno,Credit.Creditdate,Product.Pno1,Product.Pname,creditdetail.rate1"
                TransferInQry = "SELECT 'A' As Type,'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Transferindetail.Qtybilled) As Qty,Sum(Transferindetail.qtyfree) As Free,Sum(Transferindetail.qtyrepl) As Rpl,Transferindetail.Purchaserate,Sum((Transferindetail.Qtybilled + Transferindetail.qtyfree + Transferindetail.qtyrepl) * Transferindetail.Purchaserate) As Amount FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferindetail ON product.pno1 = Transferindetail.pno1) INNER JOIN Transferin ON Transferindetail.Sno = Transferin.Sno Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Transferindetail.Godownname)) = '" & GodnSql & "' Group By Transferin.Sno,Transferin.Sdate,Product.Pno1,Product.Pname,Transferindetail.Purchaserate"
                RInQry = "SELECT 'A' As Type,'RIN-' + Ltrim(Rtrim(Str(Replacein.Creditno))) As Sno,Replacein.Creditdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Replaceindetail.quantity) As Qty,Sum(Replaceindetail.quantityfree) As Free,'0' As Rpl,(Replaceindetail.rate1) As Rate,Sum((Replaceindetail.quantity + Replaceindetail.quantityfree) * Replaceindetail.rate1) As Amount FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceindetail ON product.pno1 = Replaceindetail.pno1) INNER JOIN Replacein ON Replaceindetail.creditno = Replacein.creditno Where Replaceindetail.Status = 'F' And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Replaceindetail.Godownname)) = '" & GodnSql & "' Group By Replacein.Creditno,Replacein.Creditdate,Product.Pno1,Product.Pname,Replaceindetail.rate1"
                ' Sales returns are joined to Sale by Creditno = Invno. They are therefore dated
                ' by and filtered on the original sale's Invdate and labelled SALE- like the sale
                ' itself, but counted as inward.
                SaleRetQry = "SELECT 'A' As Type,'SALE-' + Sale.Invno As Sno,Sale.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Salesreturndetail.quantity) As Qty,Sum(Salesreturndetail.quantityfree) As Free,'0' As Rpl,(Salesreturndetail.rate1) As Rate,Sum((Salesreturndetail.quantity + Salesreturndetail.quantityfree) * Salesreturndetail.rate1) As Amount FROM (Sale INNER JOIN Salesreturndetail ON sale.invno = Salesreturndetail.Creditno) INNER JOIN PRoduct On Salesreturndetail.Pno1 = Product.Pno1 Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Salesreturndetail.Godownname)) = '" & GodnSql & "' Group By Sale.Invno,Sale.Invdate,Product.Pno1,Product.Pname,Salesreturndetail.rate1"
                PackRetQry = "SELECT 'A' As Type,'PACK-' + Pack.Invno As Sno,Pack.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Packreturndetail.quantity) As Qty,Sum(Packreturndetail.quantityfree) As Free,'0' As Rpl,(Packreturndetail.rate1) As Rate,Sum((Packreturndetail.quantity + Packreturndetail.quantityfree) * Packreturndetail.rate1) As Amount FROM (Pack INNER JOIN Packreturndetail ON Pack.invno = Packreturndetail.Creditno) INNER JOIN PRoduct On Packreturndetail.Pno1 = Product.Pno1 Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Packreturndetail.Godownname)) = '" & GodnSql & "' Group By Pack.Invno,Pack.Invdate,Product.Pno1,Product.Pname,Packreturndetail.rate1"
                TransferOutRetQry = "SELECT 'A' As Type,'TOUT-' + Transferout.Invno As Sno,Transferout.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(toutreturndetail.quantity) As Qty,Sum(toutreturndetail.quantityfree) As Free,'0' As Rpl,(toutreturndetail.rate1) As Rate,Sum((toutreturndetail.quantity + toutreturndetail.quantityfree ) * toutreturndetail.rate1) As Amount FROM (Transferout INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.Creditno) INNER JOIN PRoduct On toutreturndetail.Pno1 = Product.Pno1 Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(toutreturndetail.Godownname)) = '" & GodnSql & "' Group By Transferout.Invno,Transferout.Invdate,Product.Pno1,Product.Pname,toutreturndetail.rate1"
                ' Purchase and transfer-in returns are dated by the original document's Sdate and
                ' labelled like it, but tagged 'B' so they reduce stock.
                PurRetQry = "SELECT 'B' As Type,'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(PurReturnDetail.Quantity) As Qty,Sum(PurReturnDetail.Quantityfree ) As Free,'0' As Rpl,(PurReturnDetail.rate1) As Rate,Sum((PurReturnDetail.Quantity + PurReturnDetail.Quantityfree ) * PurReturnDetail.rate1) As Amount FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) INNER JOIN Purchase ON PurReturnDetail.Creditno = Purchase.Sno Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(PurReturnDetail.Godownname)) = '" & GodnSql & "' Group By Purchase.Sno,Purchase.Sdate,Product.Pno1,Product.Pname,PurReturnDetail.rate1"
                TransferInRetQry = "SELECT 'B' As Type,'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(TinReturnDetail.Quantity) As Qty,Sum(TinReturnDetail.Quantityfree) As Free,'0' As Rpl,(TinReturnDetail.rate1) As Rate,Sum((TinReturnDetail.Quantity + TinReturnDetail.Quantityfree) * TinReturnDetail.rate1) As Amount FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) INNER JOIN Transferin ON TinReturnDetail.Creditno = Transferin.Sno Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(TinReturnDetail.Godownname)) = '" & GodnSql & "' Group By Transferin.Sno,Transferin.Sdate,Product.Pno1,Product.Pname,TinReturnDetail.rate1"
                ' A stock transfer counts as inward for the godown named in ToGno and as outward
                ' for the one in FromGno. Free, rate and amount are the constant '0', so these
                ' rows move quantity only.
                StrInQry = "SELECT 'A' As Type,'STRIN-' + Ltrim(Rtrim(Str(StockTransfer.TransferNo))) As Sno,StockTransfer.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(StockTransfer.Quantity) As Qty,'0' As Free,'0' As Rpl,'0' As Rate,'0' As Amount FROM StockTransfer INNER JOIN Product On StockTransfer.Pno1 = Product.Pno1 Where StockTransfer.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(StockTransfer.ToGno)) = '" & GodnSql & "' Group By StockTransfer.TransferNo,StockTransfer.Sdate,Product.Pno1,Product.Pname"
                StrOutQry = "SELECT 'B' As Type,'STROUT-' + Ltrim(Rtrim(Str(StockTransfer.TransferNo))) As Sno,StockTransfer.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(StockTransfer.Quantity) As Qty,'0' As Free,'0' As Rpl,'0' As Rate,'0' As Amount FROM StockTransfer INNER JOIN Product On StockTransfer.Pno1 = Product.Pno1 Where StockTransfer.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(StockTransfer.FromGno)) = '" & GodnSql & "' Group By StockTransfer.TransferNo,StockTransfer.Sdate,Product.Pno1,Product.Pname"

                ' UNION drops duplicate rows across the combined result, and the column names come
                ' from the first SELECT. That is why Fields("Rpl") and Fields("rate") resolve even
                ' where a later query aliases Repl or selects Purchaserate or salerate. No ORDER
                ' BY is applied, so the rows arrive in whatever order the database returns.
                AllQry = SaleQry & " UNION " & PackQry & " UNION " & SampleQry & " UNION " & TransferOutQry & " UNION " & ShortQry & " UNION " & BreakQry & " UNION " & HoldQry & " UNION " & ReleaseQry & " UNION " & ROutQry & " UNION " & DebitQry & " UNION " & SurplusQry & " UNION " & PurchaseQry & " UNION " & ChallanQry & " UNION " & CreditQry & " UNION " & TransferInQry & " UNION " & RInQry & " UNION " & SaleRetQry & " UNION " & PackRetQry & " UNION " & TransferOutRetQry & " UNION " & PurRetQry & " UNION " & TransferInRetQry & " UNION " & StrInQry & " UNION " & StrOutQry & " "

                ' This blank row is where the first product header of the godown will be written.
                Column = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = Column + 1

                ' Clearing both names makes the first transaction of each godown open a product
                ' header, even when the previous godown ended on the same product.
                CurProduct = ""
                PrvProduct = ""

                TransRst = Nothing
                TransRst = New ADODB.Recordset
                TransRst.Open(AllQry, [MyBase], ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                ' With no matching transactions the loop is skipped, leaving only the godown
                ' header and a blank row for this godown.
                NSn = TransRst.RecordCount
                If NSn > 0 Then

                    If JK_ReSetProgressbar("Godown Wise Stock Ledger ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                    While Not TransRst.EOF

                        CurProduct = TransRst.Fields("Product").Value
                        ' Product names are compared trimmed. Rows of a product must be
                        ' consecutive to share one header and one balance; a product appearing
                        ' again after another gets a new header, a new opening lookup, another
                        ' addition to progressiveBal and a fresh GrandTot.
                        If LTrim(RTrim(CurProduct)) <> LTrim(RTrim(PrvProduct)) Then
                            ' The header goes into the current blank row, and a new row is then
                            ' added below it for the transaction.
                            .MSHFlexGrid1.Row = Column
                            .MSHFlexGrid1.Col = 1

                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(Column, 1, TransRst.Fields("Product").Value)

                            vopQty = 0
                            ' The opening stock for this product in this godown is looked up as at
                            ' cdt1. That value seeds the OP QTY cell, progressiveBal and, through
                            ' the first transaction row, GrandTot.
                            vopQty = ReturnOpeningStockGodown(constring, TransRst.Fields("Pno1").Value, cdt1, Godn)

                            progressiveBal = progressiveBal + vopQty

                            .MSHFlexGrid1.set_TextMatrix(Column, 2, vopQty)
                            ' Zeroing GrandTot here is the only reset of the running balance, so
                            ' each product's balance starts from its opening stock.
                            GrandTot = 0
                            inqty = 0
                            TInQty = 0
                            InRepl = 0
                            grpTot = 0
                            Outqty = 0
                            OutFree = 0
                            OutRepl = 0
                            PrevTot = 0

                            Column = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Column + 1
                        End If

                        ' Resetting every row means the in and out cells show only that row's
                        ' figures. A row of one type therefore shows zeros on the other side.
                        inqty = 0
                        TInQty = 0
                        InRepl = 0
                        grpTot = 0
                        Outqty = 0
                        OutFree = 0
                        OutRepl = 0
                        PrevTot = 0
                        ' PrvProduct is remembered so the next row can detect a change of product.
                        PrvProduct = TransRst.Fields("Product").Value

                        .MSHFlexGrid1.set_TextMatrix(Column, 0, VB.Format(TransRst.Fields("Sdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(Column, 1, TransRst.Fields("Sno").Value)

                        ' A null field gives an empty string from ToString and is taken as 0.
                        ' Otherwise Val parses the value, and formatting with ########0.0### then
                        ' assigning back to a Double rounds it to four decimals, e.g. 2.34567
                        ' becomes 2.3457.
                        If Not TransRst.Fields("Qty").Value.ToString = "" Then
                            tr = Format(Val(TransRst.Fields("Qty").Value), "########0.0###")
                        Else
                            tr = 0
                        End If

                        If Not TransRst.Fields("Free").Value.ToString = "" Then
                            TFree = Format(Val(TransRst.Fields("Free").Value), "########0.0###")
                        Else
                            TFree = 0
                        End If

                        If Not TransRst.Fields("Rpl").Value.ToString = "" Then
                            TRepl = Format(Val(TransRst.Fields("Rpl").Value), "########0.0###")
                        Else
                            TRepl = 0
                        End If

                        ' Type decides the side of the ledger: 'A' rows fill the IN columns and
                        ' 'B' rows the OUT columns. A row with any other value changes no totals
                        ' but is still written.
                        If TransRst.Fields("Type").Value = "A" Then
                            inqty = Val(inqty) + Val(tr)
                            inqty = Format(Val(inqty), "########0.0###")
                            TInQty = Val(TInQty) + Val(TFree)
                            TInQty = Format(Val(TInQty), "########0.0###")
                            InRepl = Val(InRepl) + Val(TRepl)
                            InRepl = Format(Val(InRepl), "########0.0###")
                            ' grpTot is the row's whole inward movement: quantity + free +
                            ' replacement.
                            grpTot = Val(inqty) + Val(TInQty) + Val(InRepl)
                            grpTot = Format(Val(grpTot), "########0.0###")

                            ' PrevTot was zeroed above, so an 'A' row adds its inward total, plus
                            ' the opening stock on a product's first row. For example, opening 50
                            ' and a first row of 10 + 2 + 0 give 0 + 50 + 12 − 0 = 62.
                            GrandTot = GrandTot + Val(vopQty) + Val(grpTot) - Val(PrevTot)
                            GrandTot = Format(Val(GrandTot), "########0.0###")

                        ElseIf TransRst.Fields("Type").Value = "B" Then
                            Outqty = Val(Outqty) + Val(tr)
                            Outqty = Format(Val(Outqty), "########0.0###")
                            OutFree = Val(OutFree) + Val(TFree)
                            OutFree = Format(Val(OutFree), "########0.0###")
                            OutRepl = Val(OutRepl) + Val(TRepl)
                            OutRepl = Format(Val(OutRepl), "########0.0###")
                            ' PrevTot is the row's whole outward movement.
                            PrevTot = Val(Outqty) + Val(OutFree) + Val(OutRepl)
                            PrevTot = Format(Val(PrevTot), "########0.0###")
                            ' grpTot was zeroed above, so a 'B' row only subtracts its outward
                            ' total. Continuing the example, a following row of 5 + 1 + 0 gives 62
                            ' + 0 + 0 − 6 = 56.
                            GrandTot = GrandTot + Val(vopQty) + Val(grpTot) - Val(PrevTot)
                            GrandTot = Format(Val(GrandTot), "########0.0###")
                        End If
                        ' Zeroing vopQty here makes the opening stock enter GrandTot only on a
                        ' product's first row.
                        vopQty = 0

                        ' Val turns the rounded figures into numbers for the cells. Columns 3 to 6
                        ' show inward figures, 7 to 10 outward figures, and 11 the running
                        ' balance.
                        .MSHFlexGrid1.set_TextMatrix(Column, 3, Val(inqty)) 'INQTY
                        .MSHFlexGrid1.set_TextMatrix(Column, 4, Val(TInQty)) 'FREE
                        .MSHFlexGrid1.set_TextMatrix(Column, 5, Val(InRepl)) 'RPL
                        .MSHFlexGrid1.set_TextMatrix(Column, 6, Val(grpTot))
                        .MSHFlexGrid1.set_TextMatrix(Column, 7, Val(Outqty))
                        .MSHFlexGrid1.set_TextMatrix(Column, 8, Val(OutFree))
                        .MSHFlexGrid1.set_TextMatrix(Column, 9, Val(OutRepl))
                        .MSHFlexGrid1.set_TextMatrix(Column, 10, Val(PrevTot))
                        .MSHFlexGrid1.set_TextMatrix(Column, 11, Val(GrandTot))
                        .MSHFlexGrid1.set_TextMatrix(Column, 12, RG_ReturnNoCase(TransRst.Fields("sno").Value, constring))
                        ' Rate and amount are written as returned by the query; for stock-transfer
                        ' rows both are the constant '0'.
                        .MSHFlexGrid1.set_TextMatrix(Column, 13, TransRst.Fields("rate").Value)
                        .MSHFlexGrid1.set_TextMatrix(Column, 14, TransRst.Fields("amount").Value)

                        AmtFigure = TransRst.Fields("amount").Value
                        ' Only grpTot and PrevTot feed the report totals, so InTotal and OuTotal
                        ' include free and replacement quantities as well as the main quantity.
                        InTotal = InTotal + Val(grpTot)
                        OuTotal = OuTotal + Val(PrevTot)
                        ' GrandAmount adds each row's Amount across all godowns for the AMT cell
                        ' of the totals row.
                        GrandAmount = GrandAmount + AmtFigure
                        ' A new row is added after every transaction, so one blank row always
                        ' trails the last row written. The next product header or godown section
                        ' then starts from there.
                        Column = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Column + 1
                        TransRst.MoveNext()

                    End While

                    ' The progress bar is checked again once this godown's rows are done; a True
                    ' return ends the routine as above.
                    If JK_ReSetProgressbar("Godown Wise Stock Ledger ", "Preparing...", 0, 0, "", -1) Then Exit Sub

                End If
                ' The recordset is closed and dropped per godown so the next iteration opens a new
                ' one on the same connection. A State of 1 means the recordset is open.
                If Not IsNothing(TransRst) Then
                    If TransRst.State = 1 Then
                        TransRst.Close()
                    End If
                    TransRst = Nothing
                End If

                GodownRst.MoveNext()
            End While

            ' One more row is appended past the trailing blank row and Column is moved onto it for
            ' the T.Balance line.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            Column = Column + 1
            .MSHFlexGrid1.Row = Column
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Column, 1, "T.Balance")

            .MSHFlexGrid1.Row = Column
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Column 2 of the totals row is the sum of every opening stock looked up, across all
            ' products and godowns.
            .MSHFlexGrid1.set_TextMatrix(Column, 2, progressiveBal)

            .MSHFlexGrid1.Row = Column
            .MSHFlexGrid1.Col = 6
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Column, 6, InTotal)

            .MSHFlexGrid1.Row = Column
            .MSHFlexGrid1.Col = 10
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Column, 10, OuTotal)

            .MSHFlexGrid1.Row = Column
            .MSHFlexGrid1.Col = 11
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The closing balance is openings + inward − outward over the whole report, e.g. 80 +
            ' 12 − 6 = 86.
            .MSHFlexGrid1.set_TextMatrix(Column, 11, progressiveBal + InTotal - OuTotal)

            .MSHFlexGrid1.Row = Column
            .MSHFlexGrid1.Col = 14
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Column 14 carries the summed amounts of all transaction rows.
            .MSHFlexGrid1.set_TextMatrix(Column, 14, GrandAmount)


            ' The godown recordset is released only after the totals row is written.
            If Not IsNothing(GodownRst) Then
                If GodownRst.State = 1 Then
                    GodownRst.Close()
                End If
                GodownRst = Nothing
            End If

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            ' A final blank row is added, and FixedRows = 1 keeps the caption row fixed when the
            ' grid scrolls.
            .MSHFlexGrid1.FixedRows = 1
            ' The log entry records the form caption and at most the first 200 characters of the
            ' report heading, together with the operator.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            Call JK_CloseProgressbar()
        End With

        ' The connection is closed once the grid, the log entry and the progress-bar close are
        ' done.
        [MyBase].Close()

        TransRst = Nothing
        GodownRst = Nothing

        ' A garbage collection is forced after the ADODB object references are dropped.
        GC.Collect()

    End Sub

End Class
