' Builds a per-invoice loyalty reward report in the form's MSHFlexGrid1 for the parties listed in
' p_tprod and the P_Dt1..P_Dt2 range. temp1 is emptied first. Each row of loyaltysetting then
' drives a sales query: by product group or by single product when ApplyOn is AMOUNT, and by whole
' invoice when it is INVOICE BILL. Every result row whose amount is above the setting's slabRs
' goes into temp1 with its gross amount, points and reward. A grouped query over temp1, sale and
' party is bound to the grid, and a second query that totals per party is used to insert yellow
' party header rows and bold TOTAL rows between the bound rows. Both report queries sort by party
' name, so the per-party row counts line up with the bound detail rows.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Drawing.Printing
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports System.Drawing
Imports ADODB
Imports FieldInfo = System.Reflection.FieldInfo
Imports System.Windows.Forms
Partial Public Class EvneVex
    Public Sub LoyaltyDetailDetail_Original(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, ByVal invwise As Integer, ByVal Loginoperator As String)
        On Error Resume Next
        Dim TmpSQLStmt As String, P_Db1 As Connection
        P_Db1 = New Connection
        P_Db1.Open(constring)
        myform.text = "Loyalty Program, Loyalty Detail"
        ' The caption is built from the Date parameters cdt1 and cdt2, while the SQL below filters
        ' on the string parameters P_Dt1 and P_Dt2, so the two pairs are used independently.
        myform.label3.text = "Loyalty Program, Loyalty Detail From - " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        Dim ptable, fdaten1, fdaten2, tdaten1, tdaten2 As String, tmydata As ADODB.Recordset, inv As ADODB.Recordset, tpinvno As String, rcd As Long, i, l As Long, pqts As Double, c1, c2 As Long, j As Integer, totpts As Double, totAmt As Double, totPcs As Integer, P_realdate1 As String
        tmydata = New ADODB.Recordset : inv = New ADODB.Recordset
        totAmt = 0 : totPcs = 0 : totpts = 0

        ' temp1 is a scratch table that LoyaltyDetailSummary clears and refills the same way, so
        ' clearing it here keeps rows from an earlier run out of these sums.
        TmpSQLStmt = "delete * from temp1"
        P_Db1.Execute(TmpSQLStmt)
        TmpSQLStmt = "Select * from loyaltysetting"
        tmydata = Nothing
        tmydata = New ADODB.Recordset
        tmydata.Open(TmpSQLStmt, P_Db1, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        While tmydata.EOF = False
            ' The setting's validity window is formatted as MM/dd/yy text so it can sit between #
            ' delimiters in Jet-style date literals. Each sales query must fall inside both this
            ' window and P_Dt1..P_Dt2.
            fdaten1 = Format(CDate(tmydata.Fields("fdate").Value), "MM/dd/yy") : fdaten2 = Format(CDate(tmydata.Fields("tdate").Value), "MM/dd/yy")

            If P_Dt1 < fdaten1 Then
                P_realdate1 = fdaten1
            Else
                P_realdate1 = P_Dt1
            End If
            ' ApplyOn is trimmed and upper-cased, so spacing and case in the setting do not
            ' matter. Any other value adds nothing to temp1.
            If UCase(LTrim(RTrim(tmydata.Fields("ApplyOn").Value))) = "AMOUNT" Then
                ptable = ""
                ' A setting targets a product group when gno > 0 and a single product when pno1 >
                ' 0, and gno is checked first. If neither is positive, ptable stays empty and the
                ' setting is skipped. The literal gno/pno1 test inside the WHERE clause repeats
                ' the same choice in SQL.
                If tmydata.Fields("gno").Value > 0 Then
                    ' Groups by party, invoice and group name, so each row is one party's spend on
                    ' that group within one invoice. amt (amount less discount) is tested against
                    ' the slab, while gross2 (net amount) is the figure reported.
                    ptable = "select sale.pcode,sale.invno,[group].groupname as pname,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & _
                    " where sale.pcode in (" & p_tprod & ") and  (" & tmydata.Fields("gno").Value & " <>  0 and " & tmydata.Fields("pno1").Value & " = 0  )  and  sale.invdate between # " & P_Dt1 & " # and # " & P_Dt2 & " # and " & _
                    "(sale.invdate between # " & fdaten1 & " # and # " & fdaten2 & " #) and [group].gno=" & tmydata.Fields("gno").Value & " group by sale.pcode,sale.invno,[group].groupname order by pcode"
                Else
                    If tmydata.Fields("pno1").Value > 0 Then
                        ' Single-product rule: same shape as the group query, but it filters on
                        ' product.pno1 and labels the row with the product name.
                        ptable = "select sale.pcode,sale.invno,product.pname,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & _
                              " where sale.pcode in (" & p_tprod & ") and  (" & tmydata.Fields("gno").Value & " = 0  and " & tmydata.Fields("pno1").Value & " <> 0 ) and  sale.invdate between # " & P_Dt1 & " # and # " & P_Dt2 & " # and " & _
                              "       (sale.invdate between # " & fdaten1 & " # and # " & fdaten2 & " #) and Product.pno1=" & tmydata.Fields("pno1").Value & "  group by sale.pcode,sale.invno,product.pname order by pcode"
                    End If
                End If

                If ptable <> "" Then
                    inv = Nothing
                    inv = New ADODB.Recordset
                    inv.Open(ptable, P_Db1, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
                    totAmt = 0 : totPcs = 0 : totpts = 0
                    c1 = 0 : c2 = 0
                    While inv.EOF = False
                        ' The accumulators are zeroed for every row, so the += below act as plain
                        ' assignments and each temp1 row carries only that row's figures.
                        c1 = inv.Fields("pcode").Value : totAmt = 0 : totPcs = 0 : totpts = 0
                        ' Only rows strictly above slabRs earn points. Example: amt 2550, slabRs
                        ' 500 and AmtPerPoint 2 give 2550 \ 500 = 5 points and 5 * 2 = 10 reward.
                        ' An amt of exactly 500 earns nothing and writes no row.
                        If Val(inv.Fields("amt").Value) > Val(tmydata.Fields("slabRs").Value) Then
                            totAmt += Val(inv.Fields("Gross2").Value)
                            totPcs += Val(Val(inv.Fields("amt").Value) \ Val(tmydata.Fields("slabRs").Value))
                            totpts += Val(totPcs * Val(tmydata.Fields("AmtPerPoint").Value))
                        End If

                        c2 = inv.Fields("pcode").Value
                        If Val(inv.Fields("amt").Value) > Val(tmydata.Fields("slabRs").Value) Then
                            ' temp1 columns are used as follows: dlong holds the party code,
                            ' pdouble1 the gross amount, pdouble2 the points, pdouble3 the reward,
                            ' dstring the invoice number and dstring1 the product or group name.
                            ' Single quotes in the text values are doubled so they stay inside the
                            ' SQL literals.
                            TmpSQLStmt = "insert into temp1(dlong,pdouble1,pdouble2,pdouble3,dstring,dstring1)values(" & inv.Fields("pcode").Value & "," & totAmt & "," & totPcs & "," & totpts & ",'" & Replace(inv.Fields("invno").Value & "", "'", "''") & "','" & Replace(inv.Fields("pname").Value & "", "'", "''") & "')"
                            P_Db1.Execute(TmpSQLStmt)
                        End If

                        inv.MoveNext()
                    End While
                End If

            ElseIf UCase(LTrim(RTrim(tmydata.Fields("ApplyOn").Value))) = "INVOICE BILL" Then
                ptable = ""
                ' Whole-invoice rule: there is no group or product filter, so each invoice of the
                ' listed parties inside both windows is totalled by net amount. max(product.pname)
                ' picks one product name to label the row.
                ptable = "select sale.pcode,sale.invno,max(product.pname) as pname,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & _
                        " where sale.pcode in (" & p_tprod & ")  and  sale.invdate between # " & P_Dt1 & " # and # " & P_Dt2 & " # and " & _
                        "       (sale.invdate between # " & fdaten1 & " # and # " & fdaten2 & " #) " & _
                        " group by sale.pcode,sale.invno order by pcode"
                If ptable <> "" Then
                    inv = Nothing
                    inv = New ADODB.Recordset
                    inv.Open(ptable, P_Db1, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
                    totAmt = 0 : totPcs = 0 : totpts = 0
                    c1 = 0 : c2 = 0
                    While inv.EOF = False
                        c1 = inv.Fields("pcode").Value : totAmt = 0 : totPcs = 0 : totpts = 0
                        ' Same slab arithmetic as the AMOUNT branch, but tested against the
                        ' invoice's net total gross2, so the threshold, the points and the
                        ' reported amount all come from one figure.
                        If Val(inv.Fields("gross2").Value) > Val(tmydata.Fields("slabRs").Value) Then
                            totAmt += Val(inv.Fields("Gross2").Value)
                            totPcs += Val(Val(inv.Fields("gross2").Value) \ Val(tmydata.Fields("slabRs").Value))
                            totpts += Val(totPcs * Val(tmydata.Fields("AmtPerPoint").Value))
                        End If

                        c2 = inv.Fields("pcode").Value
                        If Val(inv.Fields("gross2").Value) > Val(tmydata.Fields("slabRs").Value) Then
                            TmpSQLStmt = "insert into temp1(dlong,pdouble1,pdouble2,pdouble3,dstring,dstring1)values(" & inv.Fields("pcode").Value & "," & totAmt & "," & totPcs & "," & totpts & ",'" & Replace(inv.Fields("invno").Value & "", "'", "''") & "','" & Replace(inv.Fields("pname").Value & "", "'", "''") & "')"
                            P_Db1.Execute(TmpSQLStmt)
                        End If

                        inv.MoveNext()
                    End While
                End If
            End If
            ' Each setting adds its own rows, so an invoice matching several settings can appear
            ' more than once in temp1. Rows that share invoice, name and party are summed by the
            ' grouped query below.
            tmydata.MoveNext()
        End While
        ' Collapses temp1 to one row per invoice, product/group name, party and CSNO, summing the
        ' three figures and formatting them to two decimals. Its ten columns, in order, are what
        ' the header code below labels and what the final four-column trim drops from. Ordering by
        ' party name keeps each party's rows together.
        TmpSQLStmt = "select temp1.dstring AS [INV NO],Format(sale.invdate,'dd/MM/yy') as [INV DATE],temp1.dstring1 AS [PRODUCT],Format(sum(pdouble1),'########0.00') as [TOTAL AMT],Format(sum(pdouble2),'########0.00') AS [REWARD POINT],Format(sum(pdouble3),'########0.00') AS [REWARD AMT],party.pname as PARTY,party.phone1 as [MOB NO],PARTY.CITY,sale.CSNO from (temp1 LEFT JOIN SALE ON temp1.dstring=sale.invno) left join party on temp1.dlong=party.pcode group by temp1.dstring,sale.invdate,temp1.dstring1,party.pname ,party.phone1,party.city,sale.CSNO order by party.pname,sale.CSNO"
        tmydata = Nothing
        tmydata = New ADODB.Recordset
        tmydata.Open(TmpSQLStmt, P_Db1, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        If tmydata Is Nothing = False Then
            myform.MSHFlexGrid1.set_Cols(tmydata.Fields.Count)
            myform.MSHFlexGrid1.Rows = tmydata.RecordCount + 2 : myform.MSHFlexGrid1.FixedCols = 0
            myform.MSHFlexGrid1.Recordset = tmydata
        End If
        ' Inserting a row at index 0 and then fixing one row makes the new row the header and
        ' pushes all bound data down by one.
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

        ' Columns 2 to 4 serve two purposes: on detail rows they hold product, total amount and
        ' reward points, and on the yellow party rows they hold party name, mobile and city, hence
        ' the combined captions.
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

        ' Two blank rows are inserted under the header. Row 2 becomes the first party's header
        ' row, and the loop below treats row 3 onward as that party's detail rows.
        myform.show() : myform.MSHFlexGrid1.AddItem("", 1)
        myform.MSHFlexGrid1.AddItem("", 2)

        ' The inner query groups temp1 exactly as the detail query does, so count(*) per party
        ' (pcount) equals that party's number of detail rows in the grid. The outer query totals
        ' per party, sorted by name to match the detail order.
        TmpSQLStmt = "select Format(sum(p1),'########0.00') as [TOTAL AMT],Format(sum(p2),'########0.00') AS [REWARD POINT],Format(sum(p3),'########0.00') AS [REWARD AMT],pty as PARTY,mob as [MOB NO],cty as CITY,count(*) as pcount from (select sum(pdouble1) as p1,sum(pdouble2) as p2,sum(pdouble3) as p3,party.pname as pty,party.phone1 as mob,party.city as cty from (temp1 LEFT JOIN SALE ON temp1.dstring=sale.invno) left join party on temp1.dlong=party.pcode group by temp1.dstring,sale.invdate,temp1.dstring1,party.pname ,party.phone1,party.city,sale.CSNO) as t group by pty,mob,cty order by pty "
        tmydata = Nothing
        tmydata = New ADODB.Recordset
        tmydata.Open(TmpSQLStmt, P_Db1, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        If tmydata.EOF = False Then
            rcd = 2
            myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 2
            myform.mshflexgrid1.cellbackcolor = Color.Yellow
            myform.mshflexgrid1.set_textmatrix(rcd, 2, tmydata.Fields("party").Value)
            myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 3
            myform.mshflexgrid1.cellbackcolor = Color.Yellow
            myform.mshflexgrid1.set_textmatrix(rcd, 3, tmydata.Fields("MOB NO").Value)
            myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 4
            myform.mshflexgrid1.cellbackcolor = Color.Yellow
            myform.mshflexgrid1.set_textmatrix(rcd, 4, tmydata.Fields("CITY").Value)
        End If
        While tmydata.EOF = False
            ' Moves rcd past this party's detail rows and inserts the bold totals row there.
            ' Example: a header at row 2 with pcount 3 puts the details at rows 3 to 5, TOTAL at
            ' 6, a spacer at 7 and the next party's header at 8.
            rcd = rcd + Val(tmydata.Fields("pcount").Value) : rcd = rcd + 1
            myform.MSHFlexGrid1.AddItem(" ", rcd)
            myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 2
            myform.mshflexgrid1.cellFontbold = True
            myform.mshflexgrid1.set_textmatrix(rcd, 2, "TOTAL:")
            myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 3
            myform.mshflexgrid1.cellFontbold = True
            myform.mshflexgrid1.set_textmatrix(rcd, 3, tmydata.Fields("TOTAL AMT").Value)
            myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 4
            myform.mshflexgrid1.cellFontbold = True
            myform.mshflexgrid1.set_textmatrix(rcd, 4, tmydata.Fields("REWARD POINT").Value)
            myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 5
            myform.mshflexgrid1.cellFontbold = True
            myform.mshflexgrid1.set_textmatrix(rcd, 5, tmydata.Fields("REWARD AMT").Value)

            rcd = rcd + 1
            myform.MSHFlexGrid1.AddItem(" ", rcd)

            tmydata.MoveNext()
            ' A new yellow header row is inserted only when another party follows, so the grid
            ' ends with the last TOTAL row and a blank spacer.
            If tmydata.EOF = False Then
                rcd = rcd + 1
                myform.MSHFlexGrid1.AddItem(" ", rcd)
                myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 2
                myform.mshflexgrid1.cellbackcolor = Color.Yellow
                myform.mshflexgrid1.set_textmatrix(rcd, 2, tmydata.Fields("party").Value)
                myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 3
                myform.mshflexgrid1.cellbackcolor = Color.Yellow
                myform.mshflexgrid1.set_textmatrix(rcd, 3, tmydata.Fields("MOB NO").Value)
                myform.mshflexgrid1.ROW = rcd : myform.mshflexgrid1.col = 4
                myform.mshflexgrid1.cellbackcolor = Color.Yellow
                myform.mshflexgrid1.set_textmatrix(rcd, 4, tmydata.Fields("CITY").Value)
            End If
        End While
        ' Drops the last four columns (PARTY, MOB NO, CITY, CSNO), whose values already appear on
        ' the yellow header rows.
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols - 4)
        P_Db1.Close()

    End Sub
End Class
