' Builds the Replace Out product-wise report on myform's grid. For the parties in P_TCOM and
' invoice dates from p_Dt1 to p_Dt2, it sums quantity, free quantity and amount per product. Each
' product gets one row, followed by a yellow totals row with the product count and the amount sum.
' The grid layout follows ProdwiseRInRegister: five columns, a fixed header row and a blank row
' before the totals. A progress dialog opens on the first record, whatever LetterFormat is, and
' can cancel the fill on any later record.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
    'Product Wise Report from ReplaceOut
    Public Sub ProdwiseROutRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal P_RT As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error skips only the failing statement, and the fill carries on.
        On Error Resume Next
        Dim mobjErrorLog As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        Dim rsTemp, cnStk, cnsale, cnsaleRet As ADODB.Recordset
        Dim I, j, k, p_SlNo, p_Row, p_Col, i1, j1 As Integer
        Dim p_Text(15) As String
        Dim p_Query, p_Header, CrHead As String
        Dim strSql As String
        Dim proc As Integer
        Dim p_Column, p_Row1, CurCol As Integer

        Dim strPcode As String
        Dim OldPCode As Double
        Dim PcodeTr As String
        Dim rs As Long
        Dim processing As String
        Dim maxlngb1, maxlngb2, SumAmt As Double
        Dim curSerNo, maxSerNo As Long
        Dim CurIndex As Integer
        Dim p_ClCrQty, p_ConvQty, p_ToD_Qty, p_ToD_AMT, p_Freight, p_Scheme, p_GrossAmt, p_Net_Amt As Double
        Dim TotReplAmt, vtotamt, vClsamt, vtotfree, vClsFree, Tot_RecAmt, TotSRetAmt, totnetamt, TOtFreight As Double
        Dim All_tot_qty, All_tot_amt, all_remp_qty, all_repl_amt, all_SaleRet_amt, all_freight, all_net_amt, all_rcpt_qty, all_rcpt_amt, all_free_qty, all_clos_amt As Double
        Dim tot_qty, tot_amt, tot_remp_qty, tot_repl_amt, tot_SaleRet_amt, tot_freight, tot_net_amt, tot_rcpt_qty, tot_rcpt_amt, all_negv_replamt, tot_negv_replamt As Double
        Dim ty_qty, ty_amt, ty_remp_qty, ty_repl_amt, ty_SaleRet_amt, ty_remp_amt, ty_clos_qty, ty_clos_amt, ty_freight, ty_net_amt, ty_clos_free, ty_rcpt_qty, ty_rcpt_amt, ty_free_qty, grand_tot_amt, ty_negv_replamt As Double
        Dim All_oentry_qty, All_oentry_amt As Double
        Dim oentry_qty, oentry_amt As Double
        Dim op_comp_rcvd_qty, op_comp_rcvd_amt As Double
        Dim all_comp_rcvd_qty, all_comp_rcvd_amt As Double
        Dim pordamt, ty_totord_qty, ty_totord_amt, all_totord_qty, all_totord_amt, pordqty, pclsqty As Double
        Dim pclsamt As Double
        Dim p_proc As Long

        Dim p_clcrd_qty, p_clcrd_amt, all_clcrd_qty, all_clcrd_amt As Double

        Dim TRemp As String
        Dim p_FromDate, p_ToDate, ledhead As String
        Dim RsBatch As ADODB.Recordset
        Dim LastDate As String
        Dim curDate, Chdate As String
        Dim prevDate As Date
        Dim Vop_clos_qty, Vop_clos_amt, Decimalplace As Double
        Dim PrePaid_Adv_Bal As Double
        Dim PurProcessing As Boolean
        Dim pname As String
        Dim pno As String

        Dim EssScheme As String

        Dim Post_Clsamt, ty_bal_post_amt As Double
        Dim rssave As ADODB.Recordset
        Dim Vpost_ty_clos_amt As Double
        Dim TotBillAmt, VSGSTType, VIGSTType, VGSTType As Double 
        Dim All_Tot_Bill_Amt, All_SGST_Amt, All_CGST_Amt, All_IGST_Amt As Double
        Dim Show_FOC_Qty As Integer
        Dim rsReplOut_cancel As ADODB.Recordset
        Dim vchdate As String, vdate As Date

        Dim pvout_amt, all_pvout_amt As Double
        Dim vpoamt As Double
        Dim plose_qty, plose_amt, all_lose_qty, all_lose_amt As Double
        Dim maxlngb3 As Double
        Dim pdamg_qty, pdamg_amt, all_damg_qty, all_damg_amt As Double
        Dim VScmeAmt As Double
        Dim All_SchemeAmt As Double
        Dim vSaleRet_amt, all_SaleRet_amt1 As Double 
        Dim VComp_RcptAmt, VReplFreeQty, VReplOutFree, VSaleRet_Free, VBal_Free As Double
        Dim TotStkAmt, OthersRecQty, OthersRecAmt, VRefil_IssRetQty, VRefil_IssRetAmt As Double
        Dim Prod_or_Stk_Active As Integer
        Dim Losqty, ClsBalQty As Double
        Dim VSaleRet_Cmplnt As Double
        Dim CmpInv As Double

        Const Adf = ",,,,,"
        cn.Open(constring)
        Prod_or_Stk_Active = VB.Format(GetProdOutWithStock, "0")
        ' LetterFormat 0 shows the form; any other value keeps it hidden while the grid fills,
        ' though the progress dialog still opens.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Grouping by name and number gives one row per product, sorted by name then number.
        ' P_TCOM is spliced into IN(...) as given, so it must already be a comma-separated code
        ' list, and the dates sit inside #...# literals.
        p_Query = "select product.pname, replaceoutdetail.pno1,sum(quantity) as ss, sum(freequantity) as ssfree, sum(replaceoutdetail.amount) as ssamt from (replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)left join product on product.pno1=replaceoutdetail.pno1 where replaceout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and replaceout.pcode in(" & P_TCOM & ") group by product.pname,replaceoutdetail.pno1 order by product.pname, replaceoutdetail.pno1"
        rsTemp = Nothing
        rsTemp = New ADODB.Recordset
        rsTemp.Open(p_Query, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' The grid starts with the fixed header and one data row; each record fills row k and then
        ' adds a row, so a spare empty row always trails the data.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.Cols = 5
        myform.MSHFlexGrid1.fixedRows = 1
        If rsTemp.RecordCount > 0 Then rsTemp.MoveFirst()
        myform.Text = "Replace Out Product Wise Report"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "Replace Out Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Replace Out Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        p_Text(1) = "PNO"
        p_Text(2) = "PRODUCT NAME"
        p_Text(3) = "QTY"
        p_Text(4) = "FREE"
        p_Text(5) = "AMT"
        ' The header loop indexes columns with j, not I, so j must start at 0. This maps p_Text(1)
        ' to column 0 through p_Text(5) to column 4.
        j = 0
        For I = 0 To 4
            myform.MSHFlexGrid1.set_TextMatrix(0, j, p_Text(j + 1))
            j = j + 1
        Next I
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)

        ' Alignment 1 left-centres the code and name columns, and 7 right-centres the numeric
        ' ones, in both header and data cells.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        Dim Sumnet, sumFreight, SumScheme As Double

        Decimalplace = 2
        TotBillAmt = 0
        VSGSTType = 0
        VIGSTType = 0
        VGSTType = 0

        All_Tot_Bill_Amt = 0
        All_SGST_Amt = 0
        All_CGST_Amt = 0
        All_IGST_Amt = 0 
        Sumamt = 0
        Sumnet = 0
        sumFreight = 0
        SumScheme = 0

        vpoamt = 0
        plose_qty = 0
        plose_amt = 0
        all_lose_qty = 0
        all_lose_amt = 0
        pdamg_qty = 0
        pdamg_amt = 0
        all_damg_qty = 0
        all_damg_amt = 0
        PrePaid_Adv_Bal = 0
        VScmeAmt = 0
        All_SchemeAmt = 0
        vSaleRet_amt = 0
        all_SaleRet_amt1 = 0
        maxlngb3 = 0
        VComp_RcptAmt = 0
        VReplFreeQty = 0
        VReplOutFree = 0
        VSaleRet_Free = 0
        VBal_Free = 0
        TotStkAmt = 0
        Losqty = 0
        ClsBalQty = 0
        VSaleRet_Cmplnt = 0
        OthersRecQty = 0
        OthersRecAmt = 0
        VRefil_IssRetQty = 0
        VRefil_IssRetAmt = 0
        CmpInv = 0

        rs = 0
        k = 1
        ' k is the next grid row to fill. j, reset after the header loop, now counts products for
        ' the totals row.
        j = 0
        If rsTemp.RecordCount > 0 Then rsTemp.MoveFirst()
        Dim totalRows As Long
        Dim curRow As Integer
        Dim MaxRows As Integer
        Dim strText As String

        totalRows = rsTemp.RecordCount
        Do While Not rsTemp.EOF
            ' AbsolutePosition is 1-based, so the first record opens the progress dialog and each
            ' later record checks for a cancel. A report with a single product is never checked.
            curRow = rsTemp.AbsolutePosition
            rs = curRow
            strText = "Replace Out Product Wise Report Form : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(rs) = 1 Then
                proc = pmsSetProcess("Please Wait !!! Preparing Report.....", strText)
            Else
                ' Cancelling closes the recordset and connection and exits with only the rows
                ' written so far, with no totals row and no log entry.
                If pmsProcessStatus(proc, "") Then
                    rsTemp.Close()
                    cn.Close()
                    Exit Sub
                End If
            End If
            processing = "Gathering Information....."
            myform.MSHFlexGrid1.set_TextMatrix(k, 0, LTrim(RTrim(rsTemp.Fields("pno1").Value)))
            myform.MSHFlexGrid1.set_TextMatrix(k, 1, rsTemp.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 2, rsTemp.Fields("ss").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 3, rsTemp.Fields("ssfree").Value)
            ' Amounts keep two decimals and at least one whole digit, e.g. 1234.5 shows as 1234.50
            ' and 0.5 as 0.50.
            myform.MSHFlexGrid1.set_TextMatrix(k, 4, Format(rsTemp.Fields("ssamt").Value, "########0.00"))
            ' Sumamt is the SumAmt declared above, since VB names ignore case. It collects every
            ' product's amount for the totals row.
            Sumamt = Sumamt + rsTemp.Fields("ssamt").Value
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            k = k + 1
            j = j + 1

            rsTemp.MoveNext()
        Loop

        If Not IsNothing(rsTemp) Then
            ' State 1 is adStateOpen, so Close runs only on an open recordset.
            If rsTemp.State = 1 Then rsTemp.Close()
            rsTemp = Nothing
        End If

        ' This leaves one blank row before the totals. Three products fill rows 1 to 3, row 4
        ' stays empty and the totals go on row 5. With no products the totals land on row 2 as
        ' "Total : 0" and 0.00.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        k = k + 1
        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Str adds a leading space to a non-negative number and the trims remove it, so three
        ' products give "Total : 3".
        myform.MSHFlexGrid1.set_TextMatrix(k, 1, "Total : " & VB.LTrim(VB.RTrim(Str(j))))
        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(k, 4, Format(Sumamt, "########0.00"))

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The log gets the form caption and at most the first 200 characters of the heading label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' proc is set only when a first record was read, so with no records it still holds its
        ' default of 0 here.
        pmsCloseProcess(proc)
        ' This clears only the local ByVal copy of the reference; the caller's form and its filled
        ' grid stay as they are.
        myform = Nothing
        cn.Close()
        rsTemp = Nothing

        System.GC.Collect()
    End Sub
    'Product Wise Report from ReplaceOut
     
End Class
