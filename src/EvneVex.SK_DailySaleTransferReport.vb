' Fills the form's grid with a day-by-day report of sales, transfers out, or both, as chosen by
' P_RTYPE (1, 2 or 3). It first reads the product groups that occur in the date range and builds
' one quantity column and one amount column per group, followed by fixed total and charge columns.
' It then walks each calendar day from cdt1 to cdt2 and lists that day's invoices, filling each
' group column with sums from the detail tables. A day total row is added when a day has more than
' one invoice, and a grand total row is added when more than one day had invoices. A progress bar
' runs throughout, and the sub ends by showing or hiding the form and writing a user log entry.
Option Strict Off
Option Explicit On


Imports ADODB
Imports System.Math
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex

    Sub SK_DailySaleTransferReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed query or field read
        ' leaves the grid and the running totals as they were instead of stopping the report.
        On Error Resume Next
        Dim mstr As String, mJ As Integer, mJr As Integer
        Dim mCol As Integer, mRow As Integer, mFromDate As String, mToDate As String, mDesc As String, mAddress As String
        Dim mTotalSale As Double, mTotalTOut As Double, mRcno As Integer, mRcno1 As Integer
        Dim mPCell1 As String
        Dim mInvNo As String
        Dim mFGross As Double, mFDisc As Double, mFAdj As Double, mFRound As Double, mFNet As Double
        Dim mTGross As Double, mTDisc As Double, mTAdj As Double, mTRound As Double, mTNet As Double
        Dim pQty As Double, pAmt As Double, pDiscount As Double, mAmt As Double, tAmt As Double, mcsdisc As Double, mInvType As String
        Dim psQty As Double, psAmt As Double, psDiscount As Double, psAmt1 As Double
        Dim ptQty As Double, ptAmt As Double, ptDiscount As Double, ptAmt1 As Double
        Dim pQty1 As Double, pAmt1 As Double, pDiscount1 As Double, pTot As Double
        Dim bQty As Double, bAmt As Double, bDiscount As Double, bTot As Double
        Dim mInvoice As String, mParty1 As String, mpType As String
        Dim mfType As String, mCcount As Integer, mGCcount As Integer
        Dim mRowStart As Integer, mTAmt As Double, mGRTAmt As Double, mGTAmt As Double
        Dim mTRet As Double, mGTRet As Double, mGTRetr As Double
        Dim mSCsql, mTOSql As String
        Dim mFrDate As String, mTdate As String
        Dim I As Integer, l As Integer, mcloop As Integer, mGrandTotal As Double, mOK As Integer
        Dim K As Object
        Dim mhRowCnt As Integer
        Dim mPCatlog As String
        Dim mSRec As Integer
        mPCatlog = ""
        Dim cn1This As New clsPmsErrorLog
        Dim cnT As New ADODB.Connection
        cnT.Open(constring)
        Dim DbSql As String = ""
        mstr = ""
        With myform
            Dim rcrs1, rcrs2, rcrs3, rcrs4 As New ADODB.Recordset
            ' The incoming date strings may carry # marks. They are removed here because the
            ' queries below add their own, so "#04/01/2023#" becomes "04/01/2023" and is wrapped
            ' again.
            p_Dt1 = Replace(p_Dt1, "#", "")
            p_Dt2 = Replace(p_Dt2, "#", "")
            ' This query chooses the group columns. Type 3 unions the groups from both tables, so
            ' a group that appears in both sales and transfers gets one column, and the result is
            ' ordered by the alias PGroup. Any other P_RTYPE leaves mstr empty.
            If P_RTYPE = 1 Then
                mstr = "Select Distinct Product.Groupname As PGroup From Sale , Saledetail,Product Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Invdate between  #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname"
            ElseIf P_RTYPE = 2 Then
                mstr = "Select Distinct Product.Groupname As PGroup From Transferout , Transferoutdetail,Product Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Invdate between  #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname"
            ElseIf P_RTYPE = 3 Then
                mstr = "Select Distinct Product.Groupname As PGroup From Sale , Saledetail,Product Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Invdate between  #" & p_Dt1 & "# And #" & p_Dt2 & "# Union Select Distinct Product.Groupname As PGroup From Transferout , Transferoutdetail,Product Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Invdate between  #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By PGroup"
            End If

            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            ' The caption shows day-first dates with two-digit years, while the SQL above uses the
            ' month-first strings it was given.
            .Label3.Text = "Daily Sale/TransferOut Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "|| Daily Sale/Transferout Report ||"

            ' Columns 0 to 3 are fixed text columns, so group columns always start at index 4. The
            ' row code below relies on this by setting mCol = 4.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "DATE / INV NO")
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(1, 2500)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "CITY")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "INV TYPE")
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)

            rcrs1 = Nothing
            rcrs1 = New ADODB.Recordset
            rcrs1.Open(mstr, cnT, CursorTypeEnum.adOpenStatic)
            ' When no groups are found, mGCcount is raised to 1 so the arrays below still get one
            ' slot. UBound is then 0, and every loop over Pn1 runs once for that empty slot.
            mGCcount = rcrs1.RecordCount
            If mGCcount = 0 Then
                mGCcount = 1
            End If
            ' These arrays are indexed in the order the groups were read. Pn1 holds the names,
            ' mDQty and mDAmt hold per-day sums that are reset each day, and mGQty and mGAmt hold
            ' sums over the whole range. The arrays have no declared type, so Val is used when
            ' adding to a slot that was never set, which makes it count as 0.
            Dim Pn1(mGCcount - 1), mDQty(mGCcount - 1), mGQty(mGCcount - 1), mDAmt(mGCcount - 1), mGAmt(mGCcount - 1)
            mCcount = 0
            ' Each group appends two columns: quantity, headed with the group name plus "(Q)", and
            ' then "AMT". With three groups the group columns are 4 to 9, and TOTAL(Q) lands at
            ' 10.
            Do While Not rcrs1.EOF
                Pn1(mCcount) = rcrs1.Fields("Pgroup").Value
                mDesc = rcrs1.Fields("Pgroup").Value
                mJ = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(mJ + 1)
                .MSHFlexGrid1.set_TextMatrix(0, mJ, mDesc & "(Q)")
                .MSHFlexGrid1.set_ColWidth(mJ, 1500)
                .MSHFlexGrid1.set_ColAlignment(mJ, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(mJ, 7)
                mJ = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(mJ + 1)
                .MSHFlexGrid1.set_TextMatrix(0, mJ, "AMT")
                .MSHFlexGrid1.set_ColWidth(mJ, 1500)
                .MSHFlexGrid1.set_ColAlignment(mJ, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(mJ, 7)
                mCcount = mCcount + 1
                rcrs1.MoveNext()
            Loop
            If Not IsNothing(rcrs1) Then
                If rcrs1.State = 1 Then rcrs1.Close()
                rcrs1 = Nothing
            End If

            ' Seven trailing columns follow the groups in a fixed order: TOTAL(Q), AMT, CASH DISC,
            ' OTHER ADJ, ROUNDED-OFF, GROSS and REMARKS. Every data and total row writes them at
            ' mCol to mCol+6 after the group loop, so their order here must match those offsets.
            mJ = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(mJ + 1)
            .MSHFlexGrid1.set_TextMatrix(0, mJ, "TOTAL(Q)")
            .MSHFlexGrid1.set_ColWidth(mJ, 1500)
            .MSHFlexGrid1.set_ColAlignment(mJ, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(mJ, 7)

            mJ = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(mJ + 1)
            .MSHFlexGrid1.set_TextMatrix(0, mJ, "AMT")
            .MSHFlexGrid1.set_ColWidth(mJ, 1500)
            .MSHFlexGrid1.set_ColAlignment(mJ, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(mJ, 7)

            mJ = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(mJ + 1)
            .MSHFlexGrid1.set_TextMatrix(0, mJ, "CASH DISC")
            .MSHFlexGrid1.set_ColWidth(mJ, 1500)
            .MSHFlexGrid1.set_ColAlignment(mJ, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(mJ, 7)

            mJ = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(mJ + 1)
            .MSHFlexGrid1.set_TextMatrix(0, mJ, "OTHER ADJ")
            .MSHFlexGrid1.set_ColWidth(mJ, 1500)
            .MSHFlexGrid1.set_ColAlignment(mJ, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(mJ, 7)

            mJ = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(mJ + 1)
            .MSHFlexGrid1.set_TextMatrix(0, mJ, "ROUNDED-OFF")
            .MSHFlexGrid1.set_ColWidth(mJ, 1500)
            .MSHFlexGrid1.set_ColAlignment(mJ, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(mJ, 7)

            mJ = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(mJ + 1)
            .MSHFlexGrid1.set_TextMatrix(0, mJ, "GROSS")
            .MSHFlexGrid1.set_ColWidth(mJ, 1500)
            .MSHFlexGrid1.set_ColAlignment(mJ, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(mJ, 7)

            mJ = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(mJ + 1)
            .MSHFlexGrid1.set_TextMatrix(0, mJ, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(mJ, 3000)
            .MSHFlexGrid1.set_ColAlignment(mJ, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(mJ, 1)

            rcrs1 = Nothing
            'Name Set From Parameter
            rcrs1 = New ADODB.Recordset
            ' The Parameter table's first row supplies the prefix words. A non-empty word becomes
            ' a quoted SQL literal with its quotes doubled and a trailing hyphen, and the query
            ' joins it to the invoice number with +. For example, the word SL with invoice 12
            ' gives "SL-12". An empty word gives '', so Invno1 is just the number.
            rcrs1.Open("Select * From Parameter", cnT, CursorTypeEnum.adOpenStatic)
            If Not rcrs1.Fields("SaleReportWord").Value = "" Then
                mSCsql = "'" & Replace(rcrs1.Fields("SaleReportWord").Value & "", "'", "''") & "-'"
            Else
                mSCsql = "''"
            End If
            If Not rcrs1.Fields("ToutReportWord").Value = "" Then
                mTOSql = "'" & Replace(rcrs1.Fields("ToutReportWord").Value & "", "'", "''") & "-'"
            Else
                mTOSql = "''"
            End If
            rcrs1.Close()
            ' The loop date is held as a dd/MM/yyyy string because each day's query matches it
            ' against Format(invdate,'dd/MM/yyyy'), so both sides must use the same pattern.
            mFromDate = Format(cdt1, "dd/MM/yyyy")
            mToDate = Format(cdt2, "dd/MM/yyyy")
            ' Every JK_ReSetProgressbar check below that returns True ends the sub at once. The
            ' form is then not shown and no log entry is written.
            JK_Modprogress.JK_ShowProgressbar("SalesMan Group Wise Report ", "Preparing...", myform, 0, 0, "")
            ' Runs one pass per calendar day, and both end dates are included. A day with no
            ' invoices adds no rows at all.
            While CDate(mFromDate) <= CDate(mToDate)
                If JK_Modprogress.JK_ReSetProgressbar("Sales Man/Group Wise Report ", "Preparing...", 0, 0, "", -1) Then
                    Exit Sub
                End If
                ' mRcno works as a flag for the date header and mRcno1 counts the day's invoices.
                ' The per-day group sums and charge sums are cleared here so each day starts from
                ' zero.
                mRcno = 0 : mTotalSale = 0 : mTotalTOut = 0 : mRcno1 = 0
                For K = LBound(Pn1) To UBound(Pn1)
                    mDQty(K) = 0 : mDAmt(K) = 0
                Next
                mFDisc = 0
                mFAdj = 0
                mFRound = 0
                mFNet = 0
                If P_RTYPE = 1 Then
                    ' Sorting by Len(Invno) and then Invno puts text invoice numbers in numeric
                    ' order, so "9" comes before "10" because length 1 is less than 2. For type 3
                    ' the union is ordered by Type, then LInv, then Invno, which keeps invoices of
                    ' the same Type together.
                    DbSql = "Select " & mSCsql & " + Sale.Invno As Invno1,Sale.Invno As Invno,Sale.Type As Type,Sale.InvoiceType As InvType, Party.Pname As Party ,Party.City As City, Sale.Cashdiscount As CSDisc , Sale.Otheradj As Adj , Sale.Roundedoff As Rounded,Sale.Gross As Gross,Sale.Remarks As Remarks From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Format(Sale.invdate,'dd/MM/yyyy') = '" & mFromDate & "' Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno"
                ElseIf P_RTYPE = 2 Then
                    DbSql = "Select " & mTOSql & " + Transferout.Invno As Invno1,Transferout.Invno As Invno ,Transferout.Type As Type,Transferout.InvoiceType As InvType, Party.Pname As Party ,Party.City As City,Transferout.Cashdiscount As CSDisc , Transferout.Otheradj As Adj , Transferout.Roundedoff As Rounded,Transferout.Gross As Gross,Transferout.Remarks As Remarks From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Format(Transferout.invdate,'dd/MM/yyyy') = '" & mFromDate & "' Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno"
                ElseIf P_RTYPE = 3 Then
                    DbSql = "Select " & mSCsql & " + Sale.Invno As Invno1,Sale.Invno As Invno,Len(Sale.Invno) As LInv,Sale.Type As Type,Sale.InvoiceType As InvType, Party.Pname As Party,Party.City As City,Sale.Cashdiscount As CSDisc , Sale.Otheradj As Adj , Sale.Roundedoff As Rounded,Sale.Gross As Gross,Sale.Remarks As Remarks From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Format(Sale.invdate,'dd/MM/yyyy') = '" & mFromDate & "' Union Select " & mTOSql & " + Transferout.Invno As Invno1,Transferout.Invno As Invno,Len(Transferout.Invno) As LInv,Transferout.Type As Type,Transferout.InvoiceType As InvType, Party.Pname As Party,Party.City As City,Transferout.Cashdiscount As CSDisc , Transferout.Otheradj As Adj , Transferout.Roundedoff As Rounded,Transferout.Gross As Gross,Transferout.Remarks As Remarks From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Format(Transferout.invdate,'dd/MM/yyyy') = '" & mFromDate & "'Order By Type,Linv,Invno"
                End If

                rcrs2 = Nothing : rcrs2 = New ADODB.Recordset : rcrs2.Open(DbSql, cnT, CursorTypeEnum.adOpenStatic)
                mSRec = rcrs2.RecordCount
                ' mhRowCnt counts only the days that have invoices. The grand total row later
                ' depends on it being above 1.
                If mSRec > 0 Then
                    mhRowCnt = Val(mhRowCnt) + 1
                    Do While Not rcrs2.EOF
                        If (JK_Modprogress.JK_ReSetProgressbar("SalesMan Group Wise Report ", "Preparing...", 0, 0, "", -1)) Then
                            Exit Sub
                        End If
                        ' The first invoice of a day adds a yellow "DATE : dd/MM/yy" row. mRcno is
                        ' then set to a nonzero value, so no further header is added that day.
                        If mRcno = 0 Then
                            mRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = mRow + 1
                            .MSHFlexGrid1.set_TextMatrix(mRow, 0, "DATE : " & Format(Convert.ToDateTime(mFromDate), "dd/MM/yy"))
                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            mRcno = 5
                        End If

                        mRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mRow + 1

                        ' Type and Invno are kept because the detail sums below filter on both the
                        ' invoice number and its type.
                        If Not rcrs2.Fields("Type").Value = "" Then
                            mpType = rcrs2.Fields("Type").Value
                        Else
                            mpType = ""
                        End If
                        If Not rcrs2.Fields("Invno").Value = "" Then
                            mInvoice = rcrs2.Fields("Invno").Value
                        Else
                            mInvoice = ""
                        End If

                        .MSHFlexGrid1.set_TextMatrix(mRow, 0, rcrs2.Fields("Invno1").Value)
                        .MSHFlexGrid1.set_TextMatrix(mRow, 1, rcrs2.Fields("Party").Value)
                        If Not rcrs2.Fields("City").Value = "" Then
                            .MSHFlexGrid1.set_TextMatrix(mRow, 2, rcrs2.Fields("City").Value)
                        End If
                        ' InvoiceType 1 shows CASH and 2 shows CREDIT. Any other value leaves
                        ' column 3 blank.
                        If rcrs2.Fields("Invtype").Value = 1 Then
                            .MSHFlexGrid1.set_TextMatrix(mRow, 3, "CASH")
                        End If
                        If rcrs2.Fields("Invtype").Value = 2 Then
                            .MSHFlexGrid1.set_TextMatrix(mRow, 3, "CREDIT")
                        End If

                        ' For each group, the detail lines of this invoice whose product is in
                        ' that group give the total quantity, the total of quantity times rate,
                        ' and the total discount. The amount shown is the second total minus the
                        ' discount. For example, 2 at 50 and 3 at 40 with a discount of 10 give a
                        ' quantity of 5, a gross of 220 and an amount of 210. A group with no
                        ' lines returns empty sums, which become 0.
                        mCol = 4
                        mTotalSale = 0 : mTotalTOut = 0
                        For K = LBound(Pn1) To UBound(Pn1)   ' fill qty and amt
                            If JK_Modprogress.JK_ReSetProgressbar("SalesMan Group Wise Report ", "Preparing...", 0, 0, "", -1) Then
                                Exit Sub
                            End If
                            If P_RTYPE = 1 Then         '' Search in Sale Detail
                                rcrs1.Open("Select Sum(Saledetail.quantity) As Qty , Sum(Saledetail.quantity * Saledetail.Rate) As Amount,Sum(Saledetail.discount) As discount From Sale,Saledetail,Product Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(Pn1(K) & "", "'", "''") & "' And Sale.Invno = '" & Replace(mInvoice, "'", "''") & "' And Sale.Type = '" & Replace(mpType, "'", "''") & "'", , CursorTypeEnum.adOpenUnspecified)
                                If Not rcrs1.Fields("Qty").Value.ToString = "" Then
                                    pQty = rcrs1.Fields("Qty").Value
                                Else
                                    pQty = 0
                                End If
                                If Not rcrs1.Fields("Amount").Value.ToString = "" Then
                                    mAmt = rcrs1.Fields("Amount").Value
                                Else
                                    mAmt = 0
                                End If
                                If Not rcrs1.Fields("discount").Value.ToString = "" Then
                                    pDiscount = rcrs1.Fields("discount").Value
                                Else
                                    pDiscount = 0
                                End If
                                pAmt = Val(mAmt) - Val(pDiscount)
                                rcrs1.Close()
                            ElseIf P_RTYPE = 2 Then
                                rcrs1.Open("Select Sum(Transferoutdetail.quantity) As Qty , Sum(Transferoutdetail.quantity * Transferoutdetail.Rate) As Amount,Sum(Transferoutdetail.discount) As discount From Transferout,Transferoutdetail,Product Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(Pn1(K) & "", "'", "''") & "' And Transferout.Invno = '" & Replace(mInvoice, "'", "''") & "' And Transferout.Type = '" & Replace(mpType, "'", "''") & "'", , CursorTypeEnum.adOpenUnspecified)
                                If Not rcrs1.Fields("Qty").Value.ToString = "" Then
                                    pQty = rcrs1.Fields("Qty").Value
                                Else
                                    pQty = 0
                                End If
                                If Not rcrs1.Fields("Amount").Value.ToString = "" Then
                                    mAmt = rcrs1.Fields("Amount").Value
                                Else
                                    mAmt = 0
                                End If
                                If Not rcrs1.Fields("discount").Value.ToString = "" Then
                                    pDiscount = rcrs1.Fields("discount").Value
                                Else
                                    pDiscount = 0
                                End If
                                pAmt = Val(mAmt) - Val(pDiscount)
                                rcrs1.Close()
                            ElseIf P_RTYPE = 3 Then
                                rcrs1.Open("Select Sum(Saledetail.quantity) As Qty , Sum(Saledetail.quantity * Saledetail.Rate) As Amount,Sum(Saledetail.discount) As discount From Sale,Saledetail,Product Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(Pn1(K) & "", "'", "''") & "' And Sale.Invno = '" & Replace(mInvoice, "'", "''") & "' And Sale.Type = '" & Replace(mpType, "'", "''") & "'", , CursorTypeEnum.adOpenUnspecified)
                                If Not rcrs1.Fields("Qty").Value.ToString = "" Then
                                    psQty = rcrs1.Fields("Qty").Value
                                Else
                                    psQty = 0
                                End If
                                If Not rcrs1.Fields("Amount").Value.ToString = "" Then
                                    psAmt = rcrs1.Fields("Amount").Value
                                Else
                                    psAmt = 0
                                End If
                                If Not rcrs1.Fields("discount").Value.ToString = "" Then
                                    psDiscount = rcrs1.Fields("discount").Value
                                Else
                                    psDiscount = 0
                                End If
                                psAmt1 = Val(psAmt) - Val(psDiscount)
                                rcrs1.Close()

                                rcrs1.Open("Select Sum(Transferoutdetail.quantity) As Qty , Sum(Transferoutdetail.quantity * Transferoutdetail.Rate) As Amount,Sum(Transferoutdetail.discount) As discount From Transferout,Transferoutdetail,Product Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(Pn1(K) & "", "'", "''") & "' And Transferout.Invno = '" & Replace(mInvoice, "'", "''") & "' And Transferout.Type = '" & Replace(mpType, "'", "''") & "'", , CursorTypeEnum.adOpenUnspecified)
                                If Not rcrs1.Fields("Qty").Value.ToString = "" Then
                                    ptQty = rcrs1.Fields("Qty").Value
                                Else
                                    ptQty = 0
                                End If
                                If Not rcrs1.Fields("Amount").Value.ToString = "" Then
                                    ptAmt = rcrs1.Fields("Amount").Value
                                Else
                                    ptAmt = 0
                                End If
                                If Not rcrs1.Fields("discount").Value.ToString = "" Then
                                    ptDiscount = rcrs1.Fields("discount").Value
                                Else
                                    ptDiscount = 0
                                End If
                                ptAmt1 = Val(ptAmt) - Val(ptDiscount)
                                rcrs1.Close()
                                pQty = Val(psQty) + Val(ptQty) : pAmt = Val(psAmt1) + Val(ptAmt1)

                            End If
                            ' Each group's quantity and amount go into the row and also into the
                            ' day sums, the range sums and the row totals. mTotalSale adds up the
                            ' row's quantities and mTotalTOut adds up its amounts.
                            .MSHFlexGrid1.set_TextMatrix(mRow, mCol, pQty)
                            mDQty(K) = Val(mDQty(K)) + Val(pQty)
                            mGQty(K) = Val(mGQty(K)) + Val(pQty)
                            mTotalSale = Val(mTotalSale) + Val(pQty)

                            .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 1, Format(Val(pAmt), "########0.00"))
                            mDAmt(K) = Val(mDAmt(K)) + Val(pAmt)
                            mGAmt(K) = Val(mGAmt(K)) + Val(pAmt)
                            mTotalTOut = Val(mTotalTOut) + Val(pAmt)
                            ' mCol moves two columns per group, so after the loop it points at the
                            ' TOTAL(Q) column.
                            mCol = mCol + 2
                        Next

                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol, mTotalSale)
                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 1, Format(Val(mTotalTOut), "########0.00"))

                        ' The header figures are written in two-decimal format and then read back
                        ' from the grid with Val. The day sums (mFDisc, mFAdj, mFRound, mFNet) and
                        ' the range sums (pQty1, pAmt1, pTot, bQty) therefore add the values as
                        ' they are displayed. Those four range sums hold the discount, adjustment,
                        ' rounding and gross, in that order.
                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 2, Format(rcrs2.Fields("CSDisc").Value, "########0.00"))
                        mFDisc = Val(mFDisc) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 2))
                        pQty1 = Val(pQty1) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 2))

                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 3, Format(rcrs2.Fields("Adj").Value, "########0.00"))
                        mFAdj = Val(mFAdj) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 3))
                        pAmt1 = Val(pAmt1) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 3))

                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 4, Format(rcrs2.Fields("Rounded").Value, "########0.00"))
                        mFRound = Val(mFRound) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 4))
                        pTot = Val(pTot) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 4))

                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 5, Format(rcrs2.Fields("Gross").Value, "########0.00"))
                        mFNet = Val(mFNet) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 5))
                        bQty = Val(bQty) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 5))

                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 6, rcrs2.Fields("remarks").Value)
                        mRcno1 = Val(mRcno1) + 1
                        rcrs2.MoveNext()
                    Loop

                    ' A day total row is added only when the day has more than one invoice, so a
                    ' single-invoice day has none. Its total quantity and amount are summed again
                    ' from the cells written into this row.
                    If Val(mRcno1) > 1 Then
                        If (JK_Modprogress.JK_ReSetProgressbar("SalesMan Group Wise Report ", "Preparing...", 0, 0, "", -1)) Then
                            Exit Sub
                        End If

                        mRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mRow + 1
                        .MSHFlexGrid1.row = mRow
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mRow, 0, "TOTAL : " & mRcno1)
                        mCol = 4
                        mTotalSale = 0 : mTotalTOut = 0
                        For K = LBound(Pn1) To UBound(Pn1)   ' fill qty and amt
                            .MSHFlexGrid1.set_TextMatrix(mRow, mCol, mDQty(K))
                            mTotalSale = Val(mTotalSale) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol))
                            .MSHFlexGrid1.row = mRow
                            .MSHFlexGrid1.col = mCol + 1
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 1, Format(Val(mDAmt(K)), "########0.00"))
                            mTotalTOut = Val(mTotalTOut) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 1))
                            mCol = mCol + 2
                        Next

                        .MSHFlexGrid1.row = mRow
                        .MSHFlexGrid1.col = mCol
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol, mTotalSale)

                        .MSHFlexGrid1.row = mRow
                        .MSHFlexGrid1.col = mCol + 1
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 1, Format(Val(mTotalTOut), "########0.00"))

                        .MSHFlexGrid1.row = mRow
                        .MSHFlexGrid1.col = mCol + 2
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 2, Format(Val(mFDisc), "########0.00"))

                        .MSHFlexGrid1.row = mRow
                        .MSHFlexGrid1.col = mCol + 3
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 3, Format(Val(mFAdj), "########0.00"))

                        .MSHFlexGrid1.row = mRow
                        .MSHFlexGrid1.col = mCol + 4
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 4, Format(Val(mFRound), "########0.00"))

                        .MSHFlexGrid1.row = mRow
                        .MSHFlexGrid1.col = mCol + 5
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 5, Format(Val(mFNet), "########0.00"))

                    End If
                    ' A blank row follows each day that has invoices, so days are kept apart in
                    ' the grid.
                    mRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = mRow + 1
                End If

                If Not IsNothing(rcrs2) Then
                    If rcrs2.State = 1 Then rcrs2.Close()
                    rcrs2 = Nothing
                End If
                ' The date moves forward one day at a time. If cdt1 is after cdt2, the loop never
                ' runs and only headers remain.
                mFromDate = DateAdd("d", 1, CDate(mFromDate))
            End While

            ' The grand total row, shaded yellow, is added only when more than one day had
            ' invoices. With a single day, that day's rows stand alone.
            If Val(mhRowCnt) > 1 Then
                If (JK_Modprogress.JK_ReSetProgressbar("SalesMan Group Wise Report ", "Preparing...", 0, 0, "", -1)) Then
                    Exit Sub
                End If
                mRow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = mRow + 1
                .MSHFlexGrid1.set_TextMatrix(mRow, 0, "G TOTAL : ")
                .MSHFlexGrid1.Row = mRow
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                mCol = 4
                mTotalSale = 0 : mTotalTOut = 0
                For K = LBound(Pn1) To UBound(Pn1)   ' fill qty and amt
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = mCol
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' Per-group grand figures come from mGQty and mGAmt. The total quantity and
                    ' amount are then summed again from the cells just written.
                    .MSHFlexGrid1.set_TextMatrix(mRow, mCol, mGQty(K))
                    mTotalSale = Val(mTotalSale) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol))
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = mCol + 1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 1, Format(Val(mGAmt(K)), "########0.00"))
                    mTotalTOut = Val(mTotalTOut) + Val(.MSHFlexGrid1.get_TextMatrix(mRow, mCol + 1))
                    mCol = mCol + 2
                Next
                .MSHFlexGrid1.Row = mRow
                .MSHFlexGrid1.Col = mCol
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(mRow, mCol, mTotalSale)
                .MSHFlexGrid1.Row = mRow
                .MSHFlexGrid1.Col = mCol + 1
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 1, Format(Val(mTotalTOut), "########0.00"))

                .MSHFlexGrid1.Row = mRow
                .MSHFlexGrid1.Col = mCol + 1
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                ' The four range sums fill CASH DISC, OTHER ADJ, ROUNDED-OFF and GROSS at mCol+2
                ' to mCol+5. REMARKS is left empty in the grand total row.
                .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 2, Format(Val(pQty1), "########0.00"))

                .MSHFlexGrid1.Row = mRow
                .MSHFlexGrid1.Col = mCol + 2
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 3, Format(Val(pAmt1), "########0.00"))

                .MSHFlexGrid1.Row = mRow
                .MSHFlexGrid1.Col = mCol + 3
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 4, Format(Val(pTot), "########0.00"))

                .MSHFlexGrid1.Row = mRow
                .MSHFlexGrid1.Col = mCol + 4
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(mRow, mCol + 5, Format(Val(bQty), "########0.00"))

                .MSHFlexGrid1.Row = mRow
                .MSHFlexGrid1.Col = mCol + 5
                .MSHFlexGrid1.CellBackColor = Color.Yellow
            End If
            ' A final blank row is appended. Row 0 is then fixed as the header, and the cursor is
            ' placed on the first data cell.
            mRow = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = mRow + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' A letterformat of 0 shows the form. Any other value hides it, but the grid stays
            ' filled.
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If

            ' The log entry records the form caption and the first 200 characters of the label
            ' text. The progress bar and the connection are then closed.
            SK_ModGlobal.WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            JK_Modprogress.JK_CloseProgressbar()
            cnT.Close()
            rcrs1 = Nothing
            rcrs2 = Nothing
            GC.Collect()
        End With
    End Sub
End Class
