' Builds a two-part shortage and surplus register in a grid on a form passed in by the caller. It
' reads two tables over one ADO connection in date and invoice order, one after the other. Each
' non-empty table adds a highlighted caption row, one row per record and a highlighted total row,
' all below the previous section. It then writes a user-log entry and closes the connection.
Partial Public Class EvneVex

    Public Sub Sk_ShortageSurplusBillwise(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, p_Dt1 As String, p_Dt2 As String, LoginOperator As String)

        ' Any failing statement is skipped and the next one runs. For example, if the connection
        ' fails to open, the later recordset calls fail too, and the grid is left with only its
        ' headings.
        On Error Resume Next

        Dim Erase1 As Object
        Dim PmsErrorLog As New clsPmsErrorLog
        Dim PMSSmConnection As New ADODB.Connection
        PMSSmConnection.Open(constring)

        Dim InvGross As Double, InvGrossnew As Double

        Dim iLoop As Integer
        Dim iCount As Integer

        Dim PmsRecordset As New ADODB.Recordset

        ' Erase1 is never assigned, so it stays Nothing, which compares equal to 0; the form is
        ' shown.
        If Erase1 = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Shortage Surplus Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        myform.Text = "|| Shortage Surplus Register (Special Report) ||"
        With myform

            ' Row 0 holds the headings and row 1 stays blank, so the first section starts at row
            ' 2. Widths are in twips. Alignment 1 is left-centre and 7 is right-centre.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(5)
            .MSHFlexGrid1.set_ColWidth(0, 1800)
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColWidth(2, 2500)
            .MSHFlexGrid1.set_ColWidth(3, 1800)
            .MSHFlexGrid1.set_ColWidth(4, 1500)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "S NO")
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)


            .MSHFlexGrid1.set_TextMatrix(0, 2, "REMARKS")
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "NO OF PRODUCTS")
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)


            .MSHFlexGrid1.set_TextMatrix(0, 4, "GROSS")
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)



            PmsRecordset = Nothing
            PmsRecordset = New ADODB.Recordset
            ' The two date strings go between # delimiters inside the SQL text, so the caller must
            ' pass them in a form the provider reads as dates. A static cursor gives a real
            ' RecordCount for the check below.
            PmsRecordset.Open("Select * From Shortage Where Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Invdate,Invno", PMSSmConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            Dim lrecs As Integer = PmsRecordset.RecordCount
            ' When no rows fall in the range, this section adds no caption, rows or total.
            If lrecs > 0 Then
                iCount = 0
                InvGrossnew = 0
                InvGross = 0


                ' iLoop starts at 0 and always equals the last row index (Rows - 1). Here Rows
                ' goes from 2 to 4 and iLoop from 0 to 2, so the caption follows a blank row.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                iLoop += 2
                .MSHFlexGrid1.set_TextMatrix(iLoop, 0, "SHORTAGE")

                ' CellBackColor colours whichever cell Row and Col point at, so both must be set
                ' first.
                .MSHFlexGrid1.Row = iLoop
                .MSHFlexGrid1.Col = 0

                .MSHFlexGrid1.CellBackColor = Color.Yellow


                Do While PmsRecordset.EOF = False
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    iLoop += 1

                    .MSHFlexGrid1.set_TextMatrix(iLoop, 0, PmsRecordset.Fields("Invno").Value)
                    .MSHFlexGrid1.set_TextMatrix(iLoop, 1, Format(PmsRecordset.Fields("Invdate").Value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(iLoop, 2, PmsRecordset.Fields("Remarks").Value)


                    .MSHFlexGrid1.set_TextMatrix(iLoop, 3, PmsRecordset.Fields("noitem").Value)
                    ' The item total is built by reading back the cell text through Val, so an
                    ' empty or non-numeric cell adds 0.
                    InvGrossnew = Val(InvGrossnew) + Val(.MSHFlexGrid1.get_TextMatrix(iLoop, 3))

                    .MSHFlexGrid1.set_TextMatrix(iLoop, 4, Format(PmsRecordset.Fields("Gross").Value, "########0.00"))


                    ' The gross is summed from the two-decimal text, not the raw field. For
                    ' example, cells of 10.00, 5.50 and 2.25 give 17.75.
                    InvGross = Val(InvGross) + Val(.MSHFlexGrid1.get_TextMatrix(iLoop, 4))

                    iCount += 1
                    PmsRecordset.MoveNext()
                Loop

                If iCount > 0 Then
                    'code for the printing totals at the end of the report
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                    iLoop += 2

                    .MSHFlexGrid1.Row = iLoop
                    .MSHFlexGrid1.Col = 0

                    .MSHFlexGrid1.CellBackColor = Color.Yellow


                    .MSHFlexGrid1.set_TextMatrix(iLoop, 0, "TOTAL : ")


                    .MSHFlexGrid1.Row = iLoop
                    .MSHFlexGrid1.Col = 3

                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' The item total is written unformatted, while the gross total below uses the
                    ' same two-decimal format as the rows.
                    .MSHFlexGrid1.set_TextMatrix(iLoop, 3, InvGrossnew)
                    .MSHFlexGrid1.Row = iLoop
                    .MSHFlexGrid1.Col = 4

                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(iLoop, 4, Format(Val(InvGross), "########0.00"))

                End If

            End If

            ' ----------------------------------- Surplus
            If Not IsNothing(PmsRecordset) Then
                ' The Shortage recordset is closed before the variable is reused for the Surplus
                ' query.
                If PmsRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then PmsRecordset.Close()
                PmsRecordset = Nothing
            End If
            PmsRecordset = Nothing

            PmsRecordset = New ADODB.Recordset

            ' Same query shape on Surplus. iLoop and the grid's row count carry over, so this
            ' section starts below whatever the Shortage section added.
            PmsRecordset.Open("Select * From Surplus Where Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Invdate,Invno", PMSSmConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            lrecs = PmsRecordset.RecordCount

            If lrecs > 0 Then
                ' The counters and sums are reset so the Surplus total does not include Shortage
                ' figures.
                iCount = 0
                InvGrossnew = 0
                InvGross = 0


                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                iLoop += 2
                .MSHFlexGrid1.set_TextMatrix(iLoop, 0, "SURPLUS")

                .MSHFlexGrid1.Row = iLoop
                .MSHFlexGrid1.Col = 0

                .MSHFlexGrid1.CellBackColor = Color.Yellow


                Do While PmsRecordset.EOF = False
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    iLoop += 1

                    .MSHFlexGrid1.set_TextMatrix(iLoop, 0, PmsRecordset.Fields("Invno").Value)
                    .MSHFlexGrid1.set_TextMatrix(iLoop, 1, Format(PmsRecordset.Fields("Invdate").Value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(iLoop, 2, PmsRecordset.Fields("Remarks").Value)


                    .MSHFlexGrid1.set_TextMatrix(iLoop, 3, PmsRecordset.Fields("noitem").Value)
                    InvGrossnew = Val(InvGrossnew) + Val(.MSHFlexGrid1.get_TextMatrix(iLoop, 3))

                    .MSHFlexGrid1.set_TextMatrix(iLoop, 4, Format(PmsRecordset.Fields("Gross").Value, "########0.00"))


                    InvGross = Val(InvGross) + Val(.MSHFlexGrid1.get_TextMatrix(iLoop, 4))

                    iCount += 1
                    PmsRecordset.MoveNext()
                Loop

                If iCount > 0 Then
                    'code for the printing totals at the end of the report
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                    iLoop += 2

                    .MSHFlexGrid1.Row = iLoop
                    .MSHFlexGrid1.Col = 0

                    .MSHFlexGrid1.CellBackColor = Color.Yellow


                    .MSHFlexGrid1.set_TextMatrix(iLoop, 0, "TOTAL : ")


                    .MSHFlexGrid1.Row = iLoop
                    .MSHFlexGrid1.Col = 3

                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(iLoop, 3, InvGrossnew)
                    .MSHFlexGrid1.Row = iLoop
                    .MSHFlexGrid1.Col = 4

                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(iLoop, 4, Format(Val(InvGross), "########0.00"))

                End If

            End If



            If Not IsNothing(PmsRecordset) Then
                If PmsRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then PmsRecordset.Close()
                PmsRecordset = Nothing
            End If
            ' Both branches keep row 0 as the fixed heading row.
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.FixedRows = 1
            End If

        End With

        ' The log entry records the form title and at most the first 200 characters of the period
        ' caption, together with the operator.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        PMSSmConnection.Close()

        PmsRecordset = Nothing

        ' A garbage collection is requested after the connection is closed and the recordset
        ' reference is dropped.
        GC.Collect()

    End Sub


End Class
