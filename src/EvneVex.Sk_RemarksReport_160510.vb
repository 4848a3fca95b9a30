' Builds a bill-wise remarks report in the form's flex grid from the caller's query, one invoice
' per row under a yellow party heading. Rows are sorted by party, invoice date and invoice number.
' A count and gross subtotal closes each party that has more than one invoice, and a grand total
' follows the last group. A progress window is opened on the first record and polled on each later
' one so the build can be abandoned, and the finished run is written to the user log.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
	
    Public Sub Sk_RemarksReport_160510(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Sql As Object, ByVal P_TParty As Object, ByVal P_Sl As Object, ByVal LoginOperator As String)
        ' Any failing statement is skipped and execution carries on, so a bad field or query
        ' leaves a partial grid instead of raising.
        On Error Resume Next

        Dim XlUcSale As Object
        Dim k As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        If XlUcSale = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(CStr(myform.Label3.Font.name), CSng(myform.Label3.Font.size), System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Bill Wise Remarks Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        myform.Text = "Bill Wise Remarks Report"
        Dim bar As Double
        Dim Party, comp As String
        Dim i, k1, j, ik, pr As Integer
        Dim a, tot As Double
        Dim cap As String
        With myform
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.FixedRows = 1
            ' i is still 0 here, so these captions go into the fixed header row; alignment 1 is
            ' left-centre, and 7 right-aligns the gross column.
            .MSHFlexGrid1.set_TextMatrix(i, 0, "PARTY NAME / INV NO") : .MSHFlexGrid1.set_ColWidth(0, 3000) : .MSHFlexGrid1.set_ColAlignment(0, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(i, 1, "INV DATE") : .MSHFlexGrid1.set_ColWidth(1, 1100) : .MSHFlexGrid1.set_ColAlignment(1, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(i, 2, "GROSS") : .MSHFlexGrid1.set_ColWidth(2, 1500) : .MSHFlexGrid1.set_ColAlignment(2, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(i, 3, "REMARKS") : .MSHFlexGrid1.set_ColWidth(3, 3000) : .MSHFlexGrid1.set_ColAlignment(3, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            If rs.State = 1 Then rs.Close()
            ' Grouping depends on this ordering, because a heading and subtotal are triggered only
            ' when Party differs from the previous row; P_Sql must therefore carry no ORDER BY of
            ' its own. The static cursor makes RecordCount available.
            rs.Open("" & P_Sql & " Order By Party,Invdate,Invno", cn, ADODB.CursorTypeEnum.adOpenStatic)
            bar = rs.RecordCount
            Dim t1 As Long = bar + 3
            Dim t2 As Long = 1
            Dim xMsg As String = "Gathering Information"
            If bar > 0 Then
                ' With i at 1, the first party break sets Rows back to 2 and writes the heading
                ' into row 2, so row 1 stays blank under the captions.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                i = i + 1
                Do While Not rs.EOF
                    j = rs.AbsolutePosition
                    t2 = j
                    cap = "Bill Wise Remarks Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                    ' The progress window is created once, on the first record, and pr is then
                    ' polled for every later record; a True status closes the recordset and
                    ' connection and leaves the grid as far as it got.
                    If Val(t2) = 1 Then
                        pr = pmsSetProcess("Please Wait !!! Preparing Report.....", cap)
                    Else
                        If pmsProcessStatus(pr, "") = True Then
                            If rs.State = 1 Then rs.Close()
                            cn.Close()
                            Exit Sub
                        End If
                    End If
                    xMsg = "Gathering Information....."

                    comp = rs("Party").Value
                    ' Party starts empty, so the first record opens a group unless its own party
                    ' name is also empty.
                    If comp <> Party Then
                        ' A group with a single invoice gets no subtotal row, only the spacer
                        ' below.
                        If ik > 1 Then
                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : " & Val(ik))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(a), "########0.00"))
                        End If
                        If ik > 0 Then
                            i = .MSHFlexGrid1.Rows
                        End If
                        ' After an earlier group, the row added here is left empty as a spacer;
                        ' for example, with Rows at 10, row 10 stays blank and the heading goes
                        ' into row 11.
                        .MSHFlexGrid1.Rows = i + 1
                        i = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = i + 1
                        .MSHFlexGrid1.set_TextMatrix(i, 0, rs.Fields("Party").Value)
                        .MSHFlexGrid1.Row = i
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' The per-group count and gross are reset for the new party.
                        ik = 0
                        a = 0
                    End If
                    Party = rs.Fields("Party").Value
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.set_TextMatrix(i, 0, rs.Fields("Invno").Value)
                    .MSHFlexGrid1.set_TextMatrix(i, 1, VB.Format(rs.Fields("Invdate").Value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(i, 2, Format(rs.Fields("Gross").Value, "########0.00"))
                    ' Totals are summed from the formatted cell text, so they add values rounded
                    ' to two decimals; the format has no group separators, where Val would stop
                    ' reading.
                    a = Val(a) + Val(.MSHFlexGrid1.get_TextMatrix(i, 2))
                    tot = Val(tot) + Val(.MSHFlexGrid1.get_TextMatrix(i, 2))
                    ' A null remark is shown as an empty cell.
                    .MSHFlexGrid1.set_TextMatrix(i, 3, IIf(IsDBNull(rs.Fields("Remarks").Value) = False, rs.Fields("Remarks").Value, ""))
                    ik = ik + 1
                    ' k1 counts invoices across all groups and feeds the grand total.
                    k1 = k1 + 1
                    rs.MoveNext()
                Loop
                If Not IsNothing(rs1) Then
                    If rs.State = 1 Then rs.Close()
                    rs = Nothing
                End If
                ' The loop only closes a group when the next party starts, so the last group's
                ' subtotal is written here.
                If ik > 1 Then
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : " & Val(ik))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(a), "########0.00"))
                End If
                ' The grand total appears only when more than one invoice was listed, after one
                ' blank spacer row.
                If k1 > 1 Then
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "G TOTAL : " & Val(k1))

                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(tot), "########0.00"))
                End If
            End If
            ' A trailing empty row is added, and the current cell goes back to the first row under
            ' the header.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            Call pmsCloseProcess(pr)
            ' The log entry records the form caption and at most the first 200 characters of the
            ' heading label.
            WriteUserlog(.Text, VB.Mid(CStr(.Label3.Text), 1, 200), constring, LoginOperator)
        End With
        cn.Close()
        rs = Nothing
        rs1 = Nothing
        System.GC.Collect()
    End Sub

End Class
