' Builds the Replace In product-wise report on myform's grid. For the parties in P_TCOM and the
' credit dates from p_Dt1 to p_Dt2, it sums quantity, free quantity and amount per product. Each
' product gets one row, followed by a yellow totals row with the product count and the amount sum.
' ProdwiseRInRegister_MAIN supplies the comma-joined party codes and the MM/dd/yyyy date strings.
' LetterFormat 0 shows the form and a cancellable progress dialog, while any other value fills the
' grid with the form hidden.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

    Public Sub ProdwiseRInRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal P_RT As Object, ByVal h_cdt1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error skips only the failing statement, so a failure shows as blank cells or
        ' missing rows rather than an exception.
        On Error Resume Next
        Dim gErrorLog As New clsPmsErrorLog
        Dim cnt As New ADODB.Connection
        cnt.Open(constring)
        Dim rst As New ADODB.Recordset
        Dim Cols(15) As String
        Dim tamt, tsamt, tdamt, trate, tramt, tpamt As Double
        Dim cstring As String
        Dim pcvno, Trno, c1, tr, Rt As String
        Dim RecNo, row As Integer
        Dim cr, c As Integer
        Dim IRn As Long
        Dim pmsProcess As Integer
        With myform
            ' P_TCOM is placed inside IN(...) as given, so it must already be a comma-separated
            ' list of codes. The dates sit inside #...# literals, which expects the month-first
            ' form MAIN builds.
            cstring = "select PRODUCT.PNAME,REPLACEINDETAIL.pno1,sum(quantity) as ss, " &
                               "sum(quantityfree) as ssfree, " &
                               "sum(REPLACEINDETAIL.amount) as ssamt " &
                                "from (replaceindetail LEFT JOIN replacein ON replacein.creditno=replaceindetail.creditno) LEFT JOIN product ON product.pno1=replaceindetail.pno1 " &
                                "WHERE replacein.pcode IN(" & P_TCOM & ") AND replacein.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " &
                                "GROUP BY replaceindetail.pno1,product.pname ORDER BY PRODUCT.PNAME"
            rst = Nothing
            rst = New ADODB.Recordset
            rst.Open(cstring, cnt, ADODB.CursorTypeEnum.adOpenStatic)
            ' Row 0 is the fixed header and row 1 the first data row. Each record fills the
            ' current row and then adds one, so a spare empty row always follows the last product.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(5)
            .MSHFlexGrid1.Fixedrows = 1
            If LetterFormat = 0 Then
                .Show()
            Else
                .Hide()
            End If
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
            End If
            .Text = "Replace In Product Wise Report"
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, System.Drawing.FontStyle.Bold)
            If cdt1 = h_cdt1 Then
                .Label3.Text = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            Else
                .Label3.Text = "Replace In Product Wise Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            End If
            Cols(1) = "PNO"
            Cols(2) = "PRODUCT NAME"
            Cols(3) = "QTY"
            Cols(4) = "FREE"
            Cols(5) = "AMT"
            For c = 0 To 4
                .MSHFlexGrid1.set_TextMatrix(0, c, Cols(c + 1))
            Next c
            .MSHFlexGrid1.set_ColWidth(0, 1000)
            .MSHFlexGrid1.set_ColWidth(1, 3500)
            .MSHFlexGrid1.set_ColWidth(2, 1000)
            .MSHFlexGrid1.set_ColWidth(3, 1300)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            ' Alignment 1 left-centres the code and name columns, and 7 right-centres the three
            ' numeric columns, in both header and data cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            tramt = 0
            tpamt = 0
            tsamt = 0
            tdamt = 0
            tamt = 0
            trate = 0
            row = 1
            ' The header loop leaves c at 5, so it is reset here before it counts products for the
            ' totals row.
            c = 0
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
            End If
            IRn = rst.RecordCount
            Dim ss As String
            ss = "REPL IN REGISTER " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' The progress dialog exists only when the form is shown; with any other LetterFormat
            ' the loop never checks for a cancel.
            If LetterFormat = 0 Then pmsProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", ss)
            Do While rst.EOF = False
                If LetterFormat = 0 Then
                    ' Cancelling closes the recordset and connection and leaves with only the rows
                    ' written so far, with no totals row and no user-log entry.
                    If pmsProcessStatus(pmsProcess, "") Then
                        rst.Close()
                        rst = Nothing
                        cnt.Close()
                        Exit Sub
                    End If
                End If
                .MSHFlexGrid1.set_TextMatrix(row, 0, LTrim(RTrim(rst.Fields("pno1").Value)))
                .MSHFlexGrid1.set_TextMatrix(row, 1, rst.Fields("pname").Value)
                .MSHFlexGrid1.set_TextMatrix(row, 2, rst.Fields("ss").Value)
                .MSHFlexGrid1.set_TextMatrix(row, 3, rst.Fields("ssfree").Value)
                ' Amounts keep two decimals and at least one whole digit, e.g. 1234.5 shows as
                ' 1234.50 and 0.5 as 0.50.
                .MSHFlexGrid1.set_TextMatrix(row, 4, Format(rst.Fields("ssamt").Value, "########0.00"))

                tramt = tramt + rst.Fields("ssamt").Value

                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                row = row + 1
                c = c + 1
                rst.MoveNext()

            Loop
            If Not IsNothing(rst) Then
                If rst.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rst.Close()
                End If
                rst = Nothing
            End If
            ' This leaves one blank row between data and totals. Three products fill rows 1 to 3,
            ' row 4 stays empty and the totals go on row 5. With no products the totals land on
            ' row 2 as "Total : 0" and 0.00.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            row = row + 1
            .MSHFlexGrid1.Row = row
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Str puts a leading space before a non-negative number and the trims remove it, so
            ' three products give "Total : 3".
            .MSHFlexGrid1.set_TextMatrix(row, 1, "Total : " & LTrim(RTrim(Str(c))))
            .MSHFlexGrid1.Row = row
            .MSHFlexGrid1.Col = 4
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(row, 4, Format(tramt, "########0.00"))

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            WriteUserlog(.Text, Mid$(.Label3.Text, 1, 200), constring, LoginOperator)
            Call pmsCloseProcess(pmsProcess)
        End With
        cnt.Close()
        rst = Nothing
        System.GC.Collect()
    End Sub

End Class
