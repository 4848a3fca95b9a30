' Builds a loyalty reward report for the party codes in p_tprod. Each row of loyaltysetting
' becomes one sales query over the overlap of its date range with the report range, and each
' invoice that qualifies has its points and reward amount written to the scratch table temp1.
' temp1 is then grouped per invoice and bound to the grid. A per-party summary query then inserts
' a yellow party heading before each party's run of invoice rows and a bold total row after it.
' Both grid queries group and order the same temp1 rows by party name, and the row arithmetic
' relies on that shared order.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex

    Public Sub LoyaltyDetailDetail(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, ByVal invwise As Integer, ByVal Loginoperator As String)
        On Error Resume Next
        Dim myerror As clsPmsErrorLog
        myerror = New clsPmsErrorLog
        Dim printstr As String
        Dim ptr As Integer
        Dim ccnt As Long
        Dim ds As ADODB.Recordset
        Dim ds1 As ADODB.Recordset
        Dim qry As String
        Dim titlestr As String
        Dim pbarindex As Integer
        Dim lastdate As String
        Dim today As String
        Dim totalrecords As Long
        Dim totalrecords1 As Long
        Dim ii As Long
        Dim checkpoint As Long
        Dim irow As Long
        Dim PP As Object
        Dim d1 As String
        Dim d2 As String
        Dim d3 As String
        Dim d4 As String
        Dim d5 As Object
        Dim d6 As Object
        Dim d7 As Object
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        If d7 = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.text = "Loyalty Program, Loyalty Detail Summary"
        ' A Font cannot be changed in place, so a bold copy is built with the same name and size.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.label3.text = "Loyalty Program, Loyalty Detail From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        Dim pbarstr As String
        Dim datestr As String
        Dim d8 As String
        Dim d9 As String
        Dim d10 As String
        Dim d11 As String
        Dim d12 As Long
        Dim d13 As Long
        Dim d14 As Long
        Dim i As Long
        Dim d15 As Double
        Dim d16 As Double
        Dim d17 As Integer
        Dim rs As ADODB.Recordset
        Dim rs1 As ADODB.Recordset
        rs = New ADODB.Recordset
        rs1 = New ADODB.Recordset
        d15 = 0 : d17 = 0 : d16 = 0
        ' temp1 is emptied first so rows left from an earlier run are not summed into this one.
        d3 = "delete * from temp1"
        cn.Execute(d3)
        d3 = "Select * from loyaltysetting"
        rs = Nothing : rs = New ADODB.Recordset
        ' Each loyaltysetting row is one earning rule with its own date range, slab and rate. The
        ' loop below handles the rules one at a time and adds their results to temp1.
        rs.Open(d3, cn, ADODB.CursorTypeEnum.adOpenDynamic)
        Do While rs.EOF = False
            ' AbsolutePosition is 1 only on the first rule, which opens the progress display. Each
            ' later rule checks it for a cancel.
            ptr = rs.AbsolutePosition
            totalrecords1 = ptr
            d4 = "Loyalty Detail From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(totalrecords1) = 1 Then
                pbarindex = pmsSetProcess("Please Wait !!! Preparing Report.....", d4)
            Else
                ' On a cancel, the settings recordset and the connection are closed and the sub
                ' returns, so the grid keeps the zero rows set at the start.
                If pmsProcessStatus(pbarindex, "") = True Then
                    If rs.State = 1 Then rs.Close()
                    cn.Close()
                    Exit Sub
                End If
            End If
            pbarstr = "Gathering Information....."
            ' The rule dates are formatted month-first because they go inside # date literals in
            ' the query text.
            d10 = Format(CDate(rs.Fields("fdate").Value), "MM/dd/yy")
            d11 = Format(CDate(rs.Fields("tdate").Value), "MM/dd/yy")
            ' The query uses the overlap of the two ranges: the later start and the earlier end.
            ' For a report range of Jan to Mar and a rule range of 15 Feb to 30 Jun, d9 is the
            ' rule start and d2 is P_Dt2. For a rule range of Apr to Jun, d9 falls after d2, so
            ' the (d9 <= d2) test in the query returns no rows.
            If cdt1 < CDate(rs.Fields("fdate").Value) Then d9 = d10 Else d9 = P_Dt1
            If cdt2 > CDate(rs.Fields("tdate").Value) Then d2 = d11 Else d2 = P_Dt2
            ' ApplyOn is compared trimmed and upper-cased. Rules that are neither AMOUNT nor
            ' INVOICE BILL add nothing.
            If UCase(LTrim(RTrim(rs.Fields("ApplyOn").Value))) = "AMOUNT" Then
                d8 = ""
                ' An AMOUNT rule is limited to one group when gno > 0, and otherwise to one
                ' product when pno1 > 0. If both are 0, d8 stays empty and no query runs. The SQL
                ' also requires pno1 = 0 here, so a rule that sets both a group and a product
                ' returns no rows.
                If rs.Fields("gno").Value > 0 Then
                    d8 = "select sale.pcode,sale.invno,[group].groupname as pname,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & _
                    " where sale.pcode in (" & p_tprod & ") and  (" & rs.Fields("gno").Value & " <>  0" & " and " & rs.Fields("pno1").Value & " = 0  )  and " & _
                    " sale.invdate between # " & d9 & " # and # " & d2 & " # and " & _
                    "((# " & d9 & " # <= # " & d2 & " #)) and [group].gno=" & rs.Fields("gno").Value & _
                    " group by sale.pcode,sale.invno,[group].groupname order by pcode"
                Else
                    If rs.Fields("pno1").Value > 0 Then
                        d8 = "select sale.pcode,sale.invno,product.pname,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & _
                        " where sale.pcode in (" & p_tprod & ") and  (" & rs.Fields("gno").Value & " = 0  and " & rs.Fields("pno1").Value & " <> 0 ) and " & _
                        " sale.invdate between # " & d9 & " # and # " & d2 & " # and " & _
                        "       ((# " & d9 & " # <= # " & d2 & " #)) and Product.pno1=" & rs.Fields("pno1").Value & _
                        "  group by sale.pcode,sale.invno,product.pname order by pcode"
                    End If
                End If
                If d8 <> "" Then
                    rs1 = Nothing : rs1 = New ADODB.Recordset
                    rs1.Open(d8, cn, ADODB.CursorTypeEnum.adOpenDynamic)
                    d15 = 0 : d17 = 0 : d16 = 0
                    d12 = 0 : d13 = 0
                    Do While rs1.EOF = False
                        d12 = rs1.Fields("pcode").Value
                        d15 = 0 : d17 = 0 : d16 = 0
                        ' Only an invoice whose amount net of discount is strictly above slabRs
                        ' earns points. An amount equal to the slab earns nothing.
                        If Val(rs1.Fields("amt").Value) > Val(rs.Fields("slabRs").Value) Then
                            d15 = d15 + Val(rs1.Fields("Gross2").Value)
                            ' The backslash is integer division, so part-slabs are dropped. With
                            ' amt 1250, slabRs 500 and AmtPerPoint 0.5, d17 is 2 points and d16 is
                            ' 1.0. The counters were reset just above, so each row stands for one
                            ' invoice alone.
                            d17 = d17 + Val(Val(rs1.Fields("amt").Value) \ Val(rs.Fields("slabRs").Value))
                            d16 = d16 + Val(d17 * Val(rs.Fields("AmtPerPoint").Value))
                        End If
                        d13 = rs1.Fields("pcode").Value
                        If Val(rs1.Fields("amt").Value) > Val(rs.Fields("slabRs").Value) Then
                            ' Each row of temp1 holds: dlong as the party code, pdouble1 as the
                            ' gross, pdouble2 as the points, pdouble3 as the reward amount,
                            ' dstring as the invoice and dstring1 as the group or product name.
                            ' The & "" turns a Null into an empty string, and single quotes are
                            ' doubled so a name stays inside its SQL literal.
                            d3 = "insert into temp1(dlong,pdouble1,pdouble2,pdouble3,dstring,dstring1)" & "values(" & rs1.Fields("pcode").Value & "," & d15 & "," & d17 & "," & d16 & ",'" & Replace(rs1.Fields("invno").Value & "", "'", "''") & "','" & Replace(rs1.Fields("pname").Value & "", "'", "''") & "')"
                            cn.Execute(d3)
                        End If
                        rs1.MoveNext()
                    Loop
                End If
                ' rs1 is closed after each rule because the next rule opens a new query.
                If IsNothing(rs1) = False Then
                    If rs1.State = 1 Then rs1.Close()
                    rs1 = Nothing
                End If
            ElseIf UCase(LTrim(RTrim(rs.Fields("ApplyOn").Value))) = "INVOICE BILL" Then
                d8 = ""
                d8 = "select sale.pcode,sale.invno,max(product.pname) as pname,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & _
                " where sale.pcode in (" & p_tprod & ")  and " & _
                " sale.invdate between # " & d9 & " # and # " & d2 & " # and " & _
                "       ((# " & d9 & " # <= # " & d2 & " #))  group by sale.pcode,sale.invno order by pcode"
                If d8 <> "" Then
                    rs1 = Nothing : rs1 = New ADODB.Recordset
                    rs1.Open(d8, cn, ADODB.CursorTypeEnum.adOpenDynamic)
                    d15 = 0 : d17 = 0 : d16 = 0
                    d12 = 0 : d13 = 0
                    Do While rs1.EOF = False
                        d12 = rs1.Fields("pcode").Value
                        d15 = 0 : d17 = 0 : d16 = 0
                        If Val(rs1.Fields("gross2").Value) > Val(rs.Fields("slabRs").Value) Then
                            d15 = d15 + Val(rs1.Fields("Gross2").Value)
                            d17 = d17 + Val(Val(rs1.Fields("gross2").Value) \ Val(rs.Fields("slabRs").Value))
                            d16 = d16 + Val(d17 * Val(rs.Fields("AmtPerPoint").Value))
                        End If
                        d13 = rs1.Fields("pcode").Value
                        If Val(rs1.Fields("gross2").Value) > Val(rs.Fields("slabRs").Value) Then
                            d3 = "insert into temp1(dlong,pdouble1,pdouble2,pdouble3,dstring,dstring1)" & "values(" & rs1.Fields("pcode").Value & "," & d15 & "," & d17 & "," & d16 & ",'" & Replace(rs1.Fields("invno").Value & "", "'", "''") & "','" & Replace(rs1.Fields("pname").Value & "", "'", "''") & "')"
                            cn.Execute(d3)
                        End If
                        rs1.MoveNext()
                    Loop
                End If
                If IsNothing(rs1) = False Then
                    If rs1.State = 1 Then rs1.Close()
                    rs1 = Nothing
                End If
            End If
            rs.MoveNext()
        Loop
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        ' Rows from different rules with the same invoice and name are summed into one grid row.
        ' The sums are formatted as two-decimal text. Rows are ordered by party name and then
        ' CSNO, which sets where each party's block lies in the grid.
        d3 = "select temp1.dstring AS [INV NO],Format(sale.invdate,'dd/MM/yy') as [INV DATE],temp1.dstring1 AS [PRODUCT],Format(sum(pdouble1),'########0.00') as [TOTAL AMT],Format(sum(pdouble2),'########0.00') AS [REWARD POINT],Format(sum(pdouble3),'########0.00') AS [REWARD AMT],party.pname as PARTY,party.phone1 as [MOB NO],PARTY.CITY,sale.CSNO from (temp1 LEFT JOIN SALE ON temp1.dstring=sale.invno) left join party on temp1.dlong=party.pcode group by temp1.dstring,sale.invdate,temp1.dstring1,party.pname ,party.phone1,party.city,sale.CSNO order by party.pname,sale.CSNO"
        rs = Nothing : rs = New ADODB.Recordset
        rs.Open(d3, cn, ADODB.CursorTypeEnum.adOpenDynamic)
        If Not rs Is Nothing Then
            ' The grid gets one column for each of the query's ten fields, and binding the
            ' recordset fills the cells.
            myform.MSHFlexGrid1.set_Cols(rs.Fields.Count)
            myform.MSHFlexGrid1.Rows = rs.RecordCount + 2
            myform.MSHFlexGrid1.FixedCols = 0
            myform.MSHFlexGrid1.Recordset = rs
        End If
        ' An inserted top row becomes the fixed header once FixedRows is 1, which pushes the data
        ' rows down by one.
        myform.MSHFlexGrid1.AddItem("New Row", 0)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.mshflexgrid1.set_textmatrix(0, 0, "INV NO")
        myform.mshflexgrid1.set_colwidth(0, 1000)
        myform.mshflexgrid1.set_colalignment(0, 1)
        myform.mshflexgrid1.set_colalignmentfixed(0, 1)
        myform.mshflexgrid1.set_textmatrix(0, 1, "INV DATE")
        myform.mshflexgrid1.set_colwidth(1, 1200)
        myform.mshflexgrid1.set_colalignment(1, 1)
        myform.mshflexgrid1.set_colalignmentfixed(1, 1)
        ' Columns 2 to 4 carry two labels. Party heading rows put the name, mobile and city there,
        ' while total rows put amounts in columns 3 to 5.
        myform.mshflexgrid1.set_textmatrix(0, 2, "PARTY/PRODUCT")
        myform.mshflexgrid1.set_colwidth(2, 2300)
        myform.mshflexgrid1.set_colalignment(2, 1)
        myform.mshflexgrid1.set_colalignmentfixed(2, 1)
        myform.mshflexgrid1.set_textmatrix(0, 3, "MOB/TOTAL AMT")
        myform.mshflexgrid1.set_colwidth(3, 1900)
        myform.mshflexgrid1.set_colalignment(3, 7)
        myform.mshflexgrid1.set_colalignmentfixed(3, 1)
        myform.mshflexgrid1.set_textmatrix(0, 4, "CITY/REWARD PT ")
        myform.mshflexgrid1.set_colwidth(4, 1900)
        myform.mshflexgrid1.set_colalignment(4, 7)
        myform.mshflexgrid1.set_colalignmentfixed(4, 1)
        myform.mshflexgrid1.set_textmatrix(0, 5, "REWARD AMT")
        myform.mshflexgrid1.set_colwidth(5, 1500)
        myform.mshflexgrid1.set_colalignment(5, 7)
        myform.mshflexgrid1.set_colalignmentfixed(5, 1)
        myform.mshflexgrid1.set_textmatrix(0, 6, "PARTY")
        myform.mshflexgrid1.set_colwidth(6, 2000)
        myform.mshflexgrid1.set_colalignment(6, 1)
        myform.mshflexgrid1.set_colalignmentfixed(6, 1)
        myform.mshflexgrid1.set_textmatrix(0, 7, "MOB NO")
        myform.mshflexgrid1.set_colwidth(7, 1400)
        myform.mshflexgrid1.set_colalignment(7, 1)
        myform.mshflexgrid1.set_colalignmentfixed(7, 1)
        myform.mshflexgrid1.set_textmatrix(0, 8, "CITY")
        myform.mshflexgrid1.set_colwidth(8, 1500)
        myform.mshflexgrid1.set_colalignment(8, 1)
        myform.mshflexgrid1.set_colalignmentfixed(8, 1)
        myform.mshflexgrid1.set_textmatrix(0, 9, "CSNO")
        myform.mshflexgrid1.set_colwidth(9, 1500)
        myform.mshflexgrid1.set_colalignment(9, 7)
        myform.mshflexgrid1.set_colalignmentfixed(9, 1)
        ' Two blank rows are inserted, so the data starts at row 3. Row 2 takes the first party
        ' heading and row 1 stays blank.
        myform.MSHFlexGrid1.AddItem("", 1)
        myform.MSHFlexGrid1.AddItem("", 2)
        ' The inner query repeats the detail query's grouping, so pcount is the number of grid
        ' rows each party has. The outer query sums those rows per party in the same name order.
        d3 = "select Format(sum(p1),'########0.00') as [TOTAL AMT],Format(sum(p2),'########0.00') AS [REWARD POINT],Format(sum(p3),'########0.00') AS [REWARD AMT],pty as PARTY,mob as [MOB NO],cty as CITY,count(*) as pcount from (select sum(pdouble1) as p1,sum(pdouble2) as p2,sum(pdouble3) as p3,party.pname as pty,party.phone1 as mob,party.city as cty from (temp1 LEFT JOIN SALE ON temp1.dstring=sale.invno) left join party on temp1.dlong=party.pcode group by temp1.dstring,sale.invdate,temp1.dstring1,party.pname ,party.phone1,party.city,sale.CSNO) as t group by pty,mob,cty order by pty "
        rs = Nothing : rs = New ADODB.Recordset
        rs.Open(d3, cn, ADODB.CursorTypeEnum.adOpenDynamic)
        If rs.EOF = False Then
            i = 2
            myform.mshflexgrid1.ROW = i
            myform.mshflexgrid1.col = 2
            myform.mshflexgrid1.cellbackcolor = Color.Yellow
            myform.mshflexgrid1.set_textmatrix(i, 2, rs.Fields("party").Value)

            myform.mshflexgrid1.ROW = i
            myform.mshflexgrid1.col = 3
            myform.mshflexgrid1.cellbackcolor = Color.Yellow
            myform.mshflexgrid1.set_textmatrix(i, 3, rs.Fields("MOB NO").Value)

            myform.mshflexgrid1.ROW = i
            myform.mshflexgrid1.col = 4
            myform.mshflexgrid1.cellbackcolor = Color.Yellow
            myform.mshflexgrid1.set_textmatrix(i, 4, rs.Fields("CITY").Value)
        End If
        ' For example, if the first party has 3 invoice rows at rows 3 to 5, i becomes 2 + 3 + 1 =
        ' 6. The total row is inserted at 6, right after the party's last row. This holds only
        ' while each summary group matches a run of detail rows that sit together in the same
        ' order.
        Do While rs.EOF = False
            i = i + Val(rs.Fields("pcount").Value)
            i = i + 1
            myform.MSHFlexGrid1.AddItem(" ", i)

            myform.mshflexgrid1.ROW = i
            myform.mshflexgrid1.col = 2
            myform.mshflexgrid1.cellFontbold = True
            myform.mshflexgrid1.set_textmatrix(i, 2, "TOTAL:")
            myform.mshflexgrid1.ROW = i
            myform.mshflexgrid1.col = 3
            myform.mshflexgrid1.cellFontbold = True
            myform.mshflexgrid1.set_textmatrix(i, 3, rs.Fields("TOTAL AMT").Value)

            myform.mshflexgrid1.ROW = i
            myform.mshflexgrid1.col = 4
            myform.mshflexgrid1.cellFontbold = True
            myform.mshflexgrid1.set_textmatrix(i, 4, rs.Fields("REWARD POINT").Value)


            myform.mshflexgrid1.ROW = i
            myform.mshflexgrid1.col = 5
            myform.mshflexgrid1.cellFontbold = True
            myform.mshflexgrid1.set_textmatrix(i, 5, rs.Fields("REWARD AMT").Value)
            ' Inserting a blank row after the total pushes the next party's rows down by one.
            i = i + 1
            myform.MSHFlexGrid1.AddItem(" ", i)
            rs.MoveNext()
            ' The next heading is inserted at i + 1, so one blank row separates each total from
            ' the next heading. The next iteration then counts on from that heading row.
            If rs.EOF = False Then
                i = i + 1
                myform.MSHFlexGrid1.AddItem(" ", i)
                myform.mshflexgrid1.ROW = i
                myform.mshflexgrid1.col = 2
                myform.mshflexgrid1.cellbackcolor = Color.Yellow
                myform.mshflexgrid1.set_textmatrix(i, 2, rs.Fields("party").Value)

                myform.mshflexgrid1.ROW = i
                myform.mshflexgrid1.col = 3
                myform.mshflexgrid1.cellbackcolor = Color.Yellow
                myform.mshflexgrid1.set_textmatrix(i, 3, rs.Fields("MOB NO").Value)

                myform.mshflexgrid1.ROW = i
                myform.mshflexgrid1.col = 4
                myform.mshflexgrid1.cellbackcolor = Color.Yellow
                myform.mshflexgrid1.set_textmatrix(i, 4, rs.Fields("CITY").Value)
            End If
        Loop
        ' The last four columns are dropped (PARTY, MOB NO, CITY and CSNO), because the party
        ' details now appear in the heading rows. Columns 0 to 5 remain.
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols - 4)
        pmsCloseProcess(pbarindex)
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        cn.Close()
        rs = Nothing : rs1 = Nothing
        GC.Collect()
    End Sub

End Class
