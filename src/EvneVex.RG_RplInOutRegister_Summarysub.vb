' Builds a two-part replacement register in the caller's grid. The outward part lists replaceout
' detail lines dated between the two parameter dates, with totals. The inward part lists replacein
' lines whose Rploutno is one of those outward invoice numbers, with totals and a quantity and
' amount balance. The outward query must run first because it collects the distinct invoice
' numbers, and the invno field's type and size, that the inward query binds as parameters. A
' single row counter k carries the write position through both sections, and the grid's Rows count
' is grown to stay ahead of it.
Partial Public Class EvneVex


    'Ref IT Case# 210
    Public Sub RG_RplInOutRegister_Summarysub(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error makes execution continue at the next statement. A failing open, query
        ' or field conversion therefore does not stop the method, and later steps run on whatever
        ' state was left.
        On Error Resume Next
        ' oqty and oamt total the outward FixQty and FixRate values, and mmqty and mmamt total the
        ' inward quantity and amount. The closing balances are their differences.
        Dim oqty As Double
        Dim oamt As Double
        Dim mmqty As Double
        Dim mmamt As Double

        Dim myConnection As ADODB.Connection
        Dim Rs As Object
        Dim strsql As Object
        Dim icnt As Object
        Dim I As Object
        Dim k As Object
        Dim j As Object
        Dim itot As Object
        Dim isrno As Object
        Dim Pgprocess As Object
        Dim InvStr As String
        Dim pclserror As New clsPmsErrorLog
        Dim EventFilter As String
        Dim Evealias As Object

        Dim iPos As Object
        Dim lngCurCnt As Object
        Dim Issnothing As Boolean
        Dim cmd As ADODB.Command
        Dim invList As New List(Of Object)
        Dim invType As Object
        Dim invSize As Object
        Dim inMarks As String

        myConnection = New ADODB.Connection
        With myConnection
            .Open(constring)
        End With

        ' Dropping the grid to zero rows and columns discards any earlier report before the layout
        ' is rebuilt.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        'outward detail
        myform.MSHFlexGrid1.Rows = 3
        ' Row 0 is the fixed header, row 1 stays blank, and row 2 holds the first section title.
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.Fixedrows = 1

        Dim iauQty As Double
        Dim nowhatsappstring As String

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
        myform.MSHFlexGrid1.set_ColWidth(0, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
        myform.MSHFlexGrid1.set_ColWidth(1, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Product Name")
        myform.MSHFlexGrid1.set_ColWidth(2, 3500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "Batch No")
        myform.MSHFlexGrid1.set_ColWidth(3, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "Rim Qty")
        myform.MSHFlexGrid1.set_ColWidth(4, 1000)
        ' Numeric columns use MSHFlexGrid alignment 7 (right centre), while the text columns above
        ' use 1 (left centre).
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "Fix Qty")
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)


        ' k is the next grid row to write, and it starts below the header and the blank row.
        k = 2
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(2, 2, "Out Report")
        k = k + 1

        ' Rows is kept one greater than k so the next set_TextMatrix(k, ...) finds an existing
        ' row. For example, after the title at row 2, k is 3 and Rows is 4.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Text = "Rpl In Out Register (Summary)"
        myform.Label3.Text = "Rpl In Out Register Summary From " & cdt1 & " To " & cdt2
        myform.Show()

        ' The LEFT JOINs keep an outward header even when it has no detail or product match. val()
        ' sorts invoice numbers numerically, so 10 follows 9.
        strsql = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 where replaceout.invdate between ? and ? order by val(replaceout.invno)"
        cmd = New ADODB.Command
        cmd.ActiveConnection = myConnection
        cmd.CommandText = strsql
        ' The query dates come from p_Dt1 and p_Dt2 parsed with the invariant culture; cdt1 and
        ' cdt2 are only shown in captions.
        cmd.Parameters.Append(cmd.CreateParameter("pDt1", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, Date.Parse(p_Dt1, Globalization.CultureInfo.InvariantCulture)))
        cmd.Parameters.Append(cmd.CreateParameter("pDt2", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, Date.Parse(p_Dt2, Globalization.CultureInfo.InvariantCulture)))
        Rs = Nothing
        Rs = New ADODB.Recordset
        ' A static cursor lets RecordCount be read once the loop has finished.
        Rs.Open(cmd, System.Reflection.Missing.Value, ADODB.CursorTypeEnum.adOpenStatic)
        ' The inward IN-list parameters are created with this type and size so they match the
        ' outward invoice number column.
        invType = Rs.Fields("invno").Type
        invSize = Rs.Fields("invno").DefinedSize

        Dim tmpstring1 As String
        While Rs.EOF = False
            ' tmpstring1 is later tested only to learn whether any outward row was read.
            If tmpstring1 = "" Then tmpstring1 = Rs.Fields("invno").Value Else tmpstring1 = tmpstring1 & "," & Rs.Fields("invno").Value
            ' One invoice can have several detail rows, so duplicates are skipped. For example,
            ' rows for 5, 5 and 7 give the list [5, 7].
            If Not invList.Contains(Rs.Fields("invno").Value) Then invList.Add(Rs.Fields("invno").Value)


            myform.MSHFlexGrid1.set_TextMatrix(k, 0, Rs.Fields("invno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 1, Rs.Fields("invdate").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 2, Rs.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 3, Rs.Fields("batchno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 4, Rs.Fields("quantity").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 5, Rs.Fields("FixQty").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 6, Format(Rs.Fields("FixRate").Value, "########0.00"))
            ' Totals come from the Fix columns; the Rim Qty column is shown but not summed.
            oqty = oqty + Rs.Fields("FixQty").Value
            oamt = oamt + Rs.Fields("FixRate").Value
            k = k + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            Rs.MoveNext()
        End While

        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        ' RecordCount counts detail rows, not distinct invoices.
        myform.MSHFlexGrid1.set_TextMatrix(k, 2, "Total : " & Rs.RecordCount)

        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(k, 5, oqty)

        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(k, 6, Format(oamt, "########0.00"))
        ' Skipping two rows leaves a blank line before the next section, and Rows grows by two to
        ' match.
        k = k + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(k, 2, "In Report")
        k = k + 1

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' State 1 is ADO's open state.
        If Not IsNothing(Rs) Then
            If Rs.State = 1 Then
                Rs.Close()
                Rs = Nothing
            End If
        End If


        'inward detail
        If tmpstring1 = "" Then
            ' With no outward rows, the method ends after the In Report title, writing no inward
            ' section and no user log entry.
            myConnection.Close()
            Exit Sub
        End If

        ' One placeholder is added per distinct invoice, so [5, 7] gives "?,?".
        inMarks = ""
        For Each invVal As Object In invList
            If inMarks = "" Then inMarks = "?" Else inMarks = inMarks & ",?"
        Next
        ' Inward rows are chosen by the outward invoice they reference, not by their own credit
        ' date.
        strsql = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity,  replaceindetail.amount FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1 where replacein.Rploutno IN (" & inMarks & ") order by val(replacein.Rploutno)"
        cmd = New ADODB.Command
        cmd.ActiveConnection = myConnection
        cmd.CommandText = strsql
        For Each invVal As Object In invList
            ' Parameters are appended in invList order, the same order the placeholders were built
            ' in, because ADO binds them by position.
            cmd.Parameters.Append(cmd.CreateParameter("", invType, ADODB.ParameterDirectionEnum.adParamInput, invSize, invVal))
        Next
        Rs = Nothing
        Rs = New ADODB.Recordset
        Rs.Open(cmd, System.Reflection.Missing.Value, ADODB.CursorTypeEnum.adOpenStatic)

        Dim ipaiQty As Double

        While Rs.EOF = False
            ' On the first inward row (AbsolutePosition 1) the progress window opens. On later
            ' rows pmsProcessStatus is polled, and a True result closes the recordset and
            ' connection and leaves the grid partly filled.
            lngCurCnt = Rs.AbsolutePosition
            iPos = lngCurCnt
            EventFilter = "Rpl In Out Register (Summary) " & cdt1 & " To " & cdt2
            If Val(iPos) = 1 Then
                Pgprocess = pmsSetProcess("Please Wait !!! Preparing Report.....", EventFilter)
            Else
                If pmsProcessStatus(Pgprocess, "") Then
                    Rs.Close()
                    Rs = Nothing
                    myConnection.Close()
                    Exit Sub
                End If
            End If


            Evealias = "Gathering Information....."
            myform.MSHFlexGrid1.set_TextMatrix(k, 0, Rs.Fields("Rploutno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 1, Rs.Fields("creditdate").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 2, Rs.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 3, Rs.Fields("batchno").Value)
            ' The inward quantity goes in the Fix Qty column and column 4 stays empty, so inward
            ' values line up under the outward fix figures.
            myform.MSHFlexGrid1.set_TextMatrix(k, 5, Rs.Fields("quantity").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 6, Format(Rs.Fields("amount").Value, "########0.00"))
            mmqty = mmqty + Rs.Fields("quantity").Value
            mmamt = mmamt + Rs.Fields("amount").Value
            k = k + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            Rs.MoveNext()

        End While

        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(k, 2, "Total : " & Rs.RecordCount)


        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(k, 5, mmqty)

        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(k, 6, Format(mmamt, "########0.00"))
        k = k + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' In VB, subtraction binds tighter than &, so the difference is computed before
        ' concatenation. For example, 10 fixed out and 4 returned shows 6.
        myform.MSHFlexGrid1.set_TextMatrix(k, 2, "Balance Qty. : " & oqty - mmqty)
        k = k + 1

        ' Together these two lines grow Rows by three, although only one more row is written.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Row = k
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(k, 2, "Balance Amt. : " & Format(oamt - mmamt, "########0.00"))

        ' The log entry records the form title and at most the first 200 characters of the
        ' caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' This closes the progress window opened on the first inward row.
        pmsCloseProcess(Pgprocess)
        If Not IsNothing(Rs) Then
            If Rs.State = 1 Then
                Rs.Close()
                Rs = Nothing
            End If
        End If
        ' Closing the connection here ends the database session opened at the start of the method.
        myConnection.Close()

    End Sub
End Class
