' Builds a salesman-wise sales target report into the grid of a form passed in by the caller. It
' writes the column headings, then runs a parameterised query for targets dated within the range
' for the selected salesmen. Each record becomes one grid row, while amount, credit and running
' balance totals are kept in local variables. A yellow total row is added when more than one
' record came back. The method then writes a user log entry and releases the recordset and
' connection. A progress window opens on the first record, and the user can cancel it on later
' records.
Partial Public Class EvneVex
    Public Sub MainTargetSalesMan(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed open or query can
        ' leave only the headings in the grid.
        On Error Resume Next
        Dim conrptuni As New ADODB.Connection
        conrptuni.Open(constring)
        Dim PROCID As Integer, Y As Integer, X As Integer
        Dim SBTAMT As Double, SCTAMT As Double, sl As Integer
        Dim STR1 As String, STR2 As String, REC As Long
        Dim STBAMT As Double, SCRAMT As Double, SBCR As Double
        Dim qrystr1 As String = String.Empty, subt As Integer = 0
        Dim recrod As New ADODB.Recordset, rs As New ADODB.Recordset
        ' A letterformat of 0 shows the form; any other value keeps it hidden, both here and again
        ' after the grid is filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Text = "|| Sales Man Wise Target Reports ||"
        myform.Label3.Text = "Sales Man Wise Targets Details From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & ""

        ' X is first used as the column index for the headings and later reused as the grid row
        ' index.
        X = 0 : myform.MSHFlexGrid1.set_Cols(4) : myform.MSHFlexGrid1.Rows = 2
        myform.mshflexgrid1.fixedrows() = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, X, "TARGETMONTH")
        myform.MSHFlexGrid1.set_ColWidth(X, 1400) : myform.MSHFlexGrid1.set_ColAlignment(X, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 1)
        X += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, X, "SALESMAN")
        myform.MSHFlexGrid1.set_ColWidth(X, 3000) : myform.MSHFlexGrid1.set_ColAlignment(X, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 1)
        X += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, X, "QUANTITY")
        myform.MSHFlexGrid1.set_ColWidth(X, 1200) : myform.MSHFlexGrid1.set_ColAlignment(X, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 1)
        X += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, X, "AMOUNT")
        ' The amount column uses alignment 7 while the text columns use 1.
        myform.MSHFlexGrid1.set_ColWidth(X, 1500) : myform.MSHFlexGrid1.set_ColAlignment(X, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 7)
        X += 1
        ' Each data row increments X before writing, so the first record lands on row 2 and row 1
        ' stays blank under the header.
        X = 1

        ' The subquery sums detail quantities per target. The left join keeps targets that have no
        ' matching Party row, and their Salesman is then Null. ADO binds the ? markers by
        ' position: first the two dates, then one value for each element of Rpt_Items, so the IN
        ' list text must hold the same number of markers.
        qrystr1 = "Select Target.*,s.pname As Salesman,(Select Sum(targetdetail.quantity) From targetdetail Where targetdetail.targetno=Target.targetno) As Quantity From ([Target] Left Join Party As S On Target.SalesManNo=S.pcode) Where targetdate Between ? And ?  And Target.SalesManNo In (" & Rpt_Marks(Rpt_Items(p_tprod1)) & ") Order By target.targetmonth"
        Dim cmdTarget As New ADODB.Command
        cmdTarget.ActiveConnection = G_con
        cmdTarget.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmdTarget.CommandText = qrystr1
        ' p_Dt1 and p_Dt2 are parsed with the invariant culture, so callers must pass that format.
        ' cdt1 and cdt2 are used only for the captions.
        cmdTarget.Parameters.Append(cmdTarget.CreateParameter("pDt1", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , Date.Parse(p_Dt1, System.Globalization.CultureInfo.InvariantCulture)))
        cmdTarget.Parameters.Append(cmdTarget.CreateParameter("pDt2", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , Date.Parse(p_Dt2, System.Globalization.CultureInfo.InvariantCulture)))
        For Each sm As Object In Rpt_Items(p_tprod1) : cmdTarget.Parameters.Append(cmdTarget.CreateParameter("pSm", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, , sm)) : Next
        ' The static cursor gives a usable RecordCount and AbsolutePosition for the progress and
        ' total logic.
        rs.Open(cmdTarget, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
        subt = rs.RecordCount
        While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            ' AbsolutePosition is 1-based. Record 1 opens the progress window, and each later
            ' record checks it for a cancel, which closes the recordset, connection and progress
            ' window and leaves the method.
            sl = rs.AbsolutePosition
            REC = sl : STR2 = "SalesMan Wise Target Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(REC) = 1 Then
                PROCID = pmsSetProcess("Please Wait !!! Preparing Report.....", STR2)
            Else
                If pmsProcessStatus(PROCID, "") Then
                    rs.Close() : conrptuni.Close() : Call pmsCloseProcess(PROCID)
                    Exit Sub
                End If
            End If
            STR1 = "Gathering Information....."

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' SBTAMT sums amount and SCTAMT sums CDT. SBCR is a running balance of CDT minus DBT:
            ' CDT 100 with DBT 40 gives 60, and a next row with CDT 0 and DBT 30 gives 30.
            X += 1 : Y = 0 : myform.MSHFlexGrid1.set_TextMatrix(X, Y, Format(rs.Fields("targetmonth").Value, "dd/MM/yy")) : Y += 1 : myform.MSHFlexGrid1.set_TextMatrix(X, Y, rs.Fields("Salesman").Value) : Y += 1 : myform.MSHFlexGrid1.set_TextMatrix(X, Y, rs.Fields("Quantity").Value) : Y += 1 : myform.MSHFlexGrid1.set_TextMatrix(X, Y, Format(rs.Fields("amount").Value, "#######0.00")) : SBTAMT += rs.Fields("amount").Value : Y += 1 : myform.MSHFlexGrid1.set_TextMatrix(X, Y, Format(rs.Fields("CDT").Value, "#######0.00")) : SCTAMT += rs.Fields("CDT").Value : Y += 1 : SBCR = Format(SBCR + rs.Fields("CDT").Value - rs.Fields("DBT").Value, "#########0.00") : myform.MSHFlexGrid1.set_TextMatrix(X, Y, Format(SBCR, "#######0.00")) : Y += 1
            ' The REM cell is written only when the field is not Null.
            If Not IsDBNull(rs.Fields("REM").Value) Then : myform.MSHFlexGrid1.set_TextMatrix(X, Y, rs.Fields("REM").Value) : Y += 1 : End If
            rs.MoveNext()
        End While
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : X += 1
        ' A single record gets no total row. Otherwise columns 3, 4 and 5 receive the amount
        ' total, the CDT total and the final balance. The subtotals are added to STBAMT and SCRAMT
        ' and then reset.
        If rs.RecordCount > 1 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : X += 1
            myform.MSHFlexGrid1.Row = X : myform.MSHFlexGrid1.Col = 1 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(X, 1, "TOTAL : ")
            myform.MSHFlexGrid1.Row = X : myform.MSHFlexGrid1.Col = 3 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(X, 3, Format(SBTAMT, "#########0.00")) : STBAMT += SBTAMT : SBTAMT = 0
            myform.MSHFlexGrid1.Row = X : myform.MSHFlexGrid1.Col = 4 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(X, 4, Format(SCTAMT, "#########0.00")) : SCRAMT += SCTAMT : SCTAMT = 0
            myform.MSHFlexGrid1.Row = X : myform.MSHFlexGrid1.Col = 5 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(SBCR, "#######0.00"))
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : X += 1
        End If
        Call pmsCloseProcess(PROCID)
        If Not IsNothing(recrod) Then
            If recrod.State = ADODB.ObjectStateEnum.adStateOpen Then recrod.Close()
            recrod = Nothing
        End If

        rs.MoveNext()
        ' The log entry takes the form caption and at most the first 200 characters of the range
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        If Not IsNothing(rs) Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing
        End If

        conrptuni.Close()
        recrod = Nothing : rs = Nothing
        ' Forcing a collection lets the released ADO wrapper objects be finalized immediately.
        GC.Collect()

    End Sub
End Class
