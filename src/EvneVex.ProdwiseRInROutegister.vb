' Builds a two-part product-wise replacement register in the MSHFlexGrid of a caller-supplied
' form. The first part sums replace-in quantity, free quantity and amount for each product over
' the given party codes and date range; the second part does the same for replace-out. Both
' queries run over one ADO connection opened from the connection string and reuse one recordset
' variable. The row cursor r only moves forward, so the out section sits below the in section, and
' each section ends with a highlighted total row giving the product count and the summed amount. A
' progress window opened on the first replace-in record can stop the run early; otherwise the
' progress window is closed at the end and the run is written to the user log.
Partial Public Class EvneVex


    ''' <summary>
    ''' p_Dt1 and p_Dt2 are placed between # delimiters and P_TCOM inside IN(...) as they are, so
    ''' the caller must pass text that is already a valid date literal and a valid code list. cdt1
    ''' and cdt2 are used only for captions.
    ''' </summary>
    Public Sub ProdwiseRInROutegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal P_RT As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution carries on. A query that does not open
        ' therefore leaves the grid partly filled instead of raising an error to the caller.
        On Error Resume Next
        Dim clsPmsErrorLog As New clsPmsErrorLog
        Dim DDPmscon As New ADODB.Connection
        DDPmscon.Open(constring)
        Dim pmsrs As New ADODB.Recordset
        Dim s(15) As String
        Dim pos, i As Integer
        Dim r As Integer = 0
        i = 0
        Dim inD As Integer
        Dim SqlStr, stcap, infomsg As String
        Dim cnt As Long
        Dim MAmt As Double = 0
        Dim MTamt As Double = 0
        Dim Dra As Double = 0
        Dim Cra As Double = 0
        Dim MTotQty As Double = 0
        Dim MTotAmt As Double = 0
        SqlStr = ""
        stcap = ""
        Dim selectRep As Object = myform

        ' Rows are summed per product code and name across every replace-in line whose header date
        ' is in range and whose party is listed. The ORDER BY sorts this section by product name.
        SqlStr = "select PRODUCT.PNAME,REPLACEINDETAIL.pno1,sum(replaceindetail.quantity) as ss, sum(quantityfree) as ssfree, sum(replaceindetail.amount) as ssamt from (replaceindetail LEFT JOIN replacein ON replacein.creditno=replaceindetail.creditno)LEFT JOIN product ON product.pno1=replaceindetail.pno1 WHERE pcode in(" & P_TCOM & ") AND REPLACEIN.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY REPLACEINDETAIL.pno1,product.pname ORDER BY product.pname"
        pmsrs = Nothing
        pmsrs = New ADODB.Recordset
        ' A static cursor makes RecordCount and AbsolutePosition usable, and both are relied on
        ' below.
        pmsrs.Open(SqlStr, DDPmscon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Row 0 holds the headers. Row 1 stays empty, because the section title is written at r,
        ' which is read from Rows (2) further down.
        selectRep.MSHFlexGrid1.Rows = 2
        selectRep.MSHFlexGrid1.set_Cols(5)
        selectRep.MSHFlexGrid1.FixedCols = 0
        If pmsrs.RecordCount > 0 Then
            pmsrs.MoveFirst()
        End If
        selectRep.Text = "Replace In Product Wise Report"
        selectRep.Label3.Font = New System.Drawing.Font(selectRep.Label3.Font.name.ToString(), CSng(selectRep.Label3.Font.size), System.Drawing.FontStyle.Bold)
        If cdt1 = h_cdt1 Then
            selectRep.Label3.Text = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            selectRep.Label3.Text = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        s(1) = "PNO"
        s(2) = "PRODUCT NAME"
        s(3) = "QTY"
        s(4) = "FREE"
        s(5) = "AMT"
        ' Column i takes s(i + 1), so the five headers fill columns 0 to 4.
        For i = 0 To 4
            selectRep.MSHFlexGrid1.set_TextMatrix(0, i, s(i + 1))
        Next
        selectRep.MSHFlexGrid1.set_ColWidth(0, 1000)
        selectRep.MSHFlexGrid1.set_ColWidth(1, 3500)
        selectRep.MSHFlexGrid1.set_ColWidth(2, 1000)
        selectRep.MSHFlexGrid1.set_ColWidth(3, 1000)
        selectRep.MSHFlexGrid1.set_ColWidth(4, 1500)
        ' The code and name columns share one alignment value and the three figure columns share
        ' another. Each value is applied to both the data cells and the fixed cells.
        selectRep.MSHFlexGrid1.set_ColAlignment(0, 1)
        selectRep.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        selectRep.MSHFlexGrid1.set_ColAlignment(1, 1)
        selectRep.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        selectRep.MSHFlexGrid1.set_ColAlignment(2, 7)
        selectRep.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        selectRep.MSHFlexGrid1.set_ColAlignment(3, 7)
        selectRep.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        selectRep.MSHFlexGrid1.set_ColAlignment(4, 7)
        selectRep.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        MAmt = 0
        MTamt = 0
        Dra = 0
        Cra = 0
        MTotQty = 0
        MTotAmt = 0
        r = 1
        i = 0
        ' A LetterFormat of 0 shows the form while it fills. Any other value fills it hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Trace: Rows 2 gives r = 2 and Rows 3, and the title goes in row 2. Then Rows becomes 4
        ' and r becomes 3, so the first product lands in row 3.
        r = selectRep.MSHFlexGrid1.Rows
        selectRep.MSHFlexGrid1.Rows = r + 1
        selectRep.MSHFlexGrid1.Row = r
        selectRep.MSHFlexGrid1.Col = 1
        selectRep.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        selectRep.MSHFlexGrid1.set_TextMatrix(r, 1, "Replace In Products")
        selectRep.MSHFlexGrid1.Rows = selectRep.MSHFlexGrid1.Rows + 1
        r = r + 1
        If pmsrs.RecordCount > 0 Then
            pmsrs.MoveFirst()
        End If
        ' State 1 is the open state in ADO, so a recordset that did not open skips the loop and
        ' the section shows a total of 0.
        Do While pmsrs.State = 1 AndAlso Not pmsrs.EOF
            inD = pmsrs.AbsolutePosition
            cnt = inD
            stcap = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' AbsolutePosition starts at 1, so the first record opens the progress window and
            ' stores its handle in pos. Every later record polls that handle instead.
            If Val(cnt) = 1 Then
                pos = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", stcap)
            ElseIf SK_ModGlobal.pmsProcessStatus(pos, "") Then
                pmsrs.Close()
                DDPmscon.Close()
                Exit Sub
            End If
            infomsg = "Gathering Information....."
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 0, LTrim(RTrim(pmsrs.Fields("pno1").Value)))
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 1, pmsrs.Fields("pname").Value)
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 2, pmsrs.Fields("ss").Value)
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 3, pmsrs.Fields("ssfree").Value)
            ' The format keeps at least one integer digit and exactly two decimals, so 1234.5
            ' shows as 1234.50.
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 4, Format(pmsrs.Fields("ssamt").Value, "########0.00"))
            ' The running total adds the raw field value, not the formatted text.
            MAmt = MAmt + pmsrs.Fields("ssamt").Value
            ' One row is added per record so that row r always exists before it is written. With
            ' two products, rows 3 and 4 are filled, Rows ends at 6 and r ends at 5.
            selectRep.MSHFlexGrid1.Rows = selectRep.MSHFlexGrid1.Rows + 1
            r = r + 1
            i = i + 1
            pmsrs.MoveNext()
        Loop
        If Not IsNothing(pmsrs) Then
            If pmsrs.State = 1 Then
                pmsrs.Close()
            End If
            pmsrs = Nothing
        End If
        ' The total goes straight into row r with no gap. In the two-product trace that is row 5,
        ' and Rows grows to 7 so the next section has room.
        selectRep.MSHFlexGrid1.Rows = selectRep.MSHFlexGrid1.Rows + 1
        selectRep.MSHFlexGrid1.Row = r
        selectRep.MSHFlexGrid1.Col = 1
        selectRep.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        selectRep.MSHFlexGrid1.Row = r
        selectRep.MSHFlexGrid1.Col = 4
        selectRep.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Str puts a leading space before a positive number, so Str(3) is " 3". The trims turn
        ' that into "Total-3".
        selectRep.MSHFlexGrid1.set_TextMatrix(r, 1, "Total-" & LTrim(RTrim(Str(i))))
        selectRep.MSHFlexGrid1.set_TextMatrix(r, 4, Format(MAmt, "########0.00"))
        ' Skipping two rows leaves one blank separator row: the total in row 5 puts the out title
        ' in row 7.
        selectRep.MSHFlexGrid1.Rows = selectRep.MSHFlexGrid1.Rows + 2
        r = r + 2
        selectRep.MSHFlexGrid1.Row = r
        selectRep.MSHFlexGrid1.Col = 1
        selectRep.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        selectRep.MSHFlexGrid1.set_TextMatrix(r, 1, "Replace Out Report")
        selectRep.MSHFlexGrid1.Rows = selectRep.MSHFlexGrid1.Rows + 1
        r = r + 1
        ' This query has no ORDER BY, so the out rows follow whatever order the database returns
        ' and are not sorted by name.
        SqlStr = "select PRODUCT.PNAME,replaceoutdetail.pno1,sum(quantity) as ss, sum(freequantity) as ssfree, sum(replaceoutdetail.amount) as ssamt from (replaceoutdetail LEFT JOIN replaceout ON replaceout.invno=replaceoutdetail.invno)LEFT JOIN product ON product.pno1=replaceoutdetail.pno1 WHERE replaceout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND replaceout.pcode IN(" & P_TCOM & ") GROUP BY replaceoutdetail.pno1,product.pname"
        pmsrs = Nothing
        pmsrs = New ADODB.Recordset
        pmsrs.Open(SqlStr, DDPmscon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If pmsrs.RecordCount > 0 Then
            pmsrs.MoveFirst()
        End If
        ' The amount and counter are reset so the out total counts and sums only replace-out rows.
        MAmt = 0
        MTamt = 0
        Dra = 0
        Cra = 0
        MTotQty = 0
        MTotAmt = 0
        i = 0
        If pmsrs.RecordCount > 0 Then
            pmsrs.MoveFirst()
        End If
        ' This loop does not poll the progress window, so the run can no longer be stopped once it
        ' gets here.
        Do While pmsrs.State = 1 AndAlso Not pmsrs.EOF
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 0, LTrim(RTrim(pmsrs.Fields("pno1").Value)))
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 1, pmsrs.Fields("pname").Value)
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 2, pmsrs.Fields("ss").Value)
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 3, pmsrs.Fields("ssfree").Value)
            selectRep.MSHFlexGrid1.set_TextMatrix(r, 4, Format(pmsrs.Fields("ssamt").Value, "########0.00"))
            MAmt = MAmt + pmsrs.Fields("ssamt").Value
            selectRep.MSHFlexGrid1.Rows = selectRep.MSHFlexGrid1.Rows + 1
            r = r + 1
            i = i + 1
            pmsrs.MoveNext()
        Loop
        If Not IsNothing(pmsrs) Then
            If pmsrs.State = 1 Then
                pmsrs.Close()
            End If
            pmsrs = Nothing
        End If
        ' Here r is advanced before the total is written. This leaves one empty row between the
        ' last out product and its total, unlike the in section.
        selectRep.MSHFlexGrid1.Rows = selectRep.MSHFlexGrid1.Rows + 1
        ' Only the header row is fixed. myform and selectRep refer to the same form.
        myform.MSHFlexGrid1.FixedRows = 1
        r = r + 1
        selectRep.MSHFlexGrid1.Row = r
        selectRep.MSHFlexGrid1.Col = 1
        selectRep.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        selectRep.MSHFlexGrid1.set_TextMatrix(r, 1, "Total : " & LTrim(RTrim(Str(i))))
        selectRep.MSHFlexGrid1.Row = r
        selectRep.MSHFlexGrid1.Col = 4
        selectRep.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        selectRep.MSHFlexGrid1.set_TextMatrix(r, 4, Format(MAmt, "########0.00"))
        ' The log gets the window title and at most the first 200 characters of the caption.
        SK_ModGlobal.WriteUserlog(selectRep.Text, Mid(selectRep.Label3.Text, 1, 200), constring, LoginOperator)
        ' pos is the handle set on the first replace-in record.
        SK_ModGlobal.pmsCloseProcess(pos)
        selectRep = Nothing
        DDPmscon.Close()
        pmsrs = Nothing
        GC.Collect()
    End Sub

End Class
