' Builds a date-wise production report on a grid form, listing products consumed and produced by
' processing runs that fall in a date range and belong to the given plans. One routine opens its
' own ADODB connection, sets up a four-column grid, then fills an "in" section from aggregated
' input quantities and an "out" section from aggregated output quantities. Each aggregate row is
' joined to the product table for its number and name. Each section ends in a count of its rows,
' and the report title is written to the user log before the connection closes.
Option Strict Off
Partial Public Class EvneVex
    Sub ProcessingReportDateWiseProduct(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement, so later steps still run after an
        ' earlier one fails.
        On Error Resume Next
        Dim PmsGrRepObj As New clsPmsErrorLog
        Dim pcn As New ADODB.Connection
        pcn.Open(constring)
        Dim lCounter(15) As String
        Dim iValue As Integer
        myform.MSHFlexGrid1.Clear()
        myform.Show()
        ' Row 0 holds the headings and row 1 the first section caption, so the grid starts with
        ' two rows and grows as rows are written.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(4)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Text = "Production Report Date Wise"
        myform.Label3.Text = "Production Report Date Wise  From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        lCounter(1) = "PNo"
        lCounter(2) = "Product Name"
        lCounter(3) = "In Prod."
        lCounter(4) = "Out Prod."
        For iValue = 0 To 3
            myform.MSHFlexGrid1.set_TextMatrix(0, iValue, lCounter(iValue + 1))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 900)
        myform.MSHFlexGrid1.set_ColWidth(1, 4000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)


        ' Alignment 1 is left-centre for number and name; 7 is right-centre for the two quantity
        ' columns.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        Dim prs, prs2 As New ADODB.Recordset
        ' The Date arguments are turned into strings and cut by position (chars 4-5, 1-2, 7-10),
        ' which assumes a dd/MM/yyyy text form and rebuilds it as MM-dd-yyyy between # delimiters.
        ' P_TCOM is pasted inside IN (...), so it must already be a comma-separated list of plan
        ' values.
        prs.Open("select inpno1, sum(inpno1qty) as pqw from processingindetail where processingname in (select processing.processingname from processing where (dateofprocessing between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and planforprocessing in (" & P_TCOM & "))) group by inpno1", pcn, ADODB.CursorTypeEnum.adOpenStatic)
        If prs.RecordCount > 0 Then
            prs.MoveFirst()
        End If
        Dim vRow As Integer = 1
        Dim spr As Integer = 0
        myform.MSHFlexGrid1.set_TextMatrix(vRow, 1, "IN PRODUCT DETAIL")
        ' Skips a blank row after the caption: with Rows 2 and vRow 1, data starts at row 3 and
        ' Rows becomes 4.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        vRow = vRow + 2
        Dim prs1 As New ADODB.Recordset
        Do While Not prs.EOF
            ' The shared lookup recordset must be closed before it can be reopened for the next
            ' product.
            If prs1.State = 1 Then prs1.Close()
            prs1.Open("SELECT * FROM product where pno1=" & prs("inpno1").Value, pcn, ADODB.CursorTypeEnum.adOpenStatic)
            If prs1.RecordCount > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(vRow, 0, prs1("pno1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(vRow, 1, prs1("pname").Value)
            End If
            ' The quantity is written even when no product matches, leaving number and name blank.
            myform.MSHFlexGrid1.set_TextMatrix(vRow, 2, prs("pqw").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            vRow = vRow + 1
            spr = spr + 1
            prs.MoveNext()
        Loop
        ' With two input products, rows 3 and 4 hold data and the total lands on row 5; spr is
        ' then reset for the out section.
        myform.MSHFlexGrid1.set_TextMatrix(vRow, 1, "Total-" & LTrim(RTrim(Str(spr))))
        spr = 0
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        vRow = vRow + 2
        If prs2.State = 1 Then prs2.Close()
        prs2.Open("select outpno1, sum(outpno1qty) as pqw from processingoutdetail where processingname in (select processing.processingname from processing where (dateofprocessing between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and planforprocessing in (" & P_TCOM & "))) group by outpno1", pcn, ADODB.CursorTypeEnum.adOpenStatic)
        If prs2.RecordCount > 0 Then
            prs2.MoveFirst()
        End If
        myform.MSHFlexGrid1.set_TextMatrix(vRow, 1, "OUT PRODUCT DETAIL")
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        vRow = vRow + 2
        Do While Not prs2.EOF
            If prs1.State = 1 Then prs1.Close()
            prs1.Open("SELECT * FROM product where pno1=" & prs2("outpno1").Value, pcn, ADODB.CursorTypeEnum.adOpenStatic)
            If prs1.RecordCount > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(vRow, 0, prs1("pno1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(vRow, 1, prs1("pname").Value)
            End If
            myform.MSHFlexGrid1.set_TextMatrix(vRow, 3, prs2("pqw").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            vRow = vRow + 1
            spr = spr + 1
            prs2.MoveNext()
        Loop
        ' Only the first 200 characters of the heading go to the log.
        myform.MSHFlexGrid1.set_TextMatrix(vRow, 1, "Total-" & LTrim(RTrim(Str(spr))))

        'Code for setting Log
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' State 1 means open, so the close is skipped if the connection never opened.
        If pcn.State = 1 Then pcn.Close()
    End Sub

End Class
