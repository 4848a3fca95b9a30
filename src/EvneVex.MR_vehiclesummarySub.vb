' Fills the report form's grid with one row per transport, showing the summed gross and the number
' of bills for the selected transports and dates, followed by a yellow total row.
' MR_vehiclesummary supplies the arguments: p_Dt1 and p_Dt2 as month-first text for the Jet #
' literals, and p_tprod as a comma-separated list of quoted transports. The routine opens its own
' connection from constring and writes the headings. It then walks the grouped query while driving
' the progress window, and finally captions, shows and logs the form.
Imports ADODB
Imports VB = Microsoft.VisualBasic


Partial Public Class EvneVex

    Public Sub MR_vehiclesummarySub(ByVal myform As Object, ByVal constring As String, _
                                    ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                    ByVal cdt1 As Date, ByVal cdt2 As Date, _
                                    ByVal p_tprod As String, ByVal LoginOperator As String, _
                                    Optional ByVal RptMenuPath As String = "", _
                                    Optional ByVal RptLegend As String = "", _
                                    Optional ByVal letterformat As Integer = 0)

        ' Any failing statement is skipped, so a failed open or query skips the loop and goes
        ' straight to writing the total row.
        On Error Resume Next

        Dim g As New clsPmsErrorLog
        Dim objConn As New ADODB.Connection

        objConn.Open(constring)

        Dim iCol As Integer

        Dim iRowCount As Long
        Dim iColIndex As Integer
        Dim sqry As String
        Dim sheading As String
        Dim cnt As Integer

        Dim status As String
        Dim Count As Integer

        Dim rsReport As ADODB.Recordset
        Dim itemp As Integer
        Dim itotal1 As Double
        Dim itotal2 As Integer

        rsReport = New ADODB.Recordset

        myform.MSHFlexGrid1.ClearStructure()
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.rows = 2
        myform.MSHFlexGrid1.set_cols(3)
        myform.mshflexgrid1.fixedrows = 1

        ' iCol and iColIndex both start at 0, so the headings go in row 0, the fixed row.
        myform.MSHFlexGrid1.set_TextMatrix(iCol, iColIndex, "VEHICLE")
        myform.MSHFlexGrid1.set_ColWidth(iColIndex, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(iColIndex, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(iColIndex, 1)

        iColIndex = iColIndex + 1

        myform.MSHFlexGrid1.set_TextMatrix(iCol, iColIndex, "GROSS")
        myform.MSHFlexGrid1.set_ColWidth(iColIndex, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(iColIndex, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(iColIndex, 7)

        iColIndex = iColIndex + 1

        myform.MSHFlexGrid1.set_TextMatrix(iCol, iColIndex, "NO_OF_BILL")
        myform.MSHFlexGrid1.set_ColWidth(iColIndex, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(iColIndex, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(iColIndex, 7)


        ' Data starts at row 1, which the grid already has because Rows was set to 2.
        iCol = 1
        iColIndex = 0

        ' Grouping by transport gives one record per vehicle, and an empty transport is labelled
        ' 'Blank'. With p_tprod as 'A','B', only those two transports are summed.
        sqry = "select iif(sale.transport = '','Blank',sale.transport) as transport ,sum(gross) as tgross, " & _
               "count(invno) as noofbill from sale " & _
               "where sale.transport in (" & p_tprod & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #" & _
               " group by transport order by sale.transport"


        rsReport = Nothing
        rsReport = New ADODB.Recordset
        rsReport.Open(sqry, objConn, CursorTypeEnum.adOpenStatic)

        While rsReport.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rsReport.EOF

            Count = rsReport.AbsolutePosition

            iRowCount = Count


            status = "Vehicle Report Summarty From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            ' The first record (AbsolutePosition 1, which the static cursor makes real) opens the
            ' progress window, and each later record polls it. A true status closes the recordset
            ' and connection and returns, leaving the grid as filled so far.
            If Val(iRowCount) = 1 Then
                cnt = pmsSetProcess("Please Wait !!! Preparing Report.....", status)
            Else
                If pmsProcessStatus(cnt, "") Then
                    rsReport.Close()
                    objConn.Close()
                    Return
                End If
            End If

            sheading = "Gathering Information....."

            iColIndex = 0
            myform.MSHFlexGrid1.set_TextMatrix(iCol, iColIndex, rsReport.Fields("transport").Value)
            iColIndex = iColIndex + 1
            myform.MSHFlexGrid1.set_TextMatrix(iCol, iColIndex, Format(rsReport.Fields("tgross").Value, "########0.00"))
            iColIndex = iColIndex + 1
            itotal1 = itotal1 + Val(rsReport.Fields("tgross").Value)
            myform.MSHFlexGrid1.set_TextMatrix(iCol, iColIndex, rsReport.Fields("noofbill").Value)
            itotal2 = itotal2 + Val(rsReport.Fields("noofbill").Value)
            ' Each record adds a row ahead of the next one, so after the last record an empty row
            ' is left at iCol.
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            iCol = iCol + 1

            itemp = itemp + 1
            rsReport.MoveNext()
        End While
        If Not IsNothing(rsReport) Then
            If rsReport.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsReport.Close()
            End If
            rsReport = Nothing
        End If

        ' Another row is added and iCol moves past the empty one, so a blank row separates the
        ' data from the total. With 3 vehicles, rows 1 to 3 hold data, row 4 stays blank and the
        ' total goes in row 5. With none, the total lands in row 2.
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        iCol = iCol + 1

        ' CellBackColor colours the current cell, so Row and Col are set before each colour
        ' change.
        myform.MSHFlexGrid1.row = iCol
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        ' itemp counts vehicles, itotal1 sums gross and itotal2 sums bills, so the row reads like
        ' TOTAL : 3 | 1234.50 | 17.
        myform.MSHFlexGrid1.set_TextMatrix(iCol, 0, "TOTAL : " & Val(itemp))

        myform.MSHFlexGrid1.row = iCol
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(iCol, 1, Format(itotal1, "########0.00"))


        myform.MSHFlexGrid1.row = iCol
        myform.MSHFlexGrid1.col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(iCol, 2, itotal2)

        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        iCol = iCol + 1

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "|| VEHICLE REPORT ||"
        myform.Label3.Text = "Vehicle Summary Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Show()

        ' Only the first 200 characters of the caption go to the user log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        pmsCloseProcess(cnt)

        objConn.Close()
        rsReport = Nothing
        GC.Collect()

    End Sub

End Class
