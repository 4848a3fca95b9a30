' Builds a summary string for one invoice number by querying either sale or transfer-out detail
' rows, joined to products, over a connection it opens and closes itself. With ptype 1 it turns
' each product's grouped quantity and case size into a "-"-separated pair via RG_CaseConv and sums
' both parts into one "first-second" total. With ptype 2 it returns the product names joined by
' commas.
Option Strict Off
Option Explicit On

Partial Public Class EvneVex

    Public Function RG_SaleRExtraInfo(ByVal ptype As Integer, ByVal invno As String, ByVal constring As String, ByVal QueryType As Integer)
        'ptype=1 for detail
        '     =2 for extrainfo 
        On Error Resume Next
        Dim errs As New clsPmsErrorLog
        Dim rs As ADODB.Recordset
        Dim sql As String
        Dim cnts As Integer, sp() As String
        Dim fqty As Integer
        Dim pcase As Double
        Dim prows As Double
        Dim cn As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim qry As String
        Dim fstring, cstring, caseno, qstring As String
        cn.Open(constring)
        pcase = 0
        prows = 0
        rs = New ADODB.Recordset
        qry = ""
        sql = ""
        ' QueryType 1 reads sale detail rows and QueryType 2 reads transfer-out detail rows. ptype
        ' 1 groups quantity by product name and case size, while ptype 2 lists names row by row.
        If QueryType = 1 Then
            If ptype = 1 Then
                sql = "select product.pname,product.noofcase,sum(saledetail.quantity) as qty from saledetail left join product on saledetail.pno1=product.pno1 where saledetail.invno=? group by product.pname,product.noofcase"
            ElseIf ptype = 2 Then
                sql = "select product.pname from saledetail left join product on saledetail.pno1=product.pno1 where saledetail.invno=?"
            End If
        End If

        If QueryType = 2 Then
            If ptype = 1 Then
                sql = "select product.pname,product.noofcase,sum(transferoutdetail.quantity) as qty from transferoutdetail left join product on transferoutdetail.pno1=product.pno1 where transferoutdetail.invno=? group by product.pname,product.noofcase"
            ElseIf ptype = 2 Then
                sql = "select product.pname from transferoutdetail left join product on transferoutdetail.pno1=product.pno1 where transferoutdetail.invno=?"
            End If
        End If

        cmd.ActiveConnection = cn
        cmd.CommandText = sql
        ' The parameter size is kept at least 1 for an empty invno, and Nothing is sent as "".
        cmd.Parameters.Append(cmd.CreateParameter("invno", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(invno)), If(invno, "")))
        ' A static cursor makes RecordCount report the row count, which sizes sp below.
        rs.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        ' Under On Error Resume Next a failed open only shows up here, so the connection is closed
        ' before the error is rethrown with error handling switched off.
        If Err.Number <> 0 Then
            Dim dbError As Exception = Err.GetException()
            If cn.State = 1 Then
                cn.Close()
            End If
            On Error GoTo 0
            Throw dbError
        End If
        cnts = 0
        cnts = rs.RecordCount
        ' This gives cnts+1 slots but fills only cnts, so the summing loop stops at UBound - 1.
        ReDim sp(cnts)
        fqty = 0
        Do While (Not rs.EOF)
            If ptype = 1 Then
                fstring = RG_CaseConv(Val(rs.Fields("noofcase").Value), Val(rs.Fields("qty").Value), 0)
                sp(fqty) = fstring
                fqty = fqty + 1
            Else
                If ptype = 2 Then
                    If qry = "" Then
                        qry = rs.Fields("pname").Value
                    Else
                        qry = qry & "," & rs.Fields("pname").Value
                    End If
                End If
            End If
            rs.MoveNext()
        Loop
        Dim aa() As String
        ' For example, entries "2-3" and "0-5" give pcase 2 and prows 8, so the result is "2-8".
        ' Entries without "-" are skipped.
        For fqty = 0 To UBound(sp) - 1
            aa = Split(sp(fqty), "-")
            If aa(0) <> 0 Then
                If UBound(aa) <> 0 Then
                    pcase = pcase + Val(aa(0))
                    prows = prows + Val(aa(1))
                End If
            Else
                If UBound(aa) <> 0 Then
                    If aa(1) <> 0 Then
                        prows = prows + Val(aa(1))
                    End If
                End If
            End If
        Next
        ' With no rows, ptype 1 returns "0-0" and ptype 2 returns "".
        If ptype = 1 Then
            qry = pcase & "-" & prows
        End If
        If cn.State = 1 Then
            cn.Close()
        End If
        Return qry
    End Function

End Class
