' Builds one comma-separated string from the line items of a single document, such as a sale,
' transfer, purchase, credit or debit, for reports or display. P_Tbl picks which detail table is
' joined with Product, and P_Inv is the document number that filters the rows. ttype picks the
' column to join: 1 gives product names, 2 gives quantities, 3 gives rates and 4 gives product
' numbers. Errors are swallowed, so the caller always gets a string back and never an exception.
Partial Public Class EvneVex
    Public Function Nk_InvSummaryAsString(ByVal P_Inv As String, ByVal ttype As Integer, ByVal P_Tbl As String, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object
        ' Any failing statement is skipped and execution carries on at the next one, so whatever
        ' strjoin holds at the end is returned.
        On Error Resume Next

        Dim obj As New clsPmsErrorLog
        Dim x As New ADODB.Recordset
        Dim MyCon As New ADODB.Connection
        Dim cnt As String
        Dim strpno1 As String, strpname As String
        Dim strResult As String
        Dim strjoin As String = ""
        ' A non-empty connection string opens a private connection; otherwise the caller's
        ' connection is used and left open for the caller.
        If constring <> "" Then
            MyCon.Open(constring)
        Else
            MyCon = Con
        End If
        ' P_Tbl is compared in upper case, so "sale" and "Sale" both pick this branch. A name that
        ' matches no branch runs no query at all.
        If UCase(P_Tbl) = "SALE" Then
            x = Nothing
            x = New ADODB.Recordset
            ' Doubling single quotes keeps P_Inv inside the SQL string literal. The static cursor
            ' lets RecordCount give the real row count, because a forward-only cursor reports -1.
            x.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product,Saledetail.Quantity As Qty , saledetail.rate AS RATE From Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1 Where Saledetail.Invno = '" & Replace(P_Inv, "'", "''") & "'", MyCon, ADODB.CursorTypeEnum.adOpenStatic)
            cnt = x.RecordCount
        ElseIf UCase(P_Tbl) = "TRANSFEROUT" Then
            x = Nothing
            x = New ADODB.Recordset
            x.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product,Transferoutdetail.Quantity As Qty ,TRANSFEROUTDETAIL.RATE As RATE From Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1 Where Transferoutdetail.Invno = '" & Replace(P_Inv, "'", "''") & "'", MyCon, ADODB.CursorTypeEnum.adOpenStatic)
            cnt = x.RecordCount
        ElseIf UCase(P_Tbl) = "PURCHASE" Then
            x = Nothing
            x = New ADODB.Recordset
            ' Purchase and transfer-in rows store qtybilled and PURCHASERATE, which are aliased to
            ' Qty and RATE so the loops below can read the same field names for every table.
            x.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product,Purchasedetail.qtybilled As Qty ,Purchasedetail.PURCHASERATE As RATE From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Purchase.sno = '" & Replace(P_Inv, "'", "''") & "'", MyCon, ADODB.CursorTypeEnum.adOpenStatic)
            cnt = x.RecordCount
        ElseIf UCase(P_Tbl) = "TRANSFERIN" Then
            x = Nothing
            x = New ADODB.Recordset
            x.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product ,Transferindetail.qtybilled as qty,Transferindetail.PURCHASERATE As RATE From Transferin INNER JOIN (Transferindetail INNER JOIN Product On Transferindetail.Pno1 = Product.Pno1) On Transferin.Sno = Transferindetail.Sno Where Transferin.sno = '" & Replace(P_Inv, "'", "''") & "'", MyCon, ADODB.CursorTypeEnum.adOpenStatic)
            cnt = x.RecordCount
        ElseIf UCase(P_Tbl) = "CREDIT" Then
            x = Nothing
            x = New ADODB.Recordset
            ' Credit and debit notes keep their rate in RATE1 and link header to detail through
            ' CREDITNO.
            x.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product ,CREDITdetail.QUANTITY as qty,CREDITDETAIL.RATE1 As RATE From CREDIT INNER JOIN (CREDITdetail INNER JOIN Product On CREDITdetail.Pno1 = Product.Pno1) On CREDIT.CREDITNO = CREDITdetail.CREDITNO Where CREDIT.CREDITNO = '" & Replace(P_Inv, "'", "''") & "'", MyCon, ADODB.CursorTypeEnum.adOpenStatic)
            cnt = x.RecordCount
        ElseIf UCase(P_Tbl) = "DEBIT" Then
            x = Nothing
            x = New ADODB.Recordset
            x.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product ,DEBITdetail.QUANTITY as qty,DEBITDETAIL.RATE1 As RATE From DEBIT INNER JOIN (DEBITdetail INNER JOIN Product On DEBITdetail.Pno1 = Product.Pno1) On DEBIT.CREDITNO = DEBITdetail.CREDITNO Where DEBIT.CREDITNO = '" & Replace(P_Inv, "'", "''") & "'", MyCon, ADODB.CursorTypeEnum.adOpenStatic)
            cnt = x.RecordCount
        End If
        ' cnt is a String, so the count is converted back to a number for this test.
        If cnt > 0 Then
            ' With ttype 1 a null product name becomes an empty entry, so its position in the list
            ' is kept. For example, the names Pen, null and Ink give "Pen,,Ink".
            If ttype = 1 Then
                While Not x.EOF
                    If IsDBNull(x.Fields("Product").Value) Then
                        strpname = ""
                    Else
                        strpname = x.Fields("Product").Value
                    End If
                    strpno1 = x.Fields("RATE").Value
                    strResult = strpname


                    ' The first value goes in without a separator, so the string never starts with
                    ' a comma.
                    If strjoin = "" Then
                        strjoin = strResult
                    Else
                        strjoin = strjoin & "," & strResult
                    End If
                    x.MoveNext()
                End While
            ElseIf ttype = 2 Then
                While Not x.EOF
                    ' Quantities get one decimal place, so 5 gives "5.0".
                    strpno1 = Format(x.Fields("qty").Value, "####0.0")
                    strResult = strpno1
                    If strjoin = "" Then
                        strjoin = strResult
                    Else
                        strjoin = strjoin & "," & strResult
                    End If
                    x.MoveNext()
                End While

            ElseIf ttype = 3 Then
                While Not x.EOF
                    ' Rates get two decimal places, so 12.5 gives "12.50". Field names are not
                    ' case-sensitive here, so "rate" matches the RATE alias.
                    strpno1 = Format(x.Fields("rate").Value, "####0.00")
                    strResult = strpno1
                    If strjoin = "" Then
                        strjoin = strResult
                    Else
                        strjoin = strjoin & "," & strResult
                    End If
                    x.MoveNext()
                End While
            ElseIf ttype = 4 Then
                While Not x.EOF
                    ' Any ttype other than 1 to 4 enters no loop and leaves strjoin empty.
                    strpno1 = x.Fields("PNO1").Value
                    strResult = strpno1
                    If strjoin = "" Then
                        strjoin = strResult
                    Else
                        strjoin = strjoin & "," & strResult
                    End If
                    x.MoveNext()
                End While
            End If

        End If
        Nk_InvSummaryAsString = strjoin
        ' Only a connection opened here from constring is closed. A Con passed in by the caller
        ' stays open.
        If constring <> "" Then MyCon.Close()


    End Function


End Class
