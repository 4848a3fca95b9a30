' Fills the caller's form grid with production records whose processing date falls in the given
' range and whose plan is in the chosen batch list, one row per record in date order, then a count
' row. The from and to strings go straight into Jet date literals, so they must be month-first
' text, as ProcessingReportDateWise_MAIN_g190318 passes them. cdt1 and cdt2 only feed the caption.
' Errors are skipped line by line, except that an error still pending after the query ends the
' routine with a message.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    Public Sub ProcessingReportDateWise_g190318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim acon As New Connection
        Dim astr(15) As String
        Dim aRs As New Recordset
        acon.Open(constring)
        ' Emptying the grid first means an early exit below leaves nothing from an earlier report
        ' on screen.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        ' The batch list passes through Rpt_Items and Rpt_Marks to build the IN clause, and
        ' Rpt_Items goes again to Rpt_CmdT with the SQL text. The static cursor gives a usable
        ' RecordCount.
        aRs.Open(Rpt_CmdT(acon, "select processing.* from processing where processing.DATEOFPROCESSING between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and planforprocessing in (" & Rpt_Marks(Rpt_Items(P_TCOM)) & ") order by dateofprocessing", Rpt_Items(P_TCOM)), , CursorTypeEnum.adOpenStatic)
        ' Err is not cleared after the connection opens, so a failure there or in the grid reset
        ' also ends the routine here.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If acon.State = 1 Then acon.Close()
            Exit Sub
        End If

        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(14)
        myform.MSHFlexGrid1.FixedCols = 0
        If aRs.RecordCount > 0 Then
            aRs.MoveFirst()
        End If
        myform.MSHFlexGrid1.Clear()
        myform.Show()
        myform.Text = "Production Report Date Wise"
        myform.Label3.Text = "Production Report Date Wise  From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        astr(1) = "Prod. Serial"
        astr(2) = "Prod. Date"
        astr(3) = "Plan For Pr."
        astr(4) = "Batch No."
        astr(5) = "Mfg. Date"
        astr(6) = "Expiry"
        astr(7) = "RM Req. No."
        astr(8) = "PM Req. No."
        astr(9) = "Prod. Loss"
        astr(10) = "Rej. Qty"
        astr(11) = "Mfg. Cost"
        astr(12) = "QC Qty."
        astr(13) = "Narration"
        astr(14) = "Remarks"
        Dim i As Integer
        Dim j As Integer
        ' Header k comes from astr(k + 1), so astr(0) is unused and column 0 reads Prod. Serial.
        For j = 0 To 13
            myform.MSHFlexGrid1.set_TextMatrix(0, j, astr(j + 1))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 2000)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 2000)
        myform.MSHFlexGrid1.set_ColWidth(5, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 2000)
        myform.MSHFlexGrid1.set_ColWidth(7, 2000)
        myform.MSHFlexGrid1.set_ColWidth(8, 2000)
        myform.MSHFlexGrid1.set_ColWidth(9, 2000)
        myform.MSHFlexGrid1.set_ColWidth(10, 2000)
        myform.MSHFlexGrid1.set_ColWidth(11, 2000)
        myform.MSHFlexGrid1.set_ColWidth(12, 4500)
        myform.MSHFlexGrid1.set_ColWidth(13, 4500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        ' Alignment 1 is left-centre and 7 is right-centre in the flex grid, so only the three
        ' quantity and cost columns sit on the right.
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 1)
        myform.MSHFlexGrid1.set_ColAlignment(13, 1)

        Dim i1 As Integer
        Dim J1 As Integer
        i1 = 1
        j = 0
        ' Each record goes into row i1 and the grid then grows by one, so a blank row always
        ' trails the data. j counts the records for the total.
        Do While Not aRs.EOF
            myform.MSHFlexGrid1.set_TextMatrix(i1, 0, aRs.Fields("processingname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i1, 1, Format(aRs.Fields("dateofprocessing").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(i1, 2, aRs.Fields("planforprocessing").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i1, 3, aRs.Fields("batchno").Value)
            ' Manufacture and expiry dates show only month and year, e.g. 15 March 2024 becomes
            ' 03/2024.
            myform.MSHFlexGrid1.set_TextMatrix(i1, 4, Format(aRs.Fields("mfgdate").Value, "MM/yyyy"))
            myform.MSHFlexGrid1.set_TextMatrix(i1, 5, Format(aRs.Fields("expdate").Value, "MM/yyyy"))
            myform.MSHFlexGrid1.set_TextMatrix(i1, 6, aRs.Fields("rnorm").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i1, 7, aRs.Fields("rnopm").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i1, 8, Format(aRs.Fields("prodloss").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i1, 9, aRs.Fields("rejqty").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i1, 10, Format(aRs.Fields("mfgcost").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i1, 11, aRs.Fields("qcqty").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i1, 12, aRs.Fields("naration").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i1, 13, aRs.Fields("remarks").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i1 = i1 + 1
            j = j + 1
            aRs.MoveNext()
        Loop
        ' The extra row and the second step of i1 leave one blank line before the total. With
        ' three records, rows 1 to 3 hold data, row 4 stays empty and row 5 reads Total-3.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i1 = i1 + 1
        ' Str puts a leading space before a positive number, which the trims remove.
        myform.MSHFlexGrid1.set_TextMatrix(i1, 0, "Total-" & LTrim(RTrim(Str(j))))
        If acon.State = 1 Then acon.Close()
    End Sub
End Class
