' Builds a collection report in a grid: for the chosen salesmen and date range, it sums credit
' amounts per salesman, party and month and lays them out with one column per month. A first query
' over [money] fixes the month columns and fills totalarraybymonth with their labels. A second,
' grouped query is then walked row by row, with change detection on salesman and party names
' appending header, party, subtotal and total rows as it goes. Running totals for party, salesman
' and report are kept in t1, t2 and t3, and per-month sums in arr and totalarraycollectionbymonth.
' A progress display started by pmsSetProcess wraps the work, is polled while the month columns
' are built, and is closed after the result is logged through WriteUserlog.
Partial Public Class EvneVex

    ''' <summary>
    ''' myform must expose Label3, MSHFlexGrid1, Text and Show. pcode is pasted verbatim into both
    ''' IN (...) clauses, so it must already be a comma-separated list of salesperson codes that is
    ''' valid SQL; cdt1 and cdt2 bound the range inclusively through BETWEEN.
    ''' </summary>
    Public Sub RG_SalesManWiseMonthlyCollection_Summary(ByVal myform As Object, ByVal constring As Object, ByVal cdt1 As Object, ByVal cdt2 As Object, ByVal pcode As Object)
        ' Any failing statement is skipped and the next one runs, so a failed query still leads on
        ' to grid layout, logging and closing.
        On Error Resume Next
        Dim al As New clsPmsErrorLog
        Dim brnp As New ADODB.Connection
        brnp.Open(constring)
        Dim spStartDate As String
        Dim spEndDate As String
        Dim sal As String
        Dim pname As String
        Dim mp As String
        Dim pcoll As String
        Dim sqlstr As String
        Dim pcnt As Integer
        Dim tcup As Integer
        Dim p, alpha As Integer
        Dim tcl As Integer
        Dim i As Integer
        Dim t1 As Double
        Dim t2 As Double
        Dim t3 As Double
        Dim ts As Integer
        Dim pct, pcd As String
        Dim ct As Long
        Dim arr() As Object
        Dim totalarraybymonth() As Object
        Dim totalarraycollectionbymonth() As Object
        Dim nrec As ADODB.Recordset
        nrec = New ADODB.Recordset
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| SalesMan Wise Monthly Collection Special Report ||"
        myform.Label3.Text = "SalesMan Wise Monthly Collection Summary From : " & Format(cdt1, "dd/MM/yy") & " To  " & Format(cdt2, "dd/MM/yy")
        myform.Show()
        ' The queries use month-first dates inside # delimiters, which is the Access/Jet
        ' date-literal form, whatever the dd/MM/yy display format.
        spStartDate = Format(cdt1, "MM/dd/yyyy")
        spEndDate = Format(cdt2, "MM/dd/yyyy")

        nrec = Nothing
        nrec = New ADODB.Recordset
        ' Ordering by year and month, not by the "MMM yyyy" text, keeps the month columns
        ' chronological.
        nrec.Open("select distinct format( mdate,'MMM yyyy') as dt ,year(mdate) as yr ,month(mdate) as mnt from [money] where mdate between #" & spStartDate & "# and #" & spEndDate & "#  And SalesPersonNo in (" & pcode & ") order by year(mdate) ,month(mdate)", brnp, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' ReDim n gives indexes 0 to n, one more than the month count. For 3 months, indexes 0..3
        ' map to columns 2..5, and column 5 is NET TOTAL, so every loop to UBound also touches the
        ' last column.
        ReDim totalarraybymonth(nrec.RecordCount)
        ReDim arr(nrec.RecordCount)
        ReDim totalarraycollectionbymonth(nrec.RecordCount)
        ' Rows always stays two ahead of pcnt. Starting with pcnt at 1, the first salesman lands
        ' on row 2 and row 1 stays empty.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.Cols = nrec.RecordCount + 3
        myform.MSHFlexGrid1.TextMatrix(0, 0) = "PARTY / SALESMAN"
        myform.MSHFlexGrid1.TextMatrix(0, 1) = "ADDRESS"
        myform.MSHFlexGrid1.ColWidth(0) = 2500
        myform.MSHFlexGrid1.ColWidth(1) = 2500
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 1
        pcnt = 2
        ' The first record (AbsolutePosition 1) starts the progress display; later ones poll
        ' pmsProcessStatus, and True closes both objects and leaves a partly built grid. With no
        ' months this never runs and ts stays 0.
        Do While nrec.EOF = False
            ct = nrec.AbsolutePosition
            pcd = "SalesMan Wise Monthly Collection Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(ct) = 1 Then
                ts = pmsSetProcess("Please Wait !!! Preparing Report.....", pcd)
            Else
                If pmsProcessStatus(ts, "") = True Then
                    nrec.Close()
                    brnp.Close()
                    Exit Sub
                End If
            End If
            pct = "Gathering Information....."
            myform.MSHFlexGrid1.TextMatrix(0, pcnt) = LTrim(RTrim(nrec.Fields("dt").Value))
            ' Storing at pcnt-2 makes index i correspond to grid column i+2.
            totalarraybymonth(pcnt - 2) = LTrim(RTrim(nrec.Fields("dt").Value))
            myform.MSHFlexGrid1.ColWidth(pcnt) = 1200
            myform.MSHFlexGrid1.ColAlignment(pcnt) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(pcnt) = 7
            pcnt = pcnt + 1
            nrec.MoveNext()
        Loop
        ' After the loop pcnt equals RecordCount+2, which is Cols-1.
        myform.MSHFlexGrid1.TextMatrix(0, pcnt) = "NET TOTAL"
        myform.MSHFlexGrid1.ColWidth(pcnt) = 1500
        myform.MSHFlexGrid1.ColAlignment(pcnt) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(pcnt) = 7
        ' The ordering by salesman and then party keeps each salesman's and each party's rows
        ' contiguous, which the change detection below depends on. Months here come from
        ' moneydetail.mdate, while the columns came from money.mdate.
        sqlstr = "SELECT party.pname AS salesperson, party_1.address1, party_1.pname, Sum(moneydetail.cramount) AS amt,format(moneydetail.mdate,'MMM yyyy') as dt,year(moneydetail.mdate) as yr ,month(moneydetail.mdate) as mnt " & _
                "FROM ((moneydetail LEFT JOIN [money] ON moneydetail.mno = money.mno) LEFT JOIN party ON money.SalesPersonNo = party.pcode) LEFT JOIN party AS party_1 ON moneydetail.pcode = party_1.pcode " & _
                "WHERE (((moneydetail.mdate) Between #" & spStartDate & "# And #" & spEndDate & "#) AND ((money.SalesPersonNo) In (" & pcode & ")) AND ((moneydetail.acctype)='Cr')) " & _
                "GROUP BY party.pname, party_1.address1, party_1.pname,format(moneydetail.mdate,'MMM yyyy'),year(moneydetail.mdate),month(moneydetail.mdate) " & _
                "order by party.pname,party_1.pname,year(moneydetail.mdate),month(moneydetail.mdate)"
        nrec.Close()
        nrec = Nothing
        nrec = New ADODB.Recordset
        nrec.Open(sqlstr, brnp, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' pname holds the previous salesman and pcoll the previous party. pcnt is the current grid
        ' row, p counts party rows overall and tcup counts them for the current salesman. tcl is 1
        ' only right after a salesman header row.
        sal = ""
        pname = ""
        mp = ""
        pcoll = ""
        pcnt = 1
        tcup = 0
        p = 0
        t1 = 0
        t2 = 0
        t3 = 0
        tcl = 0
        Do While nrec.EOF = False
            sal = LTrim(RTrim(nrec.Fields("salesperson").Value))
            ' A new salesman closes the previous one. It writes its last party's total, adds a
            ' bold subtotal only if it had more than one party, clears arr and appends a yellow
            ' header row.
            If sal <> pname Then
                ' On the very first record p is 0, so nothing is written to the still-empty row 1.
                If p >= 1 Then
                    myform.MSHFlexGrid1.TextMatrix(pcnt, myform.MSHFlexGrid1.Cols - 1) = Format(Val(t1), "########0.00")
                End If
                t1 = 0
                If tcup > 1 Then
                    alpha = 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    pcnt = pcnt + 1
                    myform.mshflexGrid1.row = pcnt
                    myform.mshflexgrid1.col = 0
                    myform.mshflexgrid1.cellFontBold = True
                    myform.MSHFlexGrid1.TextMatrix(pcnt, 0) = "TOTAL : " & CStr(tcup)
                    For i = 0 To UBound(totalarraybymonth)
                        myform.MSHFlexGrid1.TextMatrix(pcnt, alpha) = Format(Val(arr(i)), "########0.00")
                        myform.mshflexGrid1.row = pcnt
                        myform.mshflexgrid1.col = alpha
                        myform.mshflexgrid1.cellFontBold = True
                        alpha = alpha + 1
                    Next i
                    ' This is written after the month loop because that loop's extra last slot has
                    ' just put a value in this same column.
                    myform.MSHFlexGrid1.TextMatrix(pcnt, myform.MSHFlexGrid1.Cols - 1) = Format(Val(t2), "########0.00")
                    myform.mshflexGrid1.row = pcnt
                    myform.mshflexgrid1.col = myform.MSHFlexGrid1.Cols - 1
                    myform.mshflexgrid1.cellFontBold = True
                End If
                ' Only the per-salesman month sums are reset; totalarraycollectionbymonth keeps
                ' accumulating for the grand total.
                For i = 0 To UBound(totalarraybymonth)
                    arr(i) = 0
                Next i
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                pcnt = pcnt + 1
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.Row = pcnt
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.TextMatrix(pcnt, 0) = nrec.Fields("salesperson").Value
                mp = ""
                ' Clearing pcoll forces a new party row even when the first party name equals the
                ' previous salesman's last party.
                pcoll = ""
                tcup = 0
                t2 = 0
                ' tcl = 1 stops the party branch from writing t1 into the salesman header row
                ' above the new party row.
                tcl = 1
            End If
            pname = LTrim(RTrim(nrec.Fields("salesperson").Value))
            mp = LTrim(RTrim(nrec.Fields("pname").Value))
            If mp <> pcoll Then
                tcup = tcup + 1
                p = p + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                pcnt = pcnt + 1
                myform.MSHFlexGrid1.TextMatrix(pcnt, 0) = nrec.Fields("pname").Value
                myform.MSHFlexGrid1.TextMatrix(pcnt, 1) = nrec.Fields("address1").Value
                If p > 1 And tcl = 0 Then
                    myform.MSHFlexGrid1.TextMatrix(pcnt - 1, myform.MSHFlexGrid1.Cols - 1) = Format(Val(t1), "########0.00")
                End If
                t1 = 0
            End If
            tcl = 0
            pcoll = LTrim(RTrim(nrec.Fields("pname").Value))
            alpha = 2
            ' Each amount goes to column i+2 of the matching label. For example, a record with the
            ' second label matches at i=1 and fills column 3. A label absent from the header
            ' matches nothing, so that amount is neither shown nor totalled.
            For i = 0 To UBound(totalarraybymonth)
                If totalarraybymonth(i) = LTrim(RTrim(nrec.Fields("dt").Value)) Then
                    myform.MSHFlexGrid1.TextMatrix(pcnt, alpha) = Format(nrec.Fields("amt").Value, "########0.00")
                    arr(i) = arr(i) + Val(nrec.Fields("amt").Value)
                    totalarraycollectionbymonth(i) = totalarraycollectionbymonth(i) + Val(nrec.Fields("amt").Value)
                    t1 = t1 + Val(nrec.Fields("amt").Value)
                    t2 = t2 + Val(nrec.Fields("amt").Value)
                    t3 = t3 + Val(nrec.Fields("amt").Value)
                    Exit For
                End If
                alpha = (alpha + 1)
            Next i
            nrec.MoveNext()
        Loop
        ' tcl is reset to 0 on every record, so this closes the last party whenever any party row
        ' was written.
        If p >= 1 And tcl = 0 Then
            myform.MSHFlexGrid1.TextMatrix(pcnt, (myform.MSHFlexGrid1.Cols - 1)) = Format(Val(t1), "########0.00")
        End If
        If tcup > 1 Then
            alpha = 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            pcnt = pcnt + 1
            myform.MSHFlexGrid1.Row = pcnt
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix((pcnt), 0) = "TOTAL : " & CStr(tcup)
            For i = 0 To UBound(totalarraybymonth)
                myform.MSHFlexGrid1.Row = pcnt
                myform.MSHFlexGrid1.Col = alpha
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix((pcnt), alpha) = Format(Val(arr(i)), "########0.00")
                alpha = (alpha + 1)
            Next i
            myform.MSHFlexGrid1.TextMatrix(pcnt, myform.MSHFlexGrid1.Cols - 1) = Format(Val(t2), "########0.00")
            myform.MSHFlexGrid1.Row = pcnt
            myform.MSHFlexGrid1.Col = myform.MSHFlexGrid1.Cols - 1
            myform.MSHFlexGrid1.CellFontBold = True
        End If
        ' The grand total goes two rows down, leaving a blank row. Its count p is the number of
        ' party rows across all salesmen.
        alpha = 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        pcnt = pcnt + 2
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.Row = pcnt
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(pcnt, 0) = "GRAND TOTAL : " & CStr(p)
        For i = 0 To UBound(totalarraybymonth)
            myform.MSHFlexGrid1.col = alpha
            myform.MSHFlexGrid1.Row = pcnt
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix((pcnt), alpha) = Format(Val(totalarraycollectionbymonth(i)), "########0.00")
            alpha = (alpha + 1)
        Next i
        myform.MSHFlexGrid1.Col = myform.MSHFlexGrid1.Cols - 1
        myform.MSHFlexGrid1.Row = pcnt
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' This overwrites the value the month loop's extra slot left in the NET TOTAL column.
        myform.MSHFlexGrid1.TextMatrix((pcnt), myform.MSHFlexGrid1.Cols - 1) = Format(Val(t3), "########0.00")
        ' Fixing row 0 keeps the month headings visible while scrolling.
        myform.MSHFlexGrid1.fixedRows = 1
        ' Only the first 200 characters of the heading are passed to the log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(ts)
        nrec.Close()
        brnp.Close()
        Exit Sub
    End Sub
End Class
