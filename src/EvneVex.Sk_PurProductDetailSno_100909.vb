' Lists every unit of product received on selected purchase and transfer-in documents, one grid
' row per unit, on a form passed in by the caller. One UNION query reads both document kinds. Each
' result row is repeated in the grid as many times as its whole-number quantity. The form must
' expose Label3 and MSHFlexGrid1. The method opens and closes its own ADO connection and records
' the report title through WriteUserlog when it finishes.
Imports ADODB
Imports System.Data.OleDb
Partial Public Class EvneVex


    ''' <summary>
    ''' Documents are chosen only by P_TSno, which is pasted into both IN clauses as it stands. It
    ''' must already be a comma-separated list of quoted type-dash-serial values, for example
    ''' 'P-12','T-3'; cdt1 and cdt2 only feed the caption text.
    ''' </summary>
    Public Sub Sk_PurProductDetailSno_100909(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TSno As Object, ByVal P_RPrefix As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped silently from here on; the only explicit check is after
        ' the query opens, which is why Err.Clear runs just before it.
        On Error Resume Next
        Dim pbno As Integer
        Dim errlog As New clsPmsErrorLog
        Dim sqlstr As String
        Dim sqlstr1 As String
        Dim i As Object
        Dim IRow As Integer
        Dim qty As Double
        Dim SQty As Long
        Dim cdtxt As String
        Dim pbar As Integer
        Dim cnn As New ADODB.Connection
        cnn.Open(constring)
        Dim rs As New ADODB.Recordset


        ' A letterformat of 0 is the interactive mode: the form is shown and a progress window
        ' tracks the loop. Any other value keeps the form hidden and skips the progress calls.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If



        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Purchase Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "Purchase Product Detail (Special Report)"
        With myform
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            ' Ten columns with header row 0 fixed; alignment 1 is left-centred for text columns,
            ' and 7 is right-centred for the four rate columns.
            .MSHFlexGrid1.set_Cols(10)
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PCODE")
            .MSHFlexGrid1.set_ColWidth(0, 1000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "M.R.P")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "SALE RATE")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "PUR RATE")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "TRADE RATE")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "PNO")
            .MSHFlexGrid1.set_ColWidth(6, 1000)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "COMPANY")
            .MSHFlexGrid1.set_ColWidth(7, 3000)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "GROUP")
            .MSHFlexGrid1.set_ColWidth(8, 2000)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "S NO")
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
        End With

        ' Sums billed, free and replacement quantities per product, rate set and document, so one
        ' document holding a product at two rate sets gives two rows. The rates come back as text
        ' with two to four decimals. PSno repeats the WHERE expression, so each grid row shows the
        ' key it was selected by.
        sqlstr = "Select Product.Pno As Pno, Product.Pname As Product," & _
        "Format(Purchasedetail.Mrp,'########0.00##') As Mrp, " & _
        "Format(Purchasedetail.Salerate,'########0.00##') As Srate, " & _
        " Format(Purchasedetail.Purchaserate,'########0.00##') As Prate," & _
        "Format(Purchasedetail.Traderate,'########0.00##') As Trate, " & _
        " Purchasedetail.Pno1 As Pno1 " & _
        " ,Party.Pname As Company,Product.Groupname As Groupname,Purchase.type + '-' + Purchase.Sno As PSno , Sum(Purchasedetail.Qtybilled+Purchasedetail.QtyFree+Purchasedetail.QtyRepl) As Qty " & _
        "From ((Purchase Inner Join Purchasedetail On Purchase.Sno = Purchasedetail.Sno) " & _
        "INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1)LEFT JOIN Party On Product.Company = Party.Pcode Where Purchase.Type + '-' + Purchase.Sno In (" & P_TSno & ") "

        sqlstr = sqlstr & " Group By" & _
            " Product.Pno , Product.Pname," & _
            " Purchasedetail.Mrp, Purchasedetail.Salerate, Purchasedetail.Purchaserate," & _
            " Purchasedetail.Traderate, Purchasedetail.Pno1,Party.Pname,Product.Groupname,Purchase.type,Purchase.Sno"


        ' Transfer-in twin of the purchase query; its columns must keep the same count and order
        ' because UNION pairs them by position.
        sqlstr1 = "Select Product.Pno As Pno, Product.Pname As Product," & _
        "Format(Transferindetail.Mrp,'########0.00##') As Mrp," & _
        "Format(Transferindetail.Salerate,'########0.00##') As Srate," & _
        "Format(Transferindetail.Purchaserate,'########0.00##') As Prate," & _
        "Format(Transferindetail.Traderate,'########0.00##') As Trate," & _
        "Transferindetail.Pno1 As Pno1,Party.Pname As Company,Product.Groupname As Groupname,Transferin.type + '-' + Transferin.Sno As PSno,Sum(Transferindetail.Qtybilled+Transferindetail.QtyFree+Transferindetail.QtyRepl) As Qty " & _
        "From ((Transferin Inner Join Transferindetail On Transferin.Sno = Transferindetail.Sno) " & _
        "INNER JOIN Product On Transferindetail.Pno1 =Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode Where Transferin.Type + '-' + Transferin.Sno In (" & P_TSno & ") "


        sqlstr1 = sqlstr1 & " Group By" & _
                " Product.Pno , Product.Pname," & _
                " Transferindetail.Mrp, Transferindetail.Salerate, Transferindetail.Purchaserate," & _
                " Transferindetail.Traderate, Transferindetail.Pno1,Party.Pname,Product.Groupname,Transferin.type,Transferin.Sno"


        rs = Nothing
        rs = New ADODB.Recordset

        Err.Clear()
        ' UNION drops rows identical in every column, and ORDER BY uses the first query's alias.
        ' Cursor type 3 is a static cursor, which makes RecordCount reliable for the check below.
        rs.Open(sqlstr & " UNION " & sqlstr1 & " Order By Product", cnn, 3)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            cnn.Close()
            Exit Sub
        End If
        pbno = rs.RecordCount

        cdtxt = "Purchase Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' pbar is only set in interactive mode; in hidden mode it keeps its default of 0 when
        ' passed to pmsCloseProcess.
        If letterformat = 0 Then
            pbar = pmsSetProcess("Please Wait !!! Preparing Report.....", cdtxt)
        End If
        If pbno > 0 Then
            SQty = rs.RecordCount
            Do While Not rs.EOF
                If letterformat = 0 Then
                    ' A true result cancels: rows already added stay in the grid, and the user log
                    ' is not written.
                    If pmsProcessStatus(pbar, "") Then
                        rs.Close()
                        rs = Nothing
                        cnn.Close()
                        Exit Sub
                    End If
                End If


                ' Quantity is truncated, not rounded: 2.75 gives 2 rows, 0.5 gives none, and zero
                ' or negative totals add nothing.
                If rs.Fields("Qty").Value > 0 Then
                    qty = rs.Fields("Qty").Value
                    qty = Fix(Val(qty))
                Else
                    qty = 0
                End If

                If Val(qty) > 0 Then
                    ' Each pass appends one row with identical contents, so a Qty of 3 produces
                    ' three matching lines, one per physical unit.
                    For i = 1 To Val(qty)
                        IRow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = IRow + 1
                        If Not IsDBNull(rs.Fields("Pno").Value) Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 0, rs.Fields("Pno").Value)
                        If rs.Fields("Product").Value <> "" Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 1, rs.Fields("Product").Value)
                        ' The rate fields are formatted text compared with 0 through late-bound
                        ' conversion; a zero rate leaves its cell blank rather than showing 0.00.
                        If rs.Fields("Mrp").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 2, rs.Fields("Mrp").Value)
                        If rs.Fields("Srate").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 3, rs.Fields("Srate").Value)
                        If rs.Fields("Prate").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 4, rs.Fields("Prate").Value)
                        If rs.Fields("Trate").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 5, rs.Fields("Trate").Value)
                        If rs.Fields("Pno1").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 6, rs.Fields("Pno1").Value)
                        If rs.Fields("Company").Value <> "" Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 7, rs.Fields("Company").Value)
                        If rs.Fields("Groupname").Value <> "" Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 8, rs.Fields("Groupname").Value)
                        ' A PSno greater than the empty string means any non-empty value.
                        If rs.Fields("PSno").Value > "" Then myform.MSHFlexGrid1.set_TextMatrix(IRow, 9, rs.Fields("PSno").Value)

                    Next i
                End If
                rs.MoveNext()

            Loop
        End If
        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If
        ' A blank row is appended after the data. With no records, Rows becomes 2, so selecting
        ' row 1 below is still valid.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        ' Only the first 200 characters of the caption are passed to the log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(pbar)
        ' myform was passed ByVal, so this clears only the local reference and leaves the caller's
        ' form open.
        myform = Nothing
        cnn.Close()
        rs = Nothing

        GC.Collect()
    End Sub

End Class
