' Builds a scheme-difference report in a flex grid on the form passed in, listing sale and
' transfer-out lines whose billed-to-free ratio differs from the ratio of a purchase of the same
' product. Control runs through three nested recordsets on one ADODB connection. The outer one
' lists the selected products, the middle one reads each product's purchase quantities, and the
' inner one fetches the differing sale or transfer lines, which are written into the grid at the
' moving row1 counter. A progress dialog from SK_ModGlobal is opened on the first product and
' polled on later ones, and the end of the run writes a user log entry and closes that dialog.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex
	
	
    Public Sub NK_PurchaseScheme(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal P_TPROD1 As String, ByVal fcdt1 As String, ByVal tcdt2 As String, ByVal G_PROD As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Errors never stop the report; execution resumes at the next statement, so a failed query
        ' or grid write only leaves gaps in the output.
        On Error Resume Next
        Dim errproc As New clsPmsErrorLog
        Dim MyConnection As New ADODB.Connection
        MyConnection.Open(constring)
        Dim I As Integer
        Dim row1 As Integer
        Dim lokey As String
        Dim qtyrate, qty1 As Double

        Dim rsSchm As New ADODB.Recordset
        Dim rsPurchasedetail As New ADODB.Recordset
        Dim rspurchasetdetail3 As New Recordset
        Dim StrCondition1 As String
        Dim StrCondition2 As String
        Dim LStrSInvoiceNo As String

        Dim _Percent As Double

        Dim _err As Integer
        Dim IncCount As Long

        Dim TotalCount As Long
        Dim TotalCountRep As String

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "Scheme Difference "
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Scheme Difference [With Purchase] From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy") & " As On : " & Format(Now.Date, "dd/MM/yy")
        Else
            myform.Label3.Text = "Scheme Difference [With Purchase] From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy") & " As On : " & Format(Now.Date, "dd/MM/yy")
        End If
        ' Row 0 is the fixed header, row 1 stays blank and data starts at row 2. Each written line
        ' adds one row, so a spare empty row always follows the last one.
        myform.MSHFlexGrid1.Rows = 3

        myform.MSHFlexGrid1.set_Cols(6)
        myform.MSHFlexGrid1.FixedRows = 1

        ' Six columns are set up in order, indices 0 to 5, each left aligned (alignment value 1)
        ' in both its fixed and normal cells.
        I = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, I, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(I, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(I, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(I, 1)

        I = I + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, I, "INVDATE")
        myform.MSHFlexGrid1.set_ColWidth(I, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(I, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(I, 1)

        I = I + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, I, "PRODUCT / PARTY")
        myform.MSHFlexGrid1.set_ColWidth(I, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(I, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(I, 1)

        I = I + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, I, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(I, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(I, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(I, 1)

        I = I + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, I, "SCHEME DEFINE")
        myform.MSHFlexGrid1.set_ColWidth(I, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(I, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(I, 1)

        I = I + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, I, "SCHEME GIVEN")
        myform.MSHFlexGrid1.set_ColWidth(I, 1700)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(I, 1)
        myform.MSHFlexGrid1.set_ColAlignment(I, 1)

        I = I + 1
        I = 0
        row1 = 2
        ' With G_PROD = 1 the product is written once as a highlighted group row in column 2, so
        ' the per-line product name column 3 is hidden by giving it zero width.
        If G_PROD = 1 Then
            myform.MSHFlexGrid1.set_ColWidth(3, 0)
        End If
        ' P_TPROD1 is pasted directly inside IN (...), so it must already be a comma-separated
        ' list of pno1 values in SQL form. The right join keeps purchase rows whose product record
        ' is missing.
        lokey = "select distinct(purchasedetail.pno1),product.pname" & " " _
        & "from product right join purchasedetail on product.pno1=purchasedetail.pno1" & " " _
        & "where purchasedetail.pno1 in(" & P_TPROD1 & ") order by product.pname"


        rsPurchasedetail = Nothing
        rsPurchasedetail = New ADODB.Recordset
        ' A static cursor is used so that RecordCount and AbsolutePosition are available for the
        ' empty check and the progress counter.
        rsPurchasedetail.Open(lokey, MyConnection, CursorTypeEnum.adOpenStatic)
        If rsPurchasedetail.RecordCount > 0 Then


            TotalCount = rsPurchasedetail.RecordCount
            rsPurchasedetail.MoveFirst()

            While Not rsPurchasedetail.EOF
                ' Progress is shown only when letterformat is 0. AbsolutePosition is 1-based, so
                ' the first product opens the dialog and later products update it; if
                ' pmsProcessStatus returns True the method returns at once.
                If letterformat = 0 Then
                    TotalCountRep = CStr(rsPurchasedetail.AbsolutePosition)
                    IncCount = CLng(TotalCountRep)
                    TotalCountRep = "Scheme Diff [With Purchase] From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")
                    If Val(IncCount) = 1 Then
                        _err = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", TotalCountRep)
                    Else
                        If SK_ModGlobal.pmsProcessStatus(_err, TotalCountRep) Then
                            Exit Sub
                        End If
                    End If
                End If
                ' Every purchase row of the product is read and MoveLast picks the final one.
                ' Ordering by pname does not separate rows of one product, so which purchase is
                ' used follows the provider's row order.
                lokey = "select product.pno1,product.pname,purchasedetail.qtybilled,purchasedetail.qtyfree" & " " & _
                       "from (purchasedetail left join product on product.pno1=purchasedetail.pno1)" & " " & _
                       "where purchasedetail.pno1= " & rsPurchasedetail("pno1").Value & " order by product.pname"
                rspurchasetdetail3 = Nothing
                rspurchasetdetail3 = New Recordset
                rspurchasetdetail3.Open(lokey, MyConnection, CursorTypeEnum.adOpenStatic)
                If rspurchasetdetail3.RecordCount > 0 Then
                    rspurchasetdetail3.MoveLast()
                    ' Quantities reset per product, so a Null or zero billed or free value counts
                    ' as 0 instead of carrying over from the previous product.
                    qtyrate = 0.0#
                    qty1 = 0.0#

                    If Not IsDBNull(rspurchasetdetail3.Fields("qtybilled").Value) And rspurchasetdetail3.Fields("qtybilled").Value <> 0 Then
                        qtyrate = rspurchasetdetail3.Fields("qtybilled").Value
                    End If
                    If Not IsDBNull(rspurchasetdetail3.Fields("qtyfree").Value) And rspurchasetdetail3.Fields("qtyfree").Value <> 0 Then
                        qty1 = rspurchasetdetail3.Fields("qtyfree").Value
                    End If

                    ' The scheme ratio is billed divided by free, rounded to two decimals. For
                    ' example, 10 billed and 1 free gives 10.00, and 12 billed and 5 free gives
                    ' 2.40. When nothing is free, the billed quantity itself is the ratio, so 10
                    ' billed and 0 free gives 10.00.
                    If qty1 <> 0 Then
                        _Percent = CDbl(VB.Format(qtyrate / qty1, "###0.00"))
                    Else
                        _Percent = CDbl(VB.Format(qtyrate, "###0.00"))
                    End If

                    ' qtype 1 reads sales only, qtype 2 reads transfer-outs only, and any other
                    ' value reads both. The iif applies the same ratio rule per line, comparing
                    ' the plain quantity when free is 0, so only lines differing from _Percent are
                    ' returned. Dates are placed between # delimiters as Jet date literals.
                    If qtype = 1 Then
                        lokey = "select '1' as type1,party.pname,sale.invno,sale.invdate,saledetail.quantity,saledetail.freequantity from " & _
                                "(saledetail left join sale on saledetail.invno=sale.invno)" & _
                                "left join party on party.pcode =sale.pcode " & _
                                "where iif(saledetail.freequantity=0,saledetail.quantity <> " & _Percent & " ,format(saledetail.quantity / saledetail.freequantity,'###0.00') <> " & _Percent & " )" & _
                                "and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1= " & rspurchasetdetail3.Fields("pno1").Value & ""
                    ElseIf qtype = 2 Then
                        lokey = "select '2' as type1,party.pname,transferout.invno,transferout.invdate,transferoutdetail.quantity,transferoutdetail.freequantity from " & _
                                "(transferoutdetail left join transferout on transferoutdetail.invno=transferout.invno)" & _
                                "left join party on party.pcode =transferout.pcode " & _
                                "where iif(transferoutdetail.freequantity=0,transferoutdetail.quantity <> " & _Percent & " ,format(transferoutdetail.quantity / transferoutdetail.freequantity,'###0.00') <> " & _Percent & " )" & _
                                "and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferoutdetail.pno1=" & rspurchasetdetail3.Fields("pno1").Value & ""
                    Else
                        StrCondition1 = "select '1' as type1,party.pname,sale.invno,sale.invdate,saledetail.quantity,saledetail.freequantity from " & _
                                    "(saledetail left join sale on saledetail.invno=sale.invno)" & _
                                        "left join party on party.pcode =sale.pcode " & _
                                        "where  iif(saledetail.freequantity=0,saledetail.quantity <> " & _Percent & " ,format(saledetail.quantity / saledetail.freequantity,'###0.00') <> " & _Percent & " )" & _
                                        "and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1= " & rspurchasetdetail3.Fields("pno1").Value & ""

                        StrCondition2 = "select '2' as type1,party.pname,transferout.invno,transferout.invdate,transferoutdetail.quantity,transferoutdetail.freequantity from " & _
                                                        "(transferoutdetail left join transferout on transferoutdetail.invno=transferout.invno)" & _
                                                        "left join party on party.pcode =transferout.pcode " & _
                                                        "where iif(transferoutdetail.freequantity=0,transferoutdetail.quantity <> " & _Percent & " ,format(transferoutdetail.quantity / transferoutdetail.freequantity,'###0.00') <> " & _Percent & " )" & _
                                                "and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferoutdetail.pno1=" & rspurchasetdetail3.Fields("pno1").Value & ""

                        ' The two selects are combined with Union, which also drops identical
                        ' rows. type1 ('1' or '2') keeps track of which table each row came from,
                        ' and the result is sorted by party name.
                        lokey = StrCondition1 & " Union " & StrCondition2 & " Order By Pname"
                    End If

                    rsSchm = Nothing
                    rsSchm = New ADODB.Recordset
                    rsSchm.Open(lokey, MyConnection, CursorTypeEnum.adOpenStatic)
                    If rsSchm.RecordCount > 0 Then

                        ' In grouped mode, a yellow product header row is written before the
                        ' product's lines. It is added only when there is at least one differing
                        ' line.
                        If G_PROD = 1 Then
                            myform.MSHFlexGrid1.Row = row1
                            myform.MSHFlexGrid1.col = 2
                            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            myform.MSHFlexGrid1.set_TextMatrix(row1, 2, rspurchasetdetail3.Fields("pname").Value)
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            row1 = row1 + 1
                        End If
                        rsSchm.MoveFirst()

                        While Not rsSchm.EOF
                            ' The column index restarts at 0 for each grid row and is advanced in
                            ' the same order as the header columns.
                            I = 0
                            ' The type1 tag chooses the invoice prefix, so a sale invoice shows as
                            ' SALE-<invno> and a transfer-out as TOUT-<invno>.
                            If rsSchm.Fields("type1").Value = "1" Then
                                LStrSInvoiceNo = "SALE-"
                            Else
                                LStrSInvoiceNo = "TOUT-"
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(row1, I, LStrSInvoiceNo & rsSchm.Fields("invno").Value)

                            I = I + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row1, I, VB.Format(rsSchm.Fields("invdate").Value, "dd/MM/yy"))

                            I = I + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row1, I, rsSchm.Fields("pname").Value)

                            I = I + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row1, I, rspurchasetdetail3.Fields("pname").Value)


                            I = I + 1
                            ' The defined scheme comes from the purchase, e.g. "10+1". The given
                            ' scheme in the next column is the line's own "quantity +
                            ' freequantity".
                            myform.MSHFlexGrid1.set_TextMatrix(row1, I, CStr(qtyrate) & "+" & CStr(qty1))

                            I = I + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row1, I, rsSchm.Fields("quantity").Value & " + " & rsSchm.Fields("freequantity").Value)

                            I = I + 1
                            ' The grid is grown before row1 advances, so the next write always
                            ' targets an existing row.
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            row1 = row1 + 1
                            rsSchm.MoveNext()
                        End While


                    End If

                    ' State 1 means open. The per-product recordsets are closed and released on
                    ' every pass because the same variables are reopened for the next product.
                    If Not IsNothing(rsSchm) Then
                        If rsSchm.State = 1 Then
                            rsSchm.Close()
                        End If
                        rsSchm = Nothing
                    End If
                End If
                If Not IsNothing(rspurchasetdetail3) Then
                    If rspurchasetdetail3.State = 1 Then
                        rspurchasetdetail3.Close()
                    End If
                    rspurchasetdetail3 = Nothing
                End If

                rsPurchasedetail.MoveNext()

            End While

        End If

        ' The outer product recordset is closed only after every product has been processed.
        If Not IsNothing(rsPurchasedetail) Then
            If rsPurchasedetail.State = 1 Then
                rsPurchasedetail.Close()
            End If
            rsPurchasedetail = Nothing
        End If

        ' letterformat 0 shows the filled form; any other value keeps it hidden and also skipped
        ' the progress dialog above.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The log entry takes the form caption and at most the first 200 characters of the heading
        ' text.
        Call SK_ModGlobal.WriteUserlog(myform.Text, (Mid(myform.Label3.Text, 1, 200)), "", "")
        ' _err holds the handle from pmsSetProcess; when no dialog was opened it is still 0.
        SK_ModGlobal.pmsCloseProcess(_err)
        MyConnection.Close()
        rsPurchasedetail = Nothing
        rspurchasetdetail3 = Nothing
        rsSchm = Nothing
        ' A garbage collection is forced after the COM recordset and connection references are
        ' dropped.
        GC.Collect()
    End Sub

End Class
