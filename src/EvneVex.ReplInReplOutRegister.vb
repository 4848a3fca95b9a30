' Builds a two-section replacement register in a grid on a caller-supplied form: replace-in credit
' notes first, then replace-out invoices. Each section is filtered by date range and party codes
' and ends with a bold yellow totals row. ReplInReplOutRegister opens its own ADODB connection,
' runs one query per section and looks up each row's party with a separate query. PartyCodeInList
' turns the party-code argument into the numeric list used in both IN clauses. A progress window
' from pmsSetProcess opens on the first replace-in record and is closed at the end, after which
' the run is written to the user log and the connection closed.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class EvneVex
    ''' <summary>
    ''' myform is late-bound and must expose MSHFlexGrid1, Label3, Text and Show. cdt1 and cdt2 feed
    ''' both the SQL date filters and the report heading, and P_Tcode is the party-code list passed
    ''' to PartyCodeInList.
    ''' </summary>
    Public Sub ReplInReplOutRegister(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Tcode As Object, ByVal LoginOperator As String)
        ' With Resume Next, any failing statement is skipped and the next one runs. A bad field
        ' read or cell write therefore leaves that cell as it was, while the row is still counted
        ' in mpc.
        On Error Resume Next
        Dim pmserror As New clsPmsErrorLog
        Dim tcpcm As ADODB.Connection
        tcpcm = New ADODB.Connection
        tcpcm.Open(constring)
        Dim e1(15) As Object
        Dim rst1 As ADODB.Recordset, rst6 As ADODB.Recordset
        rst1 = New ADODB.Recordset
        rst6 = New ADODB.Recordset
        Dim b, mpdv, sr, pop As Integer, b1 As Long, proc_msg As String
        Dim prgmsg As String, pcde As Integer, p_tax As Double, ff_tax As Double, r_off_tot As Double, rf_tot As Double, total As Object, mpc As Integer
        Dim tn As Object = myform


        rst6 = Nothing
        rst6 = New ADODB.Recordset
        ' The date literal is cut from the Date's default string form on the assumption that it
        ' reads dd/MM/yyyy. Characters 4-5, 1-2 and 7-10 are reordered to month-day-year between #
        ' signs, so 05/03/2024 becomes #03-05-2024#. Rows are sorted by date, then by the numeric
        ' value of creditno.
        rst6.Open("select replacein.* from replacein where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#  and (pcode in(" & PartyCodeInList(P_Tcode) & "))" & " order by creditdate,val(creditno)", tcpcm, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Setting Rows to 2 discards rows left from an earlier run. Row 0 becomes the fixed header
        ' row for the 14 columns.
        tn.MSHFlexGrid1.Rows = 2
        tn.MSHFlexGrid1.set_Cols(14)
        tn.MSHFlexGrid1.fixedRows = 1

        If rst6.RecordCount > 0 Then
            rst6.MoveFirst()
        End If

        tn.Label3.Font = New System.Drawing.Font(tn.Label3.Font.name.ToString, tn.Label3.Font.size, System.Drawing.FontStyle.Bold)
        tn.Text = "Replace In And Replace Out Report"
        tn.Label3.Text = "Replace In And Replace Out Report" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        e1(1) = "RPL NO"
        e1(2) = "RPL DATE"
        e1(3) = "PARTY NAME"
        e1(4) = "ADDRESS"
        e1(5) = "CITY"
        e1(6) = "AMT"
        e1(7) = "DISC"
        e1(8) = "TAX"
        e1(9) = "CASH DISC"
        e1(10) = "OTHER ADJ"
        e1(11) = "ROUND OFF"
        e1(12) = "GROSS"
        e1(13) = "REF NO"
        e1(14) = "REMARKS"
        ' e1 is filled from index 1, so grid column sr takes e1(sr + 1). Column 0 gets "RPL NO"
        ' and column 13 gets "REMARKS".
        For sr = 0 To 13
            tn.MSHFlexGrid1.set_TextMatrix(0, sr, e1(sr + 1))
        Next sr
        tn.MSHFlexGrid1.set_ColWidth(0, 1000)
        tn.MSHFlexGrid1.set_ColWidth(1, 1100)
        tn.MSHFlexGrid1.set_ColWidth(2, 3000)
        tn.MSHFlexGrid1.set_ColWidth(3, 3000)
        tn.MSHFlexGrid1.set_ColWidth(4, 1500)
        tn.MSHFlexGrid1.set_ColWidth(5, 1500)
        tn.MSHFlexGrid1.set_ColWidth(6, 1200)
        tn.MSHFlexGrid1.set_ColWidth(7, 1500)
        tn.MSHFlexGrid1.set_ColWidth(8, 1500)
        tn.MSHFlexGrid1.set_ColWidth(9, 1500)
        tn.MSHFlexGrid1.set_ColWidth(10, 1500)
        tn.MSHFlexGrid1.set_ColWidth(11, 1500)
        tn.MSHFlexGrid1.set_ColWidth(12, 1500)
        tn.MSHFlexGrid1.set_ColWidth(13, 2500)
        ' In the flex grid, alignment code 1 is left-centre and 7 is right-centre. The amount
        ' columns 5 to 11 are right-aligned, while the text columns and columns 12 and 13 are
        ' left-aligned.
        tn.MSHFlexGrid1.set_ColAlignment(0, 1)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        tn.MSHFlexGrid1.set_ColAlignment(1, 1)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        tn.MSHFlexGrid1.set_ColAlignment(2, 1)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        tn.MSHFlexGrid1.set_ColAlignment(4, 1)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        tn.MSHFlexGrid1.set_ColAlignment(5, 7)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        tn.MSHFlexGrid1.set_ColAlignment(6, 7)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        tn.MSHFlexGrid1.set_ColAlignment(7, 7)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        tn.MSHFlexGrid1.set_ColAlignment(8, 7)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        tn.MSHFlexGrid1.set_ColAlignment(9, 7)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        tn.MSHFlexGrid1.set_ColAlignment(10, 7)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        tn.MSHFlexGrid1.set_ColAlignment(11, 7)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
        tn.MSHFlexGrid1.set_ColAlignment(12, 1)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(12, 1)
        tn.MSHFlexGrid1.set_ColAlignment(13, 1)
        tn.MSHFlexGrid1.set_ColAlignmentFixed(13, 1)
        Dim tot_qty1 As Double = 0
        Dim tot_fqty As Double = 0
        p_tax = 0
        ff_tax = 0
        r_off_tot = 0
        total = 0
        ' mpdv is the grid row being written. From here the code keeps Rows = mpdv + 1 so an empty
        ' row always waits below. Trace: mpdv becomes 2 for the section title with Rows 3, then
        ' Rows 4 and mpdv 3 for the first data row, which leaves row 1 blank.
        mpdv = 1
        mpc = 0
        rst1.Index = "party1"
        tn.MSHFlexGrid1.Rows = tn.MSHFlexGrid1.Rows + 1
        mpdv = mpdv + 1
        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 2, "Replace In Report")
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 2
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.Rows = tn.MSHFlexGrid1.Rows + 1
        mpdv = mpdv + 1

        If rst6.RecordCount > 0 Then rst6.MoveFirst()
        Do While Not rst6.EOF
            ' The progress window opens on the first record only (position 1). Later records ask
            ' pmsProcessStatus, and a True result closes the recordsets and connection, then
            ' leaves with no totals and no log entry.
            pop = rst6.AbsolutePosition
            b1 = pop
            prgmsg = "Replacement Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(b1) = 1 Then
                b = pmsSetProcess("Please Wait !!! Preparing Report.....", prgmsg)
            Else
                ' On this early exit, tn.Show and pmsCloseProcess are never reached, so the grid
                ' keeps whatever rows were already written.
                If pmsProcessStatus(b, "") Then
                    If rst1.State = 1 Then rst1.Close()
                    If rst6.State = 1 Then rst6.Close()
                    If tcpcm.State = 1 Then tcpcm.Close()
                    Exit Sub
                End If
            End If
            proc_msg = "Gathering Information....."
            ' Each data row writes its cells at mpdv and then grows the grid by one row, which
            ' keeps the spare row below it.
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 0, LTrim(RTrim(rst6.Fields("creditno").Value)))
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 1, Format(rst6.Fields("creditdate").Value, "dd/MM/yy"))
            pcde = rst6.Fields("pcode").Value
            If rst1.State = 1 Then rst1.Close()
            rst1 = Nothing
            rst1 = New ADODB.Recordset
            ' One party query runs per register row, with the numeric pcode concatenated into the
            ' SQL. When no party matches, columns 2 to 4 get two spaces instead of a name.
            rst1.Open("select * from party where party.pcode=" & pcde, tcpcm, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rst1.RecordCount > 0 Then
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 2, rst1.Fields("pname").Value)
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 3, rst1.Fields("address1").Value)
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 4, rst1.Fields("city").Value)
            Else
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 2, "  ")
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 3, "  ")
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 4, "  ")
            End If

            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 5, Format(rst6.Fields("amount").Value, "########0.00"))
            ' Each amount is first formatted to two decimals and the string is added back as a
            ' number. Each total is therefore the sum of the values shown in the grid rather than
            ' of the raw field values.
            tot_qty1 = tot_qty1 + Format(rst6.Fields("amount").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 6, Format(rst6.Fields("lessdiscount").Value, "########0.00"))
            tot_fqty = tot_fqty + Format(rst6.Fields("lessdiscount").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 7, Format(rst6.Fields("prodtax").Value, "########0.00"))
            p_tax = p_tax + Format(rst6.Fields("prodtax").Value, "########0.00")
            ' Replace-in rows skip columns 8 and 9 ("CASH DISC", "OTHER ADJ"). Their round-off and
            ' gross values go under the "ROUND OFF" and "GROSS" headers.
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 10, Format(rst6.Fields("roundedoff").Value, "########0.00"))
            r_off_tot = r_off_tot + Format(rst6.Fields("roundedoff").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 11, Format(rst6.Fields("gross").Value, "########0.00"))
            total = total + Format(rst6.Fields("gross").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 12, rst6.Fields("refno").Value)
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 13, rst6.Fields("remarks").Value.ToString)
            tn.MSHFlexGrid1.Rows = tn.MSHFlexGrid1.Rows + 1
            mpdv = mpdv + 1
            mpc = mpc + 1
            rst6.MoveNext()
        Loop
        If IsNothing(RST6) = False Then
            If rst6.State = 1 Then rst6.Close()
            rst6 = Nothing
        End If

        ' After the loop, mpdv points at the empty spare row. Moving one row further leaves a
        ' blank line between the data and the totals. Example: with two records in rows 3 and 4,
        ' row 5 stays empty and the total goes in row 6.
        tn.MSHFlexGrid1.Rows = tn.MSHFlexGrid1.Rows + 1
        mpdv = mpdv + 1
        ' mpc is the record count for the section, so two records give "Total : 2".
        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 2, "Total : " & LTrim(RTrim(Str(mpc))))
        ' CellBackColor and CellFontBold apply to the grid's current cell, so Row and Col must be
        ' set before each pair. Otherwise the styling lands on whichever cell was last selected.
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 2
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True
        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 5, Format(tot_qty1, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 5
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True
        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 6, Format(tot_fqty, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 6
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True
        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 7, Format(p_tax, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 7
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True
        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 10, Format(r_off_tot, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 10
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True
        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 11, Format(total, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 11
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True
        ' Two rows are added here, leaving one blank line between the replace-in totals and the
        ' "Replace Out Report" title.
        tn.MSHFlexGrid1.Rows = tn.MSHFlexGrid1.Rows + 2
        mpdv = mpdv + 2
        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 2, "Replace Out Report")
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 2
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.Rows = tn.MSHFlexGrid1.Rows + 1
        mpdv = mpdv + 1
        rst6 = Nothing
        rst6 = New ADODB.Recordset
        ' This uses the same date-slicing and party filter as the replace-in query, applied to
        ' invdate and sorted by invdate and then by the numeric value of invno.
        rst6.Open("select replaceout.* from replaceout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#  and (pcode in(" & PartyCodeInList(P_Tcode) & "))" & " order by invdate,val(invno)", tcpcm, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rst6.RecordCount > 0 Then rst6.MoveFirst()
        ' The accumulators restart for the second section. ff_tax and rf_tot are filled only here,
        ' for the cash discount and freight columns.
        tot_qty1 = 0
        tot_fqty = 0
        p_tax = 0
        ff_tax = 0
        rf_tot = 0
        r_off_tot = 0
        total = 0
        mpc = 0
        If rst6.RecordCount > 0 Then rst6.MoveFirst()
        ' This loop does not call pmsProcessStatus, so the progress window can only stop the run
        ' while replace-in rows are being written.
        Do While Not rst6.EOF()
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 0, LTrim(RTrim(rst6.Fields("invno").Value)))
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 1, Format(rst6.Fields("invdate").Value, "dd/MM/yy"))
            pcde = rst6.Fields("pcode").Value
            If rst1.State = 1 Then rst1.Close()
            rst1 = Nothing
            rst1 = New ADODB.Recordset
            rst1.Open("select * from party where party.pcode=" & pcde, tcpcm, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rst1.RecordCount > 0 Then
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 2, rst1.Fields("pname").Value)
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 3, rst1.Fields("address1").Value)
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 4, rst1.Fields("city").Value)
            Else
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 2, "  ")
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 3, "  ")
                tn.MSHFlexGrid1.set_TextMatrix(mpdv, 4, "  ")
            End If
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 5, Format(rst6.Fields("total").Value, "########0.00"))
            tot_qty1 = tot_qty1 + Format(rst6.Fields("total").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 6, Format(rst6.Fields("prodwisediscount").Value, "########0.00"))
            tot_fqty = tot_fqty + Format(rst6.Fields("prodwisediscount").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 7, Format(rst6.Fields("prodwisetax").Value, "########0.00"))
            p_tax = p_tax + Format(rst6.Fields("prodwisetax").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 8, Format(rst6.Fields("cashdiscount").Value, "########0.00"))
            ff_tax = ff_tax + Format(rst6.Fields("cashdiscount").Value, "########0.00")
            ' The freight field goes under the "OTHER ADJ" header. Replace-out rows never write
            ' column 12 ("REF NO").
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 9, Format(rst6.Fields("frieght").Value, "########0.00"))
            rf_tot = rf_tot + Format(rst6.Fields("frieght").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 10, Format(rst6.Fields("roundedoff").Value, "########0.00"))
            r_off_tot = r_off_tot + Format(rst6.Fields("roundedoff").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 11, Format(rst6.Fields("gross").Value, "########0.00"))
            total = total + Format(rst6.Fields("gross").Value, "########0.00")
            tn.MSHFlexGrid1.set_TextMatrix(mpdv, 13, rst6.Fields("remarks").Value.ToString)
            tn.MSHFlexGrid1.Rows = tn.MSHFlexGrid1.Rows + 1
            mpdv = mpdv + 1
            mpc = mpc + 1
            rst6.MoveNext()
        Loop
        If IsNothing(RST6) = False Then
            If rst6.State = 1 Then rst6.Close()
            rst6 = Nothing
        End If
        ' The form is shown before the replace-out totals row is written.
        tn.Show()
        ' Rows grows by two but mpdv by one. The totals go one row below the spare row, as in the
        ' first section, and an extra empty row is left after them.
        tn.MSHFlexGrid1.Rows = tn.MSHFlexGrid1.Rows + 2
        mpdv = mpdv + 1
        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 2, "Total : " & LTrim(RTrim(Str(mpc))))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 2
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True

        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 5, Format(tot_qty1, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 5
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True

        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 6, Format(tot_fqty, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 6
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True

        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 7, Format(p_tax, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 7
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True

        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 8, Format(ff_tax, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 8
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True

        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 9, Format(rf_tot, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 9
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True

        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 10, Format(r_off_tot, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 10
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True


        tn.MSHFlexGrid1.set_TextMatrix(mpdv, 11, Format(total, "########0.00"))
        tn.MSHFlexGrid1.Row = mpdv
        tn.MSHFlexGrid1.Col = 11
        tn.MSHFlexGrid1.CellBackColor = Color.Yellow
        tn.MSHFlexGrid1.CellFontBold = True

        ' If the replace-in section had no records, pmsSetProcess never ran and b still holds its
        ' default 0 when passed here.
        pmsCloseProcess(b)
        ' The user log gets the window caption and the first 200 characters of the heading, which
        ' includes the date range.
        WriteUserlog(tn.Text, Mid(tn.Label3.Text, 1, 200), constring, LoginOperator)
        If tcpcm.State = 1 Then
            tcpcm.Close()
        End If
        tn = Nothing
        If rst1.State = 1 Then rst1.Close()
        rst1 = Nothing
        rst6 = Nothing

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Splits the code list on commas, trims spaces and single quotes from each piece and keeps
    ''' only pieces that parse as Long. For example, "'12', 7,abc" yields "12,7". Quoted strings are
    ''' never placed in the SQL, only numbers.
    ''' </summary>
    Private Function PartyCodeInList(ByVal codes As Object) As String
        Dim parts As New List(Of String)
        For Each item As String In CStr(codes).Split(","c)
            Dim code As Long
            If Long.TryParse(item.Trim().Trim("'"c).Trim(), code) Then parts.Add(code.ToString())
        Next
        ' With no usable code, "NULL" is returned so the query reads "pcode in(NULL)". That clause
        ' matches no row, and the section comes out empty with a zero total.
        If parts.Count = 0 Then Return "NULL"
        Return String.Join(",", parts.ToArray())
    End Function

End Class
