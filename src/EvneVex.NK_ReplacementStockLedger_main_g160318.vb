' Gathers the inputs for a replacement stock ledger report and then passes them to
' NK_ReplacementStockLedger_g160318. It settles a date range from the arguments, from the
' company's financial year or through Sk_CallDateDialog. It then lists each product with
' replacement movement and lets the user pick some on SK_FrmCusparty. The ticked product numbers,
' two option flags and the formatted dates are read back from that form's grids, the request is
' pushed onto DispRecord, and the report routine runs. The ADODB connection opened at the start is
' closed before each Exit Sub that follows it.
Imports ADODB
Partial Public Class EvneVex

    Public Sub NK_ReplacementStockLedger_main_g160318(ByVal myform As System.Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With Resume Next, any statement below that raises an error is skipped and the next one
        ' runs.
        On Error Resume Next
        Dim cnn As New ADODB.Connection

        Dim sstrings As String
        Dim fld2 As String, fld3 As String
        Dim cols1 As String, cols2 As String, cols3 As String
        Dim strprice As String, strprice1 As String
        Dim i As Integer, j As Integer

        Dim partyno As String
        Dim k As Integer
        ' The connection string is also stored in ADOStrcnn before the calling form's grid and the
        ' selection form's grids are cleared.
        cnn.Open(constring) : ADOStrcnn = constring
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        Dim cdt11 As Date


        ' cdt1 and cdt2 are not declared in this method, and the dates formatted later come from
        ' them rather than from the arguments.
        cdt1 = cddt1
        cdt2 = cddt2


        ' When UseReportDateUniv is False, the company table supplies defaults and the date dialog
        ' is always shown. When True, the dialog appears only if the passed range is unusable.
        If UseReportDateUniv = False Then ' True If Professional Version Then
            Dim Rs As New ADODB.Recordset
            sstrings = "SELECT yearfrom, yearto,prefix From company"
            Rs.Open(sstrings, cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A value that is not a date, or that equals the text "12:00:00 AM", counts as unset,
            ' and then yearfrom and yearto become the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = Rs!yearfrom : cdt1.AddDays(-1)
                cdt2 = Rs!yearto : cdt1.AddDays(1)
                cdt11 = Rs!yearfrom : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            Rs.Close()


            ' A dialog result of 5 cancels the report before any product list is built.
            If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Sub
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Sub

            End If
        End If

        Dim dt1 As String
        Dim dt2 As String
        ' Both dates become month/day/year text for the report routine and the display record.
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' The union keeps one row per product name and number with a replacement quantity above
        ' zero in sale, transfer-out, purchase, transfer-in, pack or sample details. It also keeps
        ' any product with any row in replace-in or replace-out details, and sorts the result by
        ' name.
        sstrings = "select product.pname,product.pno1 from product inner join saledetail on saledetail.pno1=product.pno1 where saledetail.repqty >0 union select product.pname,product.pno1 from product inner join TRANSFERoutdetail on TRANSFERoutdetail.pno1=product.pno1 where transferoutdetail.repqty > 0 union select product.pname,product.pno1 from product inner join purchasedetail on purchasedetail.pno1=product.pno1 where purchasedetail.qtyrepl >0 union select product.pname,product.pno1 from product inner join TRANSFERindetail on TRANSFERindetail.pno1=product.pno1 where transferindetail.qtyrepl>0 union select product.pname,product.pno1 from product inner join replaceindetail on  replaceindetail.pno1=product.pno1 union select product.pname,product.pno1 from product inner join replaceoutdetail on  replaceoutdetail.pno1=product.pno1 union select product.pname,product.pno1 from product inner join packdetail on product.pno1=packdetail.pno1 where packdetail.repqty>0"
        sstrings = sstrings & " union select product.pname,product.pno1 from product inner join sampledetail on product.pno1=sampledetail.pno1 where sampledetail.repqty>0"
        sstrings = sstrings & " order by product.pname"
        cols1 = "Select Product, Pno1"
        cols2 = "3000,1800"
        cols3 = "1,1"

        fld2 = "INCLUDE WEIGHT, INCLUDE CASE"
        fld3 = "SELECT TYPE"

        strprice = "1"
        strprice1 = "3000" ' Type Combo
        ' Captions, widths and option labels for the selection form are passed here, and that
        ' form's grids are read back after this call returns.
        Sk_LoadCusparty(sstrings, 0, cols1, cols2, cols3, 1, cnn, 0, "", "INCLUDE ALL TRANSACTION", fld2, 1, fld3, strprice1, strprice, 1, cnn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' Ticking cbCheckReject on the form abandons the report.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cnn.Close()
            Exit Sub
        End If
        j = 0
        ' A grid with a single row holds only its header, so there is no product to choose.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cnn.Close()
            Exit Sub
        End If

        ' Rows whose column 1 reads 1 are ticked, and their column 3 values are joined with
        ' commas. For example, ticks on two rows holding P2 and P4 give "P2,P4".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If partyno = "" Then
                    partyno = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    partyno = partyno & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                k = k + 1
                j = j + 1
            End If
        Next i
        ' When nothing is ticked, every listed row is used. For example, three rows holding A, B
        ' and C give "A,B,C".
        If j = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If partyno = "" Then
                    partyno = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    partyno = partyno & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                k = k + 1
            Next i
        End If

        Dim DispQty As Integer
        If SK_FrmCusparty.Check1.Checked = True Then
            DispQty = 1
        Else
            DispQty = 0
        End If
        Dim intinvtnamewise As Integer
        Dim invtnamewise As Integer
        ' Rows 1 and 2 of MSHFlexGrid2 hold two option ticks that set invtnamewise and
        ' intinvtnamewise, which stay 0 when unticked.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            invtnamewise = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            intinvtnamewise = 1
        End If
        cnn.Close()
        If partyno = "" Then Exit Sub
        ' DispStack is passed by value, so this increment changes only the local copy used to pick
        ' the DispRecord slot.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "REPLACEMENT STOCK LEDGER "
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cddt1
        DispRecord(DispStack, 4) = cddt2
        DispRecord(DispStack, 4) = dt1
        DispRecord(DispStack, 5) = dt2
        DispRecord(DispStack, 6) = partyno
        ' The report runs here with the chosen dates, the product list and the option flags.
        Call NK_ReplacementStockLedger_g160318(myform, constring, dt1, dt2, cdt1, cdt2, DispQty, partyno, invtnamewise, intinvtnamewise, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
    End Sub


End Class
