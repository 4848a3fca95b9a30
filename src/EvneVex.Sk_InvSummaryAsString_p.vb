' Builds a one-line summary of a document's items by reading product names and quantities for a
' given invoice or serial number from one of four detail tables, chosen by a table keyword. The
' caller passes either a connection string, which opens a connection that this function closes at
' the end, or an existing connection, which is used as is and left open. Rows are joined as
' name-qty pairs separated by commas, and an empty string comes back when no rows match.
Imports ADODB
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Drawing.Printing
Imports Microsoft.Win32


Partial Public Class EvneVex

    Function Sk_InvSummaryAsString_p(ByVal P_Inv As String, ByVal P_Tbl As String, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object
        ' Any runtime error moves on to the next statement, so the caller gets whatever text was
        ' built before the failure.
        On Error Resume Next
        Dim LogObject As New clsPmsErrorLog
        Dim loca_Rs As New ADODB.Recordset
        Dim Loca_Count As String
        Dim LocaProdID, LocaQty As String
        Dim LocaString As String
        Dim LocaItem As String
        Dim loca_Cn As New ADODB.Connection
        ' Single quotes are doubled so the value stays inside the quoted literal in each query
        ' below.
        Dim LocaInv As String = Replace(P_Inv, "'", "''")

        If constring <> "" Then
            loca_Cn.Open(constring)
        Else
            loca_Cn = Con
        End If

        LocaString = ""

        ' The keyword match ignores case. Sale and transfer-out filter their detail table on
        ' Invno, while purchase and transfer-in join their header table, filter on Sno and read
        ' qtybilled.
        If UCase(P_Tbl) = "SALE" Then

            loca_Rs = Nothing
            loca_Rs = New ADODB.Recordset
            ' A static cursor is requested so that RecordCount reports the real number of rows.
            loca_Rs.Open("Select Product.Pname As Product , Saledetail.Quantity As Qty From Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1 Where Saledetail.Invno = '" & LocaInv & "'", loca_Cn, CursorTypeEnum.adOpenStatic)
            Loca_Count = loca_Rs.RecordCount

        ElseIf UCase(P_Tbl) = "TRANSFEROUT" Then
            loca_Rs = Nothing
            loca_Rs = New ADODB.Recordset

            loca_Rs.Open("Select Product.Pname As Product ,Transferoutdetail.Quantity As Qty From Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1 Where Transferoutdetail.Invno = '" & LocaInv & "'", loca_Cn, CursorTypeEnum.adOpenStatic)
            Loca_Count = loca_Rs.RecordCount

        ElseIf UCase(P_Tbl) = "PURCHASE" Then
            loca_Rs = Nothing
            loca_Rs = New ADODB.Recordset

            loca_Rs.Open("Select Product.Pname As Product ,Purchasedetail.qtybilled As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Purchase.sno = '" & LocaInv & "'", loca_Cn, CursorTypeEnum.adOpenStatic)

            Loca_Count = loca_Rs.RecordCount

        ElseIf UCase(P_Tbl) = "TRANSFERIN" Then
            loca_Rs = Nothing
            loca_Rs = New ADODB.Recordset
            loca_Rs.Open("Select Product.Pname As Product ,Transferindetail.qtybilled As Qty From Transferin INNER JOIN (Transferindetail INNER JOIN Product On Transferindetail.Pno1 = Product.Pno1) On Transferin.Sno = Transferindetail.Sno Where Transferin.sno = '" & LocaInv & "'", loca_Cn, CursorTypeEnum.adOpenStatic)

            Loca_Count = loca_Rs.RecordCount
        End If

        If Loca_Count > 0 Then
            Do While Not loca_Rs.EOF
                LocaProdID = loca_Rs.Fields("Product").Value
                LocaQty = loca_Rs.Fields("Qty").Value
                ' For example, rows Soap/2 and Rice/5 give "Soap-2,Rice-5", with a comma added
                ' only before the second and later items.
                LocaItem = LocaProdID & "-" & LocaQty

                If LocaString = "" Then
                    LocaString = LocaItem
                Else
                    LocaString = LocaString & "," & LocaItem
                End If
                loca_Rs.MoveNext()
            Loop
        End If

        If Not IsNothing(loca_Rs) Then
            ' State 1 is adStateOpen, so only a recordset that actually opened is closed.
            If loca_Rs.State = 1 Then
                loca_Rs.Close()
            End If
            loca_Rs = Nothing
        End If

        Sk_InvSummaryAsString_p = LocaString

        ' Only a connection opened from constring is closed here; a borrowed Con stays open for
        ' the caller.
        If constring <> "" Then
            loca_Cn.Close()
        End If
    End Function

End Class
