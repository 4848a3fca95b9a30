' Builds a replacement out-and-in summary in the form's flex grid for a date range and shows the
' form. The range comes from the arguments, from the company year, or from a date dialog, and is
' then written as month/day/year literals for the out query. Out detail lines are listed first,
' and their invoice numbers are joined into invnoout. That list then drives the in query, so the
' out pass must finish before the in pass starts. The variable indx is the next free grid row, and
' Rows is grown in step with it; the out and in totals are carried down to the closing balance
' lines.
Imports ADODB
Partial Public Class EvneVex
    Sub RG_RplInOutRegister_Summary_g01082018(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, _
ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)

        ' Any failing statement is skipped and execution carries on with the next one. A null
        ' field therefore leaves that cell or that total unchanged instead of stopping the report.
        ' Only a failed out query is shown in a message and ends the report.
        On Error Resume Next

        Dim tb As ADODB.Recordset
        Dim db As New ADODB.Connection
        Dim cmdstr As String
        db.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        ' cdt1 and cdt2 are not declared in this method. The date checks, the query literals and
        ' the form caption all read them.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim fd1, td1 As String
        If UseReportDateUniv = False Then
            Dim tbcom As ADODB.Recordset
            tbcom = New ADODB.Recordset
            cmdstr = "SELECT yearfrom, yearto,prefix From company"
            tbcom.Open(cmdstr, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A value of "12:00:00 AM" is what an empty Date shows, so a blank date counts as
            ' missing here. If either end is missing, the company's yearfrom and yearto become the
            ' range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = tbcom.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = tbcom.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = tbcom.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            tbcom.Close()
            ' If the dialog returns 5, the connection is closed and the method ends before any
            ' grid content is written.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then db.Close() : Exit Sub
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then db.Close() : Exit Sub
            End If
        End If

        ' These use month/day/year order because they are placed between # marks in the query
        ' text.
        fd1 = Format(cdt1, "MM/dd/yyyy")
        td1 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        tb = New ADODB.Recordset
        Dim indx As Integer
        Dim fixamtinout, fixqtyinout, cnt1, cnt2 As Double
        Dim invnoout As String

        ' Row 0 holds the headers and row 1 stays blank. Row 2 holds the yellow "Out Report"
        ' heading, and data starts at row 3.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.Fixedrows = 1

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
        ' Alignment 7 right-aligns the two quantity columns, and 1 left-aligns the rest.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColWidth(0, 1200)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColWidth(1, 1400)

        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Product Name")
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColWidth(2, 3500)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "Batch No")
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColWidth(3, 1600)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "Rim Qty")
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColWidth(4, 1000)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "Fix Qty")
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)

        indx = 2

        ' CellFontBold and CellBackColor act on the current cell, so Row and Col must be set
        ' before each use.
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(2, 2, "Out Report")

        indx = indx + 1
        ' Each increment of indx is matched by a new grid row, so the row that set_TextMatrix
        ' writes to already exists.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.Text = "Rpl In Out Register (Summary)"
        myform.Label3.Text = "Rpl In Out Register Summary From " & cdt1 & " To " & cdt2
        myform.Show()

        ' The LEFT JOIN keeps an out invoice even when it has no detail rows; its product columns
        ' are then empty. val() sorts the numbers by value, so "10" comes after "9" and not after
        ' "1". BETWEEN includes both end dates.
        cmdstr = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate" & _
                 " FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno)" & _
                 " LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1" & _
                 " where replaceout.invdate between #" & fd1 & "# and #" & td1 & "# order by val(replaceout.invno)"

        ' Clearing Err here means the check below reflects only this Open.
        Err.Clear()
        tb.Open(cmdstr, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If db.State = 1 Then db.Close()
            Exit Sub
        End If

        While tb.EOF = False

            ' The number is appended once per detail row. An invoice with two lines therefore
            ' appears twice, for example "5,5,7"; the IN list accepts repeats.
            If invnoout = "" Then
                invnoout = tb.Fields("invno").Value
            Else
                invnoout = invnoout & "," & tb.Fields("invno").Value
            End If

            myform.MSHFlexGrid1.set_TextMatrix(indx, 0, tb.Fields("invno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 1, tb.Fields("invdate").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 2, tb.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 3, tb.Fields("batchno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 4, tb.Fields("quantity").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 5, tb.Fields("FixQty").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 6, Format(tb.Fields("FixRate").Value, "########0.00"))
            ' If FixQty or FixRate is null, the addition fails and is skipped, so the running
            ' total keeps its earlier value.
            fixqtyinout = fixqtyinout + tb.Fields("FixQty").Value
            fixamtinout = fixamtinout + tb.Fields("FixRate").Value

            indx = indx + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            tb.MoveNext()
        End While

        myform.MSHFlexGrid1.Row = indx
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        ' RecordCount counts detail rows, not distinct invoices. The totals row sits directly
        ' under the last data row.
        myform.MSHFlexGrid1.set_TextMatrix(indx, 2, "Total : " & tb.RecordCount)
        myform.MSHFlexGrid1.Row = indx
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(indx, 5, fixqtyinout)
        myform.MSHFlexGrid1.Row = indx
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellFontBold = True
        ' Adding 2 to indx leaves one blank row before the "In Report" heading.
        myform.MSHFlexGrid1.set_TextMatrix(indx, 6, Format(fixamtinout, "########0.00")) : indx = indx + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = indx
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(indx, 2, "In Report") : indx = indx + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        If tb.State = 1 Then tb.Close()

        ' With no out rows, the in query would get an empty IN list. The report therefore stops
        ' after the "In Report" heading.
        If invnoout = "" Then db.Close() : Exit Sub

        ' Only in records whose Rploutno matches one of the listed out invoice numbers are
        ' returned.
        cmdstr = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity,  replaceindetail.amount" & _
                 " FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno)" & _
                 " LEFT JOIN product ON replaceindetail.pno1 = product.pno1 where replacein.Rploutno IN (" & Rpt_Marks(Rpt_Items(invnoout)) & ") order by val(replacein.Rploutno)"


        ' Rpt_CmdT receives the connection, the query text and the same item list. Its result is
        ' the source here, so no connection is passed to Open.
        tb.Open(Rpt_CmdT(db, cmdstr, Rpt_Items(invnoout)), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        While Not tb.EOF
            myform.MSHFlexGrid1.set_TextMatrix(indx, 0, tb.Fields("Rploutno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 1, tb.Fields("creditdate").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 2, tb.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 3, tb.Fields("batchno").Value)
            ' Quantity goes in the Fix Qty column, and column 4 stays empty, so in rows line up
            ' under the out fix quantities they offset.
            myform.MSHFlexGrid1.set_TextMatrix(indx, 5, tb.Fields("quantity").Value)
            myform.MSHFlexGrid1.set_TextMatrix(indx, 6, Format(tb.Fields("amount").Value, "########0.00"))
            ' cnt2 sums the in quantities and cnt1 sums the in amounts. A null value leaves the
            ' sum unchanged, just as in the out pass.
            cnt2 = cnt2 + tb.Fields("quantity").Value
            cnt1 = cnt1 + tb.Fields("amount").Value
            indx = indx + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            tb.MoveNext()
        End While

        myform.MSHFlexGrid1.Row = indx
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(indx, 2, "Total : " & tb.RecordCount)
        myform.MSHFlexGrid1.Row = indx
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(indx, 5, cnt2) 'Bqty
        myform.MSHFlexGrid1.Row = indx
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(indx, 6, Format(cnt1, "########0.00")) 'Bamt
        indx = indx + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2


        myform.MSHFlexGrid1.Row = indx
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Subtraction binds tighter than &, so the number is computed before it is joined to the
        ' label. For example, 12 fixed out and 5 back in gives "Balance Qty. : 7".
        myform.MSHFlexGrid1.set_TextMatrix(indx, 2, "Balance Qty. : " & fixqtyinout - cnt2) 'Bqty
        indx = indx + 1
        ' Together these lines add three rows while indx moves by one, so the row for the amount
        ' balance is already there.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        myform.MSHFlexGrid1.Row = indx
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' For example, a fix amount of 1200.00 and an in amount of 450.50 give "Balance Amt. :
        ' 749.50".
        myform.MSHFlexGrid1.set_TextMatrix(indx, 2, "Balance Amt. : " & Format(fixamtinout - cnt1, "########0.00")) 'Bamt

        ' The connection is closed here and on each early exit above. A State of 1 means it is
        ' open.
        If db.State = 1 Then db.Close()

    End Sub
End Class
