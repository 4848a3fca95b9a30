' Builds a per-party loyalty summary for a date range and shows it in a grid on the given form. It
' first empties temp1. It then walks every rule in loyaltysetting and clips the report range to
' each rule's own dates. For each rule it sums sales for the listed party codes, by group, by
' product or by whole invoice, and turns the amounts above the rule's slab into whole points and a
' reward amount, writing one temp1 row per result. A final query totals temp1 per party and binds
' that result to MSHFlexGrid1. P_Dt1 and P_Dt2 go into the SQL date literals, while cdt1 and cdt2
' drive the comparisons and the title, so callers are expected to pass the same dates in both
' forms.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    Sub LoyaltyDetailSummary_Original(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, ByVal invwise As Integer, ByVal Loginoperator As String)
        'invwise=0 = Summary 
        'invwise=1 = Summary INVOICE WISE
        On Error Resume Next
        ' This keeps the party list to digits, commas and spaces, and keeps '#' out of the two
        ' date strings, because all three are pasted straight into SQL text.
        If p_tprod Like "*[!0-9, ]*" Or InStr(P_Dt1, "#") > 0 Or InStr(P_Dt2, "#") > 0 Then Exit Sub
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.text = "Loyalty Program, Loyalty Summary"
        ' The title shows the Date arguments day-first, while the SQL below uses the caller's P_Dt
        ' strings as they were given.
        myform.label3.text = "Loyalty Program, Loyalty Summary From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim lsql, k As String
        Dim abc, def, l1, l2 As String
        Dim lcode1 As Long
        Dim lcode11 As Long

        Dim lrs1 As New ADODB.Recordset
        Dim lrs As New ADODB.Recordset
        Dim l_Amt, a As Double
        Dim mi1 As Integer
        a = 0
        mi1 = 0
        l_Amt = 0
        ' Rows left in temp1 from an earlier run are removed, so the grouping at the end sums only
        ' rows inserted by this run's rule loop.
        k = "delete * from temp1"
        cn.Execute(k)
        k = "Select * from loyaltysetting"
        lrs = Nothing
        lrs = New ADODB.Recordset
        lrs.Open(k, cn, ADODB.CursorTypeEnum.adOpenDynamic)
        Do Until lrs.EOF
            ' The rule's dates are formatted month-first for the Access # date literals built
            ' below.
            abc = Format(CDate(lrs.Fields("fdate").Value), "MM/dd/yy")
            def = Format(CDate(lrs.Fields("tdate").Value), "MM/dd/yy")


            ' The rule's range is clipped to the report range: l1 is the later of the two starts
            ' and l2 is the earlier of the two ends. For example, a report from 1 Jan to 31 Mar
            ' and a rule from 15 Jan to 28 Feb give l1 = 01/15/yy and l2 = 02/28/yy.
            If cdt1 < CDate(lrs.Fields("fdate").Value) Then
                l1 = abc
            Else
                l1 = P_Dt1
            End If
            If cdt2 > CDate(lrs.Fields("tdate").Value) Then
                l2 = def
            Else
                l2 = P_Dt2
            End If


            ' ApplyOn is trimmed and upper-cased before the comparison. A rule whose value is
            ' neither AMOUNT nor INVOICE BILL adds nothing.
            If UCase(LTrim(RTrim(lrs.Fields("ApplyOn").Value))) = "AMOUNT" Then
                lsql = ""
                If invwise = 0 Then
                    ' A group number above zero takes precedence, and pno1 is tested only when it
                    ' is not. If both are zero, lsql stays empty and the rule is skipped.
                    If lrs.Fields("gno").Value > 0 Then
                        ' The constant test in brackets means a group rule also needs pno1 = 0, or
                        ' it returns no rows. The date test only matches sales that lie inside both
                        ' the report range and the rule's dates.
                        lsql = "select sale.pcode,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ") and  (" & lrs.Fields("gno").Value & " <> " & " 0" & " and " & lrs.Fields("pno1").Value & " = " & "0" & "  )" & "  and  sale.invdate between # " & l1 & " # and # " & l2 & " # and ((# " & l1 & " # >= # " & abc & " # and # " & l2 & " # <= # " & def & " #) or (# " & l1 & " # < # " & abc & " # and # " & l2 & " # <= # " & def & " # and # " & l2 & " # >= # " & abc & " #)) and [group].gno=" & lrs.Fields("gno").Value & " group by sale.pcode order by pcode"
                        'Give discount on group wise
                    Else
                        If lrs.Fields("pno1").Value > 0 Then
                            ' Item-wise rules sum only the sale lines of the one product whose
                            ' pno1 matches.
                            lsql = "select sale.pcode,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ") and  (" & lrs.Fields("gno").Value & " = " & "0" & "  and " & lrs.Fields("pno1").Value & " <> " & "0" & " )" & " and  sale.invdate between # " & l1 & " # and # " & l2 & " # and        ((# " & l1 & " # >= # " & abc & " # and # " & l2 & " # <= # " & def & " #) or (# " & l1 & " # < # " & abc & " # and # " & l2 & " # <= # " & def & " # and # " & l2 & " # >= # " & abc & " #)) and Product.pno1=" & lrs.Fields("pno1").Value & "  group by sale.pcode order by pcode"
                            'for discount on item wise
                        End If
                    End If
                Else
                    ' An invwise value other than 0 or 1 leaves lsql empty, so AMOUNT rules then
                    ' add no rows.
                    If invwise = 1 Then
                        If lrs.Fields("gno").Value > 0 Then
                            ' Grouping also by invno gives one row per party per invoice, so the
                            ' slab test and the points apply to each invoice on its own rather
                            ' than to the party's period total.
                            lsql = "select sale.pcode,sale.invno,[group].groupname,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ") and  (" & lrs.Fields("gno").Value & " <> " & " 0" & " and " & lrs.Fields("pno1").Value & " = " & "0" & "  )" & "  and  sale.invdate between # " & l1 & " # and # " & l2 & " # and ((# " & l1 & " # >= # " & abc & " # and # " & l2 & " # <= # " & def & " #) or (# " & l1 & " # < # " & abc & " # and # " & l2 & " # <= # " & def & " # and # " & l2 & " # >= # " & abc & " #)) and [group].gno=" & lrs.Fields("gno").Value & " group by sale.pcode,sale.invno,[group].groupname order by pcode"
                            'Give discount on group wise
                        Else
                            If lrs.Fields("pno1").Value > 0 Then
                                lsql = "select sale.pcode,sale.invno,Product.pname,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ") and  (" & lrs.Fields("gno").Value & " = " & "0" & "  and " & lrs.Fields("pno1").Value & " <> " & "0" & " )" & " and  sale.invdate between # " & l1 & " # and # " & l2 & " # and        ((# " & l1 & " # >= # " & abc & " # and # " & l2 & " # <= # " & def & " #) or (# " & l1 & " # < # " & abc & " # and # " & l2 & " # <= # " & def & " # and # " & l2 & " # >= # " & abc & " #)) and Product.pno1=" & lrs.Fields("pno1").Value & "  group by sale.pcode,sale.invno,Product.pname order by pcode"
                                'for discount on item wise
                            End If
                        End If
                    End If
                End If
                If lsql <> "" Then
                    lrs1 = Nothing
                    lrs1 = New ADODB.Recordset
                    lrs1.Open(lsql, cn, ADODB.CursorTypeEnum.adOpenDynamic)
                    ' The totals are reset here and again per row, so each temp1 row carries only
                    ' its own sale row's figures. Adding them up is left to the final query.
                    a = 0
                    mi1 = 0
                    l_Amt = 0
                    lcode1 = 0
                    lcode11 = 0
                    Do Until lrs1.EOF
                        lcode1 = lrs1.Fields("pcode").Value
                        a = 0
                        mi1 = 0
                        l_Amt = 0
                        ' The test is strictly greater than. With slabRs 500, an amt of exactly
                        ' 500 earns nothing and writes no row. Points come from amount minus
                        ' discount, but the amount stored in a is the net amount.
                        If Val(lrs1.Fields("amt").Value) > Val(lrs.Fields("slabRs").Value) Then
                            a = a + Val(lrs1.Fields("Gross2").Value)
                            ' The points are the whole number of slabs in the amount. For example,
                            ' 2350 / 500 = 4.7 gives 4 points. With AmtPerPoint 2, 4 points give a
                            ' reward amount of 8.
                            mi1 = mi1 + Int(Val(CLng(Val(lrs1.Fields("amt").Value)) / CLng(Val(lrs.Fields("slabRs").Value))))
                            l_Amt = l_Amt + Val(mi1 * Val(lrs.Fields("AmtPerPoint").Value))
                        End If
                        lcode11 = lrs1.Fields("pcode").Value


                        ' The insert is gated on amt, as the points are.
                        If Val(lrs1.Fields("amt").Value) > Val(lrs.Fields("slabRs").Value) Then
                            ' dlong holds the party code, pdouble1 the net amount, pdouble2 the
                            ' points and pdouble3 the reward amount. The numbers are joined into
                            ' the SQL as text.
                            k = "insert into temp1(dlong,pdouble1,pdouble2,pdouble3)values(" & lrs1.Fields("pcode").Value & "," & "" & a & "" & "," & "" & mi1 & "" & "," & "" & l_Amt & "" & ")"
                            cn.Execute(k)
                        End If
                        lrs1.MoveNext()
                    Loop
                End If
            Else
                ' Invoice-bill rules apply no group or product filter. They take every sale line
                ' for the listed parties in the clipped range, and both the slab test and the
                ' points use the net amount.
                If UCase(LTrim(RTrim(lrs.Fields("ApplyOn").Value))) = "INVOICE BILL" Then
                    lsql = ""
                    If invwise = 0 Then
                        ' With invwise 0 the slab applies to each party's total net amount over
                        ' the clipped range.
                        lsql = "select sale.pcode,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ")" & "  and  sale.invdate between # " & l1 & " # and # " & l2 & " # and        ((# " & l1 & " # >= # " & abc & " # and # " & l2 & " # <= # " & def & " #) or (# " & l1 & " # < # " & abc & " # and # " & l2 & " # <= # " & def & " # and # " & l2 & " # >= # " & abc & " #))" & "  group by sale.pcode order by pcode"
                    Else
                        If invwise = 1 Then
                            lsql = "select sale.pcode,sale.invno,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ")" & "  and  sale.invdate between # " & l1 & " # and # " & l2 & " # and        ((# " & l1 & " # >= # " & abc & " # and # " & l2 & " # <= # " & def & " #) or (# " & l1 & " # < # " & abc & " # and # " & l2 & " # <= # " & def & " # and # " & l2 & " # >= # " & abc & " #))" & "  group by sale.pcode,sale.invno order by pcode"
                        End If
                    End If
                    If lsql <> "" Then
                        lrs1 = Nothing
                        lrs1 = New ADODB.Recordset
                        lrs1.Open(lsql, cn, ADODB.CursorTypeEnum.adOpenDynamic)
                        a = 0
                        mi1 = 0
                        l_Amt = 0
                        lcode1 = 0
                        lcode11 = 0
                        Do Until lrs1.EOF
                            lcode1 = lrs1.Fields("pcode").Value
                            a = 0
                            mi1 = 0
                            l_Amt = 0
                            ' For example, with slabRs 1000 and AmtPerPoint 5, a gross2 of 3200
                            ' passes the test and gives Int(3200 / 1000) = 3 points and a reward
                            ' amount of 15.
                            If Val(lrs1.Fields("gross2").Value) > Val(lrs.Fields("slabRs").Value) Then
                                a = a + Val(lrs1.Fields("Gross2").Value)
                                mi1 = mi1 + Int(Val(CLng(Val(lrs1.Fields("gross2").Value)) / CLng(Val(lrs.Fields("slabRs").Value))))
                                l_Amt = l_Amt + Val(mi1 * Val(lrs.Fields("AmtPerPoint").Value))
                            End If
                            lcode11 = lrs1.Fields("pcode").Value


                            If Val(lrs1.Fields("gross2").Value) > Val(lrs.Fields("slabRs").Value) Then
                                k = "insert into temp1(dlong,pdouble1,pdouble2,pdouble3)values(" & lrs1.Fields("pcode").Value & "," & "" & a & "" & "," & "" & mi1 & "" & "," & "" & l_Amt & "" & ")"
                                cn.Execute(k)
                            End If
                            lrs1.MoveNext()
                        Loop
                    End If
                End If
            End If
            ' A party matched by several rules gets several temp1 rows, and the final query adds
            ' them together.
            lrs.MoveNext()
        Loop

        ' Totals are grouped by party name, phone and city, and Format turns them into text with
        ' two decimals. temp1 rows whose code has no party row fall into a group with an empty
        ' name.
        k = "select party.pname as PARTY,party.phone1 as [MOB NO],Format(sum(pdouble1),'########0.00') as [TOTAL AMT],Format(sum(pdouble2),'########0.00') AS [REWARD POINT],Format(sum(pdouble3),'########0.00') AS [REWARD AMT],PARTY.CITY from temp1 left join party on temp1.dlong=party.pcode group by party.pname ,party.phone1,party.city order by party.pname"

        lrs = Nothing
        lrs = New ADODB.Recordset
        lrs.Open(k, cn, ADODB.CursorTypeEnum.adOpenDynamic)
        If Not lrs Is Nothing Then
            ' The grid takes its column count from the result set and two more rows than the
            ' record count before the recordset is bound to it.
            myform.MSHFlexGrid1.set_Cols(lrs.Fields.Count)
            myform.MSHFlexGrid1.Rows = lrs.RecordCount + 2
            myform.MSHFlexGrid1.FixedCols = 0
            myform.MSHFlexGrid1.Recordset = lrs
        End If
        ' A row inserted at index 0 becomes the fixed header row, and the captions below overwrite
        ' the field names there.
        myform.MSHFlexGrid1.AddItem("New Row", 0)
        myform.MSHFlexGrid1.FixedRows = 1

        myform.mshflexgrid1.set_textmatrix(0, 0, "PARTY NAME")
        myform.mshflexgrid1.set_colwidth(0, 2500)
        ' In MSHFlexGrid, alignment 1 is left-center and 7 is right-center, so the text columns
        ' are left-aligned and the numbers right-aligned.
        myform.mshflexgrid1.set_colalignment(0, 1)
        myform.mshflexgrid1.set_colalignmentfixed(0, 1)

        myform.mshflexgrid1.set_textmatrix(0, 1, "MOBILE NO")
        myform.mshflexgrid1.set_colwidth(1, 1500)
        myform.mshflexgrid1.set_colalignment(1, 7)
        myform.mshflexgrid1.set_colalignmentfixed(1, 7)

        myform.mshflexgrid1.set_textmatrix(0, 2, "TOTAL AMT")
        myform.mshflexgrid1.set_colwidth(2, 1500)
        myform.mshflexgrid1.set_colalignment(2, 7)
        myform.mshflexgrid1.set_colalignmentfixed(2, 7)


        myform.mshflexgrid1.set_textmatrix(0, 3, "REWARD POINT ")
        myform.mshflexgrid1.set_colwidth(3, 1600)
        myform.mshflexgrid1.set_colalignment(3, 7)
        myform.mshflexgrid1.set_colalignmentfixed(3, 7)

        myform.mshflexgrid1.set_textmatrix(0, 4, "REWARD AMT")
        myform.mshflexgrid1.set_colwidth(4, 1500)
        myform.mshflexgrid1.set_colalignment(4, 7)
        myform.mshflexgrid1.set_colalignmentfixed(4, 7)


        myform.mshflexgrid1.set_textmatrix(0, 5, "CITY")
        myform.mshflexgrid1.set_colwidth(5, 1500)
        myform.mshflexgrid1.set_colalignment(5, 1)
        myform.mshflexgrid1.set_colalignmentfixed(5, 1)

        ' Both recordsets are closed before the connection that opened them.
        lrs1.Close()
        lrs.Close()
        cn.Close()
        ' The form is shown only after the grid has been filled and formatted.
        myform.show()
    End Sub
End Class
