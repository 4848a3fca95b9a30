' Builds the same transport summary as MR_vehiclesummarySub in the form's grid: one row per
' transport with its summed gross and bill count, then a blank row, then a yellow total row.
' MR_vehiclesummary_g18102019 calls it with month-first date text for the # literals and a quoted,
' comma-separated transport list in p_tprod. It opens its own connection and reads the grouped
' query with a static cursor while driving the progress window. It then captions, shows and logs
' the form.
Imports EvneVex.SK_ModGlobal
Imports System.Drawing.Printing

Partial Public Class EvneVex

    Sub MR_vehiclesummarySub_g18102019(ByVal myform As Object, ByVal constring As String, _
                                          ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                          ByVal cdt1 As Date, ByVal cdt2 As Date, _
                                          ByVal p_tprod As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                                          Optional ByVal RptLegend As String = "", Optional letterformat As Integer = 0)
        On Error Resume Next
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        Dim strsql As String

        Dim i, j, N1, col, row, nrow, CheckFlag As Integer
        Dim V1 As Long
        Dim G1, g2 As Double
        Dim str As String
        Dim ProType As String

        Dim rss As New ADODB.Recordset
        myform.MSHFlexGrid1.ClearStructure()
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.rows = 2
        myform.MSHFlexGrid1.set_cols(3)
        myform.mshflexgrid1.fixedrows = 1

        ' row is still 0 here, so the headings fill the fixed row.
        col = 0
        myform.MSHFlexGrid1.set_TextMatrix(row, col, "VEHICLE")
        myform.MSHFlexGrid1.set_ColWidth(col, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)
        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(row, col, "GROSS")
        myform.MSHFlexGrid1.set_ColWidth(col, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(row, col, "NO_OF_BILL")
        myform.MSHFlexGrid1.set_ColWidth(col, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
        row = 1
        col = 0
        strsql = "select iif(sale.transport = '','Blank',sale.transport) as transport ,sum(gross) as tgross, count(invno) as noofbill from sale where sale.transport in (" & p_tprod & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # group by transport order by sale.transport"
        rss = Nothing
        rss = New ADODB.Recordset
        ' Cursor type 3 is adOpenStatic and state 1 below is adStateOpen. The static cursor gives
        ' AbsolutePosition real values, which the progress check relies on.
        rss.Open(strsql, Cn, 3)
        nrow = 0
        While rss.State = 1 AndAlso rss.EOF = False
            N1 = rss.AbsolutePosition
            V1 = N1
            str = "Vehicle Report Summarty From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' Position 1 opens the progress window and later positions poll it. A true status ends
            ' the sub with only the rows written so far.
            If Val(V1) = 1 Then
                CheckFlag = pmsSetProcess("Please Wait !!! Preparing Report.....", str)
            Else
                If pmsProcessStatus(CheckFlag, "") Then
                    rss.Close()
                    Cn.Close()
                    Exit Sub
                End If
            End If
            ProType = "Gathering Information....."


            col = 0
            myform.MSHFlexGrid1.set_TextMatrix(row, col, rss!transport)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(rss!tgross, "########0.00"))
            col = col + 1
            ' G1 sums gross, nrow sums bill counts and i counts transports, so nrow is a bill
            ' total and not a row counter.
            G1 = G1 + Val(rss!tgross)
            myform.MSHFlexGrid1.set_TextMatrix(row, col, rss!noofbill)
            nrow = nrow + Val(rss!noofbill)
            ' The row added here stays empty after the last record, and it becomes the gap before
            ' the total.
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            row = row + 1
            i = i + 1
            rss.MoveNext()
        End While

        If Not IsNothing(rss) Then
            If rss.State = 1 Then
                rss.Close()
            End If
            rss = Nothing
        End If
        ' With two transports, rows 1 and 2 hold data, row 3 is blank and the total goes in row 4,
        ' reading for example TOTAL : 2.
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        row = row + 1
        myform.MSHFlexGrid1.row = row
        myform.MSHFlexGrid1.col = 0
        ' Row and Col are set first because CellBackColor paints the current cell.
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(row, 0, "TOTAL : " & Val(i))
        myform.MSHFlexGrid1.row = row
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(row, 1, Format(G1, "########0.00"))
        myform.MSHFlexGrid1.row = row
        myform.MSHFlexGrid1.col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(row, 2, nrow)
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        row = row + 1

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "|| VEHICLE REPORT ||"
        myform.Label3.Text = "Vehicle Summary Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Show()
        ' The user log gets the caption and at most 200 characters of the label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(CheckFlag)
        Cn.Close()
        rss = Nothing
        GC.Collect()
    End Sub

End Class
