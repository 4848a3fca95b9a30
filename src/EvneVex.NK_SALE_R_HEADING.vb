' Builds the column headings for a sales register grid and writes them into the MSHFlexGrid1 grid
' on the passed form. It reads the two tax names from the parameter table, then fills the 1-based
' Head array in order: fixed invoice headings, a group of headings for each row of mytemp2, one
' heading per account in P_AcName, then totals and optional columns. The final heading count J
' sets the grid's column count. When XXX is zero the headings go into row 0 and column widths and
' alignments are set; otherwise they go into a new highlighted row after P_Row, and the function
' returns the row that follows it.
Partial Public Class EvneVex
    Function NK_SALE_R_HEADING(ByVal constring As String, ByVal myform As Object, ByRef Head As Object, ByVal multidis As Object, ByVal W_MULTID As Object, ByVal mytemp2 As ADODB.Recordset, ByVal calon As Object, ByVal mrec As Object, ByVal P_AcName As Object, ByVal sw_nocase As Boolean, ByVal sw_product As Boolean, ByVal sw_FreeGoods As Boolean, ByVal P_Row As Long, ByVal XXX As Integer) As Object
        ' Any failing step, such as an out-of-range Head index or a missing field, is skipped and
        ' execution carries on with the next line.
        On Error Resume Next
        Dim prec As ADODB.Recordset
        Dim cncmd As ADODB.Connection
        Dim I, K, L As Object
        Dim J, ACID As Integer
        Dim errlog As New clsPmsErrorLog
        cncmd = New ADODB.Connection
        cncmd.Open(constring)
        prec = New ADODB.Recordset
        If prec.State = ADODB.ObjectStateEnum.adStateOpen Then prec.Close()
        ' Only the current (first) record's LocalTaxName and CentralTaxName are read, and they
        ' become headings 7 and 8.
        prec.Open("select * from parameter", cncmd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' J is always the index of the last heading written, so its final value equals the number
        ' of grid columns. The fixed block below fills Head(1) to Head(20), which map to grid
        ' columns 0 to 19.
        J = 1
        Head(J) = "Inv. No."
        J = J + 1
        Head(J) = "Inv. Date"
        J = J + 1
        Head(J) = "Party Name"
        J = J + 1
        Head(J) = "Address"
        J = J + 1
        Head(J) = "City"
        J = J + 1
        Head(J) = "Inv Type"
        J = J + 1
        Head(J) = prec.Fields("LocalTaxName").Value
        J = J + 1
        Head(J) = prec.Fields("CentralTaxName").Value
        J = J + 1
        Head(J) = "DL No."
        J = J + 1
        Head(J) = "Stock Trs."

        J = J + 1
        Head(J) = "Sales"
        J = J + 1
        Head(J) = "Discount"

        J = J + 1
        Head(J) = "Disc 1"
        J = J + 1
        Head(J) = "Disc 2"
        J = J + 1
        Head(J) = "Total"
        J = J + 1
        Head(J) = "Free Val."
        J = J + 1
        Head(J) = "FreeTaxOnAmt"
        J = J + 1
        Head(J) = "TaxOn Free"
        J = J + 1
        Head(J) = "QTY * MRP"
        J = J + 1
        Head(J) = "FREE * MRP"

        ' Each mytemp2 row adds 5 headings, or 8 when sw_FreeGoods is set. For example, 2 products
        ' without free goods take J from 20 to 30.
        If mytemp2.RecordCount > 0 Then
            mytemp2.MoveFirst()
            Do While Not mytemp2.EOF
                J = J + 1
                Head(J) = "Sale Amt."
                J = J + 1
                Head(J) = "Net Sale"
                J = J + 1
                Head(J) = "On Amt.[" & mytemp2.Fields("pname").Value & "]"
                J = J + 1
                If sw_FreeGoods Then
                    Head(J) = "On Amt.Fr.[" & mytemp2.Fields("pname").Value & "]"
                    J = J + 1
                End If
                ' J was already advanced after the "On Amt.[...]" heading, so this write lands in
                ' a fresh slot. The increment that follows leaves J pointing at the slot the calon
                ' heading overwrites.
                Head(J) = mytemp2.Fields("pname").Value
                J = J + 1
                If sw_FreeGoods Then
                    Head(J) = mytemp2.Fields("pname").Value & " [Fr.]"
                    J = J + 1
                End If
                ' calon chooses the basis: 1 gives sale amount, 2 gives net sale, and any other
                ' value gives "On Amt.". The same choice is repeated for the (T) and +Tax headings
                ' near the end.
                If (calon = 1) Then
                    Head(J) = "Sale Amt.+" + mytemp2.Fields("pname").Value
                    If sw_FreeGoods Then
                        J = J + 1
                        Head(J) = "Sale Amt.+" + mytemp2.Fields("pname").Value & " [Fr.]"
                    End If
                Else
                    If calon = 2 Then
                        Head(J) = "Net Sale+" + mytemp2.Fields("pname").Value
                        If sw_FreeGoods Then
                            J = J + 1
                            Head(J) = "Net Sale+" + mytemp2.Fields("pname").Value & " [Fr.]"
                        End If
                    Else
                        Head(J) = "On Amt.+" + mytemp2.Fields("pname").Value
                        If sw_FreeGoods Then
                            J = J + 1
                            Head(J) = "On Amt.+" + mytemp2.Fields("pname").Value & " [Fr.]"
                        End If
                    End If
                End If

                mytemp2.MoveNext()
            Loop
        End If
        J = J + 1
        Head(J) = "Cash Dis."
        J = J + 1
        Head(J) = "Adj/Frt."
        ' When mrec is positive, each index of P_AcName's first dimension adds one heading. That
        ' heading is the numeric account id from column 0, converted to Integer.
        If (mrec) > 0 Then
            For I = LBound(P_AcName) To UBound(P_AcName)
                J = J + 1
                ACID = P_AcName(I, 0)
                Head(J) = ACID
            Next
        End If
        J = J + 1
        Head(J) = "Round"
        J = J + 1
        Head(J) = "Gross"
        J = J + 1
        Head(J) = "Narration"
        J = J + 1
        If calon = 1 Then
            Head(J) = "Sale Amt(T)"
        Else
            If calon = 2 Then
                Head(J) = "Net Sale(T)"
            Else
                Head(J) = "On Amt.(T)"
            End If
        End If
        J = J + 1
        Head(J) = "Tax(T)"
        J = J + 1
        If calon = 1 Then
            Head(J) = "Sale Amt+Tax"
        Else
            If calon = 2 Then
                Head(J) = "NetSale+Tax"
            Else
                Head(J) = "On Amt+Tax"
            End If
        End If

        J = J + 1
        Head(J) = "Total Qty"
        J = J + 1
        Head(J) = "Product Code"
        J = J + 1
        Head(J) = "Lr no"
        J = J + 1
        Head(J) = "Free+C.Dis"
        J = J + 1
        Head(J) = "Cash Bill"
        J = J + 1
        Head(J) = "Credit Bill"
        If sw_nocase = True Then
            J = J + 1
            Head(J) = "NoOfCase"
        End If
        If sw_product = True Then
            J = J + 1
            Head(J) = "Product Details"
        End If
        ' When a section is appended (XXX > 0), the column count only grows and is never reduced.
        ' This keeps wider earlier sections intact. In heading-row mode the count is set to
        ' exactly J.
        If XXX > 0 Then
            If myform.MSHFlexGrid1.get_Cols() < J Then myform.MSHFlexGrid1.set_Cols(J)
        Else
            myform.MSHFlexGrid1.set_Cols(J)
        End If
        ' The heading row goes into a newly added row. For example, with P_Row = 5 the headings
        ' are written in row 6.
        If XXX > 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            P_Row = P_Row + 1
        End If
        ' Head is 1-based and grid columns are 0-based, so column K shows Head(K + 1).
        For K = 0 To J - 1
            If XXX > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(P_Row, K, Head(K + 1))
                ' CellBackColor and CellFontBold apply to the current cell, so Row and Col must be
                ' set first.
                myform.MSHFlexGrid1.Row = P_Row
                myform.MSHFlexGrid1.Col = K
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True
            Else
                myform.MSHFlexGrid1.set_TextMatrix(0, K, Head(K + 1))
            End If
        Next K
        If XXX = 0 Then

            ' Column 14 onward, starting at "Total", defaults to width 1500. The headings are
            ' matched by text because their positions shift with the number of products and
            ' accounts. Text columns get alignment 1 (left) and amount columns get 7 (right).
            For L = 14 To J - 1
                myform.MSHFlexGrid1.set_ColWidth(L, 1500)
                If myform.MSHFlexGrid1.get_TextMatrix(0, L) = "Product Details" Or myform.MSHFlexGrid1.get_TextMatrix(0, L) = "NoOfCase" Or myform.MSHFlexGrid1.get_TextMatrix(0, L) = "Product Code" Or myform.MSHFlexGrid1.get_TextMatrix(0, L) = "Lr no" Or myform.MSHFlexGrid1.get_TextMatrix(0, L) = "Narration" Then
                    myform.MSHFlexGrid1.set_ColAlignment(L, 1)
                Else
                    myform.MSHFlexGrid1.set_ColAlignment(L, 7)
                End If

                If myform.MSHFlexGrid1.get_TextMatrix(0, L) = "Narration" Then
                    myform.MSHFlexGrid1.set_ColWidth(L, 2500)
                Else
                    If myform.MSHFlexGrid1.get_TextMatrix(0, L) = "Total Qty" Then
                        myform.MSHFlexGrid1.set_ColWidth(L, 1000)
                    End If
                End If
            Next L
        End If
        ' A further row is added so that the returned P_Row points below the heading row, ready
        ' for data. In the earlier example that gives 7.
        If XXX > 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            P_Row = P_Row + 1
        Else
            ' These widths and alignments cover the fixed invoice columns and are applied only
            ' when the headings are in row 0.
            myform.MSHFlexGrid1.set_ColWidth(0, 3500)
            myform.MSHFlexGrid1.set_ColWidth(1, 1500)
            myform.MSHFlexGrid1.set_ColWidth(2, 3000)
            myform.MSHFlexGrid1.set_ColWidth(3, 2000)
            myform.MSHFlexGrid1.set_ColWidth(4, 1500)
            myform.MSHFlexGrid1.set_ColWidth(5, 1300)
            myform.MSHFlexGrid1.set_ColWidth(6, 1800)
            myform.MSHFlexGrid1.set_ColWidth(7, 1500)
            myform.MSHFlexGrid1.set_ColWidth(8, 1500)
            myform.MSHFlexGrid1.set_ColWidth(9, 1500)
            myform.MSHFlexGrid1.set_ColWidth(10, 1500)
            myform.MSHFlexGrid1.set_ColWidth(11, 1500)

            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColAlignment(3, 1)
            myform.MSHFlexGrid1.set_ColAlignment(4, 1)
            myform.MSHFlexGrid1.set_ColAlignment(5, 1)
            myform.MSHFlexGrid1.set_ColAlignment(6, 1)
            myform.MSHFlexGrid1.set_ColAlignment(7, 1)
            myform.MSHFlexGrid1.set_ColAlignment(8, 1)
            myform.MSHFlexGrid1.set_ColAlignment(9, 7)
            myform.MSHFlexGrid1.set_ColAlignment(10, 7)
            myform.MSHFlexGrid1.set_ColAlignment(11, 7)
            myform.MSHFlexGrid1.set_ColAlignment(12, 7)
            myform.MSHFlexGrid1.set_ColAlignment(13, 7)
            ' A W_MULTID of zero hides Disc 1 and Disc 2 (grid columns 12 and 13) by giving them
            ' zero width.
            If W_MULTID = 0 Then
                myform.MSHFlexGrid1.set_ColWidth(12, 0)
                myform.MSHFlexGrid1.set_ColWidth(13, 0)
            End If
        End If

        If cncmd.State = ADODB.ObjectStateEnum.adStateOpen Then cncmd.Close()
        ' In heading-row mode P_Row comes back unchanged. Because it is passed ByVal, the caller's
        ' variable changes only through this return value.
        NK_SALE_R_HEADING = P_Row

    End Function
End Class
