' Builds a group-wise stock movement report in the caller's form grid, one row per product group
' named in P_group, with opening stock, inward, other in, outward, other out and closing
' quantities for the period p_Dt1 to p_Dt2. For each group it runs aggregate ADO queries over one
' shared connection. Movements dated before p_Dt1 are rolled into the opening balance, and
' movements inside the period fill the middle columns. Closing is opening + inward + other in -
' outward - other out. P_RTYPE picks whether inward and outward come from purchases and sales (1),
' transfers in and out (2), or both added together (3). A yellow totals row follows when more than
' one group was computed, and the run is then written to the user log.
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late bound and must expose Show, Hide, Text, Label3 and MSHFlexGrid1. p_Dt1 and
    ''' p_Dt2 are pasted between # delimiters in every date filter, so they must already be in a
    ''' form the database reads as a date. cdt1 and cdt2 appear only in captions, so both pairs need
    ''' to name the same range. P_group is inserted verbatim into an IN list and must arrive already
    ''' quoted, for example 'A','B'. LoginOperator is used only for the user log.
    ''' </summary>
    Sub Sk_GroupProductDetailReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_group As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With Resume Next a failing statement is skipped and Err.Number stays set; the per-group
        ' check before each grid row relies on this, and the routine does not throw to its caller.
        On Error Resume Next


        Dim g As clsPmsErrorLog = New clsPmsErrorLog

        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        ' This one connection serves the group list and every aggregate query; it is closed both
        ' on the cancel path and at the end.
        cn.Open(constring)

        Dim j As Integer
        Dim K As Integer

        Dim newqty As Double
        Dim opbalqty As Double
        Dim putqty As Double
        Dim purqty As Double
        Dim tinqty As Double
        Dim closqty As Double
        Dim dcr_qty As Double
        Dim nRow As Integer
        Dim myAdd As Integer

        Dim salesqty As Double
        Dim saleqty As Double
        Dim toutqty As Double
        Dim puduqty As Double
        Dim bdbqty As Double
        Dim bcbqty As Double

        Dim totalsales As Double
        Dim totalputsale As Double
        Dim totalbadbile As Double
        Dim totalbadbilc As Double
        Dim Qty As Double
        Dim dbtqty As Double

        Dim tnewqty As Double
        Dim tputqty As Double
        Dim toth_qty As Double
        Dim tqty As Double
        Dim tdcr_qty As Double
        Dim tclosqty As Double

        Dim sts As String
        Dim sWstr As String
        Dim sGrp As String
        Dim hndl As Integer

        Dim rsa As ADODB.Recordset
        Dim rsb As ADODB.Recordset

        rsa = New ADODB.Recordset
        rsb = New ADODB.Recordset
        Dim pstr As String
        ' LetterFormat 0 shows the form while it fills; any other value builds the grid on a
        ' hidden form.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.TEXT = "|| Group Wise Stock Report (Special Report) ||"
        ' The caption dates come from cdt1 and cdt2, and the AS ON date is today's date, not
        ' anything read from the data.
        myform.Label3.TEXT = ("Group Wise Stock Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "  AS ON  " & Format(Now.Date, "dd/MM/yy"))

        ' Rows = 1 drops whatever an earlier run left and keeps only the header row that the row 0
        ' text below is written into.
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.set_ColWidth(0, 2000)
        ' Alignment 1 is the grid's left-centre setting and 7 its right-centre setting, so the
        ' name column reads left and the six quantity columns read right.
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "GROUP NAME")

        myform.MSHFlexGrid1.set_ColWidth(1, 1400)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "OP STOCK")

        myform.MSHFlexGrid1.set_ColWidth(2, 1400)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "PURCHASE")

        myform.MSHFlexGrid1.set_ColWidth(3, 1400)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "OTHER IN")

        myform.MSHFlexGrid1.set_ColWidth(4, 1400)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "SALE")

        myform.MSHFlexGrid1.set_ColWidth(5, 1400)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "OTHER OUT")

        myform.MSHFlexGrid1.set_ColWidth(6, 1400)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "CL STOCK")


        ' DISTINCT with ORDER BY gives one row per group in name order, so each group is reported
        ' once even when many products share it.
        pstr = "Select Distinct Groupname As Groupname From Product WHERE Groupname IN (" & P_group & ")order By Groupname"
        rsb = Nothing
        rsb = New ADODB.Recordset
        ' A static cursor is needed because RecordCount and AbsolutePosition, used for the
        ' progress handling, are not known on a forward-only cursor.
        rsb.Open(pstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' On an empty group list the recordset is already at EOF, so the loop never runs, K stays
        ' 0 and only the header row remains.
        If rsb.RecordCount > 0 Then
            rsb.MoveFirst()
        End If

        Dim nRec As Long
        nRec = rsb.RecordCount

        While Not rsb.EOF

            ' AbsolutePosition is 1-based, so REC is 1 only for the first group.
            j = rsb.AbsolutePosition()

            Dim REC As Long
            REC = j
            sts = ("Group Wise Stock Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy"))
            If Val(REC) = 1 Then
                ' The first group opens the progress display and keeps its handle. Every later
                ' group first asks pmsProcessStatus whether to stop. On True the routine closes
                ' the group recordset and the connection and leaves at once, before the totals row
                ' and the user log, so the first group is always computed.
                hndl = pmsSetProcess("Please Wait !!! Preparing Report.....", sts)
            Else
                If pmsProcessStatus(hndl, "") Then
                    If rsb.State = 1 Then
                        rsb.Close()
                    End If
                    rsb = Nothing
                    cn.Close()
                    Exit Sub
                End If
            End If
            sWstr = "Gathering Information....."
            ' & "" turns a Null group name into an empty string, and doubling single quotes lets
            ' the name sit inside the '...' literal used by every query below.
            sGrp = Replace(rsb.Fields("GROUPNAME").Value & "", "'", "''")
            ' Clearing here makes the Err.Number test after the queries reflect only this group's
            ' work, not an error from the progress call or from a previous group.
            Err.Clear()

            'Opening
            rsa = Nothing
            rsa = New ADODB.Recordset
            ' Opening stock has no date filter: every Prodstockopening row of the group's products
            ' is summed. SUM over no rows returns Null, which the IsDBNull test maps to 0; the
            ' same pattern follows each query below.
            rsa.Open("Select Sum(Prodstockopening.Quantity) As Qty From Prodstockopening INNER JOIN Product On Prodstockopening.Pno1 = Product.Pno1 Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "')", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(rsa.Fields("Qty").Value) Then
                newqty = rsa.Fields("Qty").Value
            Else
                newqty = 0
            End If
            ' State 1 is adStateOpen; closing and dropping rsa before the next Open keeps only one
            ' aggregate recordset open at a time.
            If Not IsNothing(rsa) Then
                If rsa.State = 1 Then
                    rsa.Close()
                End If
                rsa = Nothing
            End If

            'Purchase or Transfer In before the period
            If P_RTYPE = 1 Then
                'Purchase

                rsa = Nothing
                rsa = New ADODB.Recordset
                ' Inward stock before the period counts billed, free and replacement quantities
                ' together. It uses a strict < p_Dt1, so a purchase dated p_Dt1 itself is left for
                ' the period columns.
                rsa.Open("Select Sum(Purchasedetail.qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Purchase.Sdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    totalputsale = rsa.Fields("Qty").Value
                Else
                    totalputsale = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If


            ElseIf P_RTYPE = 2 Then
                'Transfer In

                rsa = Nothing
                rsa = New ADODB.Recordset
                ' The transfer-in header and detail tables have the same shape as the purchase
                ' tables, so type 2 fills totalputsale the same way.
                rsa.Open("Select Sum(TransferIndetail.qtybilled + TransferIndetail.qtyfree + TransferIndetail.qtyrepl) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And TransferIn.Sdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    totalputsale = rsa.Fields("Qty").Value
                Else
                    totalputsale = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If


            ElseIf P_RTYPE = 3 Then
                'Purchase & Transfer In

                'Purchase

                rsa = Nothing
                rsa = New ADODB.Recordset
                ' Type 3 keeps purchases and transfers in apart and adds them afterwards. If
                ' P_RTYPE is none of 1, 2 or 3, totalputsale is not assigned and keeps whatever
                ' the previous group left in it, or 0 for the first group.
                rsa.Open("Select Sum(Purchasedetail.qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Purchase.Sdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    totalbadbile = rsa.Fields("Qty").Value
                Else
                    totalbadbile = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

                'Transfer In

                rsa = Nothing
                rsa = New ADODB.Recordset
                rsa.Open("Select Sum(TransferIndetail.qtybilled + TransferIndetail.qtyfree + TransferIndetail.qtyrepl) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And TransferIn.Sdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    totalbadbilc = rsa.Fields("Qty").Value
                Else
                    totalbadbilc = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

                ' Example: 40 purchased and 15 transferred in before p_Dt1 give totalputsale = 55.
                totalputsale = Val(totalbadbile) + Val(totalbadbilc)
            End If

            ' sts is reused here. Its caption text is no longer needed, and from now on it holds
            ' the status whose debit and credit detail rows are left out of every Other In and
            ' Other Out sum, both before and within the period.
            sts = "P"

            'Other Out before the period
            rsa = Nothing
            rsa = New ADODB.Recordset
            ' Debit documents supply Other Out; Debit is joined to Debitdetail through Creditno,
            ' and lines with the excluded status are skipped.
            rsa.Open("Select Sum(Debitdetail.Quantity) As Qty From Debit INNER JOIN (Debitdetail INNER JOIN Product On Debitdetail.Pno1 = Product.Pno1) On Debit.Creditno = Debitdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Debitdetail.Status <> '" & sts & "' And Debit.Creditdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(rsa.Fields("Qty").Value) Then
                puduqty = rsa.Fields("Qty").Value
            Else
                puduqty = 0
            End If
            If Not IsNothing(rsa) Then
                If rsa.State = 1 Then
                    rsa.Close()
                End If
                rsa = Nothing
            End If

            'Other In before the period
            rsa = Nothing
            rsa = New ADODB.Recordset
            ' Credit documents supply Other In, with the same status filter and the same strict
            ' cutoff before p_Dt1.
            rsa.Open("Select Sum(Creditdetail.Quantity) As Qty From Credit INNER JOIN (Creditdetail INNER JOIN Product On Creditdetail.Pno1 = Product.Pno1) On Credit.Creditno = Creditdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Creditdetail.Status <> '" & sts & "' And Credit.Creditdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(rsa.Fields("Qty").Value) Then
                dcr_qty = rsa.Fields("Qty").Value
            Else
                dcr_qty = 0
            End If
            If Not IsNothing(rsa) Then
                If rsa.State = 1 Then
                    rsa.Close()
                End If
                rsa = Nothing
            End If

            'Sale or Transfer Out before the period
            If P_RTYPE = 1 Then
                'Sale 

                rsa = Nothing
                rsa = New ADODB.Recordset
                ' Outward quantities add the sold, free and replacement columns, mirroring the
                ' three inward columns, so both sides count free and replacement stock.
                rsa.Open("Select Sum(Saledetail.Quantity + Saledetail.freequantity + Saledetail.repqty) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Sale.Invdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    totalsales = rsa.Fields("Qty").Value
                Else
                    totalsales = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If


            ElseIf P_RTYPE = 2 Then
                'Transfer Out

                rsa = Nothing
                rsa = New ADODB.Recordset
                ' Transfers out are read from their own header and detail tables keyed by Invno,
                ' just as sales are.
                rsa.Open("Select Sum(Transferoutdetail.Quantity + Transferoutdetail.freequantity + Transferoutdetail.repqty) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Transferout.Invdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    totalsales = rsa.Fields("Qty").Value
                Else
                    totalsales = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

            ElseIf P_RTYPE = 3 Then
                'Sale & Transfer Out

                'Sale

                rsa = Nothing
                rsa = New ADODB.Recordset
                ' As with inward stock, type 3 sums sales and transfers out separately into bdbqty
                ' and bcbqty and then adds them; any other P_RTYPE leaves totalsales as the
                ' previous group set it.
                rsa.Open("Select Sum(Saledetail.Quantity + Saledetail.freequantity + Saledetail.repqty) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Sale.Invdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    bdbqty = rsa.Fields("Qty").Value
                Else
                    bdbqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

                'Transfer Out

                rsa = Nothing
                rsa = New ADODB.Recordset
                rsa.Open("Select Sum(Transferoutdetail.Quantity + Transferoutdetail.freequantity + Transferoutdetail.repqty) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Transferout.Invdate < #" & p_Dt1 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    bcbqty = rsa.Fields("Qty").Value
                Else
                    bcbqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

                ' Example: 30 sold and 8 transferred out before p_Dt1 give totalsales = 38.
                totalsales = Val(bdbqty) + Val(bcbqty)

            End If

            'Opening balance at the start of the period
            opbalqty = Val(newqty) + Val(totalputsale) + Val(dcr_qty) - Val(totalsales) - Val(puduqty)

            'Purchase or Transfer In within the period
            If P_RTYPE = 1 Then
                'Purchase

                rsa = Nothing
                ' opbalqty above rolls all history before p_Dt1 forward. Opening 100, inward 55,
                ' other in 5, outward 38 and other out 10 give 100 + 55 + 5 - 38 - 10 = 112. From
                ' here the queries use Between, which includes both p_Dt1 and p_Dt2. Together with
                ' the strict < above, each document dated p_Dt1 through p_Dt2 lands only in the
                ' period columns.
                rsa = New ADODB.Recordset
                rsa.Open("Select Sum(Purchasedetail.qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    putqty = rsa.Fields("Qty").Value
                Else
                    putqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

            ElseIf P_RTYPE = 2 Then
                'Transfer In

                rsa = Nothing
                rsa = New ADODB.Recordset
                rsa.Open("Select Sum(TransferIndetail.qtybilled + TransferIndetail.qtyfree + TransferIndetail.qtyrepl) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And TransferIn.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    putqty = rsa.Fields("Qty").Value
                Else
                    putqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

            ElseIf P_RTYPE = 3 Then
                'Purchase & Transfer In

                'Purchase

                rsa = Nothing
                rsa = New ADODB.Recordset
                ' Type 3 again keeps the two inward sources apart in purqty and tinqty, and putqty
                ' becomes their sum.
                rsa.Open("Select Sum(Purchasedetail.qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    purqty = rsa.Fields("Qty").Value
                Else
                    purqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

                'Transfer In

                rsa = Nothing
                rsa = New ADODB.Recordset
                rsa.Open("Select Sum(TransferIndetail.qtybilled + TransferIndetail.qtyfree + TransferIndetail.qtyrepl) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And TransferIn.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    tinqty = rsa.Fields("Qty").Value
                Else
                    tinqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

                ' Example: 20 purchased and 6 transferred in during the period give putqty = 26.
                putqty = Val(purqty) + Val(tinqty)
            End If

            'Sale or Transfer Out within the period
            If P_RTYPE = 1 Then
                'Sale

                rsa = Nothing
                rsa = New ADODB.Recordset
                ' salesqty holds the period outward quantity for whichever P_RTYPE applies; it
                ' feeds both the SALE column and the closing stock.
                rsa.Open("Select Sum(Saledetail.Quantity + Saledetail.freequantity + Saledetail.repqty) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    salesqty = rsa.Fields("Qty").Value
                Else
                    salesqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

            ElseIf P_RTYPE = 2 Then
                'Transfer Out

                rsa = Nothing
                rsa = New ADODB.Recordset
                rsa.Open("Select Sum(Transferoutdetail.Quantity + Transferoutdetail.freequantity + Transferoutdetail.repqty) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    salesqty = rsa.Fields("Qty").Value
                Else
                    salesqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

            ElseIf P_RTYPE = 3 Then
                'Sale & Transfer Out

                'Sale

                rsa = Nothing
                rsa = New ADODB.Recordset
                rsa.Open("Select Sum(Saledetail.Quantity + Saledetail.freequantity + Saledetail.repqty) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    saleqty = rsa.Fields("Qty").Value
                Else
                    saleqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

                'Transfer Out

                rsa = Nothing
                rsa = New ADODB.Recordset
                rsa.Open("Select Sum(Transferoutdetail.Quantity + Transferoutdetail.freequantity + Transferoutdetail.repqty) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsa.Fields("Qty").Value) Then
                    toutqty = rsa.Fields("Qty").Value
                Else
                    toutqty = 0
                End If
                If Not IsNothing(rsa) Then
                    If rsa.State = 1 Then
                        rsa.Close()
                    End If
                    rsa = Nothing
                End If

                ' Example: 25 sold and 4 transferred out in the period give salesqty = 29.
                salesqty = Val(saleqty) + Val(toutqty)
            End If

            'Other Out within the period
            rsa = Nothing
            rsa = New ADODB.Recordset
            ' dbtqty is the period Other Out; it is written to the OTHER OUT column and subtracted
            ' in the closing balance.
            rsa.Open("Select Sum(Debitdetail.Quantity) As Qty From Debit INNER JOIN (Debitdetail INNER JOIN Product On Debitdetail.Pno1 = Product.Pno1) On Debit.Creditno = Debitdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Debitdetail.Status <> '" & sts & "' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(rsa.Fields("Qty").Value) Then
                dbtqty = rsa.Fields("Qty").Value
            Else
                dbtqty = 0
            End If
            If Not IsNothing(rsa) Then
                If rsa.State = 1 Then
                    rsa.Close()
                End If
                rsa = Nothing
            End If

            'Other In within the period
            rsa = Nothing
            rsa = New ADODB.Recordset
            ' Qty is the period Other In; it shares its name with the SUM alias but is the local
            ' Double declared at the top.
            rsa.Open("Select Sum(Creditdetail.Quantity) As Qty From Credit INNER JOIN (Creditdetail INNER JOIN Product On Creditdetail.Pno1 = Product.Pno1) On Credit.Creditno = Creditdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & sGrp & "') And Creditdetail.Status <> '" & sts & "' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(rsa.Fields("Qty").Value) Then
                Qty = rsa.Fields("Qty").Value
            Else
                Qty = 0
            End If
            If Not IsNothing(rsa) Then
                If rsa.State = 1 Then
                    rsa.Close()
                End If
                rsa = Nothing
            End If

            'Closing
            closqty = Val(opbalqty) + Val(putqty) + Val(Qty) - Val(salesqty) - Val(dbtqty)

            ' closqty above continues from the opening balance: 112 + 26 inward + 3 other in - 29
            ' outward - 2 other out = 110. If any statement since Err.Clear raised an error, the
            ' group still gets a row, but with its name only. Nothing is then added to the running
            ' totals and K is not incremented.
            If Err.Number <> 0 Then
                myAdd = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myAdd + 1
                myform.MSHFlexGrid1.set_TextMatrix(myAdd, 0, rsb.Fields("GROUPNAME").Value)
                Err.Clear()
                rsb.MoveNext()
                ' Continue While skips the K increment, so K counts only groups whose figures were
                ' written.
                Continue While
            End If

            myAdd = myform.MSHFlexGrid1.Rows

            myform.MSHFlexGrid1.Rows = myAdd + 1
            myform.MSHFlexGrid1.set_TextMatrix(myAdd, 0, rsb.Fields("GROUPNAME").Value)
            ' CellFontBold applies to the cell selected by Row and Col, so they are set first to
            ' make just the group name bold.
            myform.MSHFlexGrid1.Row = myAdd
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(myAdd, 1, Val(opbalqty))
            ' The totals read each cell back with Val, so they add the figures as written into the
            ' grid, not the variables directly.
            tnewqty = Val(tnewqty) + Val(myform.MSHFlexGrid1.get_TextMatrix(myAdd, 1))

            myform.MSHFlexGrid1.set_TextMatrix(myAdd, 2, Val(putqty))
            tputqty = Val(tputqty) + Val(myform.MSHFlexGrid1.get_TextMatrix(myAdd, 2))

            myform.MSHFlexGrid1.set_TextMatrix(myAdd, 3, Val(Qty))
            toth_qty = Val(toth_qty) + Val(myform.MSHFlexGrid1.get_TextMatrix(myAdd, 3))

            myform.MSHFlexGrid1.set_TextMatrix(myAdd, 4, Val(salesqty))
            tqty = Val(tqty) + Val(myform.MSHFlexGrid1.get_TextMatrix(myAdd, 4))

            myform.MSHFlexGrid1.set_TextMatrix(myAdd, 5, Val(dbtqty))
            tdcr_qty = Val(tdcr_qty) + Val(myform.MSHFlexGrid1.get_TextMatrix(myAdd, 5))

            ' The closing column is accumulated the same way; with the example figures the row
            ' reads 112, 26, 3, 29, 2, 110.
            myform.MSHFlexGrid1.set_TextMatrix(myAdd, 6, Val(closqty))
            tclosqty = Val(tclosqty) + Val(myform.MSHFlexGrid1.get_TextMatrix(myAdd, 6))

            K = K + 1
            rsb.MoveNext()

        End While
        ' A totals row is added only when more than one group was computed, since with one group
        ' it would only repeat that row. Example: a header plus three groups is 4 rows. The first
        ' increase adds blank row 4, and the second adds row 5, which receives the totals.
        If Val(K) > 1 Then
            nRow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = nRow + 1

            nRow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = nRow + 1
            myform.MSHFlexGrid1.Row = nRow
            myform.MSHFlexGrid1.Col = 0
            ' Each cell's colour and boldness apply to the cell first selected with Row and Col.
            ' Column 0 is made yellow and bold, and each quantity cell is made yellow right after
            ' its value is written.
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(nRow, 0, "TOTAL : ")
            myform.MSHFlexGrid1.Row = nRow
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(nRow, 1, Val(tnewqty))
            myform.MSHFlexGrid1.Row = nRow
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(nRow, 2, Val(tputqty))
            myform.MSHFlexGrid1.Row = nRow
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(nRow, 3, Val(toth_qty))
            myform.MSHFlexGrid1.Row = nRow
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(nRow, 4, Val(tqty))
            myform.MSHFlexGrid1.Row = nRow
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(nRow, 5, Val(tdcr_qty))
            myform.MSHFlexGrid1.Row = nRow
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(nRow, 6, Val(tclosqty))
            myform.MSHFlexGrid1.Row = nRow
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        End If

        ' The group recordset is closed only if it is still open; on the cancel path it was
        ' already closed before leaving.
        If Not IsNothing(rsb) Then
            If rsb.State = 1 Then
                rsb.Close()
            End If
            rsb = Nothing
        End If

        Dim nrws As Integer
        nrws = myform.MSHFlexGrid1.Rows
        ' One more empty row is always appended below the last data or totals row.
        myform.MSHFlexGrid1.Rows = nrws + 1
        If myform.MSHFlexGrid1.Rows > 1 Then
            ' FixedRows = 1 keeps row 0 as the fixed header row above the data.
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If
        If myform.MSHFlexGrid1.get_Cols() > 1 Then
        End If

        ' The log entry uses the form title and at most the first 200 characters of the caption,
        ' which carries the report dates.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' hndl is still 0 here when there were no groups, since only the first group assigns it.
        pmsCloseProcess(hndl)
        ' myform is passed ByVal, so this clears only the local reference; the caller's form and
        ' its filled grid stay as they are.
        myform = Nothing
        cn.Close()
        rsa = Nothing
        rsb = Nothing
        GC.Collect()
    End Sub

End Class
