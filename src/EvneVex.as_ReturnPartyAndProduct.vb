' Builds and runs SQL over the credit, sale and transferout tables to find the parties and
' products linked to salespeople. The three-character selector sr picks the tables: each letter
' position switches one source on (C for credit, S for sale, T for transferout), '#' switches it
' off, and both "CST" and "###" take all three. The two _050411 functions only return SQL text
' ordered by pname for a caller to run. The two ForSM functions open an ADO connection from
' constring, run their query for one salesperson and date range, and return the matching codes as
' a comma-separated string.
Imports System.Windows.Forms
Imports MSHierarchicalFlexGridLib
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports ADODB

Partial Public Class EvneVex


    ''' <summary>
    ''' sm is pasted into an IN list, so it must already be a comma-separated list of salesperson
    ''' numbers; for example "3,7" gives IN (3,7).
    ''' </summary>
    Private Function as_ReturnParty_050411(ByVal sm As Object, ByVal sr As String) As String
        On Error Resume Next
        Dim fLog As New clsPmsErrorLog
        ' The LEFT OUTER JOIN keeps a pcode that has no party row, returning it with a null pname.
        Dim P_Q1 As String = " SELECT DISTINCT party.pname, party.pcode FROM (credit LEFT OUTER JOIN party ON credit.pcode = party.pcode) WHERE     (credit.salespersonno IN (" & sm & "))"
        Dim P_Q2 As String = " SELECT DISTINCT party.pname, party.pcode FROM (sale LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE     (sale.salespersonno IN (" & sm & "))"
        Dim P_Q3 As String = " SELECT DISTINCT party.pname, party.pcode FROM (transferout LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE     (transferout.salespersonno IN (" & sm & "))"
        Dim s1 As String = ""
        ' Worked example: sr = "C#T" matches neither full case, falls to the inner chain and
        ' yields P_Q1 union P_Q3. Any sr outside the eight listed values leaves s1 empty, so the
        ' wrapper below encloses an empty subquery.
        If sr = "CST" Or sr = "###" Then
            s1 = P_Q1 & " union " & P_Q2 & " union " & P_Q3
        Else
            If sr = "C##" Then
                s1 = P_Q1
            ElseIf sr = "#S#" Then
                s1 = P_Q2
            ElseIf sr = "##T" Then
                s1 = P_Q3
            ElseIf sr = "CS#" Then
                s1 = P_Q1 & " union " & P_Q2
            ElseIf sr = "C#T" Then
                s1 = P_Q1 & " union " & P_Q3
            ElseIf sr = "#ST" Then
                s1 = P_Q2 & " union " & P_Q3
            End If
        End If
        Dim s2 As String = ""
        ' The outer SELECT names the derived table q1 and applies one ORDER BY to the whole union,
        ' since the union members themselves are not sorted.
        s2 = "Select distinct pname, pcode from (" & s1 & ") as q1 order by pname"

        Return s2
    End Function
    ''' <summary>
    ''' Unlike the list builders, sm here is a single salesperson number compared with =, while
    ''' Party is a comma-separated list of pcodes. p_Dt1 and p_Dt2 are inserted between # signs as
    ''' date literals, and both ends of the range are inclusive.
    ''' </summary>
    Private Function as_ReturnPartyForSM_060411(ByVal constring As String, ByVal Party As String, ByVal sm As Integer, ByVal sr As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String) As String
        On Error Resume Next
        Dim fLog As New clsPmsErrorLog
        Dim cn As New Connection
        Dim Sql07, Sql08, Sql09 As String
        cn.Open(constring)
        Dim rsTemp As New Recordset
        ' Each source filters on its own date column: invdate for sale and transferout, creditdate
        ' for credit.
        Sql08 = "SELECT DISTINCT pcode From sale Where (salespersonno = " & sm & ") And (invdate >= #" & p_Dt1 & "#) And (invdate <= #" & p_Dt2 & "#) and pcode in (" & Party & ")"
        Sql07 = "SELECT DISTINCT pcode From credit Where (salespersonno = " & sm & ") And (creditdate >= #" & p_Dt1 & "#) And (creditdate <= #" & p_Dt2 & "#) and pcode in (" & Party & ")"
        Sql09 = "SELECT DISTINCT pcode From transferout Where (salespersonno = " & sm & ") And (invdate >= #" & p_Dt1 & "#) And (invdate <= #" & p_Dt2 & "#) and pcode in (" & Party & ")"
        Dim s2 As String = ""
        If sr = "CST" Or sr = "###" Then
            s2 = Sql07 & " union " & Sql08 & " union " & Sql09
        Else
            If sr = "C##" Then
                s2 = Sql07
            ElseIf sr = "#S#" Then
                s2 = Sql08
            ElseIf sr = "##T" Then
                s2 = Sql09
            ElseIf sr = "CS#" Then
                s2 = Sql07 & " union " & Sql08
            ElseIf sr = "C#T" Then
                s2 = Sql07 & " union " & Sql09
            ElseIf sr = "#ST" Then
                s2 = Sql08 & " union " & Sql09
            End If
        End If
        Dim s1 As String = ""
        s1 = "Select distinct pcode from (" & s2 & ") as q1 "
        rsTemp = Nothing
        rsTemp = New Recordset
        ' A static cursor is requested so RecordCount reports the real row count before the loop
        ' starts.
        rsTemp.Open(s1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim ParTemp As String = ""
        If rsTemp.RecordCount > 0 Then
            Do While Not rsTemp.EOF
                ' Codes are joined with commas and no leading separator; rows 12 and 40 give
                ' "12,40", and no rows give an empty string.
                If ParTemp = "" Then
                    ParTemp = rsTemp.Fields("pcode").Value
                Else
                    ParTemp = ParTemp & "," & rsTemp.Fields("pcode").Value
                End If
                rsTemp.MoveNext()
            Loop
        End If
        ' State 1 is adStateOpen, so the connection is closed only when it actually opened.
        If cn.State = 1 Then
            cn.Close()
        End If
        Return ParTemp
    End Function
    ''' <summary>
    ''' Same flow as the party version, but it returns pno1 product numbers taken from the detail
    ''' tables, with Prd as the comma-separated product filter.
    ''' </summary>
    Private Function as_ReturnProductForSM_060411(ByVal constring As String, ByVal Prd As String, ByVal sm As Integer, ByVal sr As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String) As String
        On Error Resume Next
        Dim fLog As New clsPmsErrorLog
        Dim cn As New Connection
        Dim Sql07, Sql08, sql09 As String
        cn.Open(constring)
        Dim rsTemp As New Recordset
        ' Sale rows are linked to salesreturndetail by matching sale.invno to the detail's
        ' creditno column, and transferout is linked to toutreturndetail the same way.
        Sql08 = "SELECT DISTINCT salesreturndetail.pno1 FROM (sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) WHERE (sale.salespersonno = " & sm & ") AND (salesreturndetail.pno1 IN (" & Prd & ")) and sale.invdate >= #" & p_Dt1 & "# and sale.invdate <= #" & p_Dt2 & "#"
        Sql07 = "SELECT DISTINCT creditdetail.pno1 FROM (credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) WHERE (credit.salespersonno = " & sm & ") AND (creditdetail.pno1 IN (" & Prd & ")) and credit.creditdate >= #" & p_Dt1 & "# and credit.creditdate <= #" & p_Dt2 & "#"
        sql09 = "SELECT DISTINCT toutreturndetail.pno1 FROM (transferout INNER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) WHERE (transferout.salespersonno = " & sm & ") AND (toutreturndetail.pno1 IN (" & Prd & ")) and transferout.invdate >= #" & p_Dt1 & "# and transferout.invdate <= #" & p_Dt2 & "#"
        Dim s2 As String = ""
        If sr = "CST" Or sr = "###" Then
            s2 = Sql07 & " union " & Sql08 & " union " & sql09
        Else
            If sr = "C##" Then
                s2 = Sql07
            ElseIf sr = "#S#" Then
                s2 = Sql08
            ElseIf sr = "##T" Then
                s2 = sql09
            ElseIf sr = "CS#" Then
                s2 = Sql07 & " union " & Sql08
            ElseIf sr = "C#T" Then
                s2 = Sql07 & " union " & sql09
            ElseIf sr = "#ST" Then
                s2 = Sql08 & " union " & sql09
            End If
        End If
        Dim s1 As String = ""
        ' The union already removes duplicates within s2; the wrapper returns a single pno1 column
        ' for the loop to read by name.
        s1 = "Select distinct pno1 from (" & s2 & ") as q1 "
        rsTemp = Nothing
        rsTemp = New Recordset
        rsTemp.Open(s1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim ProdTemp As String = ""
        If rsTemp.RecordCount > 0 Then
            Do While Not rsTemp.EOF
                If ProdTemp = "" Then
                    ProdTemp = rsTemp.Fields("pno1").Value
                Else
                    ProdTemp = ProdTemp & "," & rsTemp.Fields("pno1").Value
                End If
                rsTemp.MoveNext()
            Loop
        End If
        If cn.State = 1 Then
            cn.Close()
        End If
        Return ProdTemp
    End Function
    ''' <summary>
    ''' Returns SQL text rather than rows; the connection opened here is closed again without
    ''' running a query.
    ''' </summary>
    Private Function as_ReturnProduct_050411(ByVal constring As String, ByVal sm As String, ByVal sr As String) As String
        On Error Resume Next
        Dim fLog As New clsPmsErrorLog
        Dim cn As New Connection
        cn.Open(constring)
        ' The LEFT OUTER JOIN to product keeps detail rows whose pno1 has no product row, giving
        ' them a null pname.
        Dim P_Q1 As String = " SELECT DISTINCT product.pname, product.pno1 FROM  (" & _
        "(credit INNER JOIN  creditdetail ON credit.creditno= creditdetail.creditno) LEFT OUTER JOIN " & _
        "product ON creditdetail.pno1 = product.pno1) WHERE (credit.salespersonno IN (" & _
        sm & "))"
        Dim P_Q2 As String = " SELECT DISTINCT product.pname, product.pno1 FROM  (" & _
        "(sale INNER JOIN  salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT OUTER JOIN " & _
        "product ON salesreturndetail.pno1 = product.pno1) WHERE (sale.salespersonno IN (" & _
        sm & "))"
        Dim P_Q3 As String = " SELECT DISTINCT product.pname, product.pno1 FROM  (" & _
        "(transferout INNER JOIN  toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT OUTER JOIN " & _
        "product ON toutreturndetail.pno1 = product.pno1) WHERE (transferout.salespersonno IN (" & _
        sm & "))"
        Dim s2 As String = ""
        If sr = "CST" Or sr = "###" Then
            s2 = P_Q1 & " union " & P_Q2 & " union " & P_Q3
        Else
            If sr = "C##" Then
                s2 = P_Q1
            ElseIf sr = "#S#" Then
                s2 = P_Q2
            ElseIf sr = "##T" Then
                s2 = P_Q3
            ElseIf sr = "CS#" Then
                s2 = P_Q1 & " union " & P_Q2
            ElseIf sr = "C#T" Then
                s2 = P_Q1 & " union " & P_Q3
            ElseIf sr = "#ST" Then
                s2 = P_Q2 & " union " & P_Q3
            End If
        End If
        Dim s3 As String = ""
        ' Sorting the wrapped union by pname gives the caller a name-ordered list of distinct
        ' product name and number pairs.
        s3 = "Select distinct pname, pno1 from (" & s2 & ") as q1 order by pname"

        If cn.State = 1 Then
            cn.Close()
        End If
        Return s3
    End Function

End Class
