' Computes tax on a quantity Free1 priced at Rate1 or Mrp1 by walking the rows of a named tax
' plan, and fills signed footer amounts for a list of parties. Each tax function opens its own ADO
' connection from the passed string and loads the plan rows in orderby sequence with a static
' cursor. Running totals carry from row to row, so a later row can compound on earlier tax or levy
' a surcharge on the previous row's tax. RG_TaxCalFree returns accumulated tax, and
' RG_TaxCalFreeOnAmount returns base plus tax summed per row. The footer routine writes its
' results back into the caller's array instead of returning them.
Imports System.Data.SqlClient
Imports System.Drawing.Color
Imports System.Resources
Imports System.Data.SqlTypes
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns the tax accumulated over all plan rows. When acname is positive and matches a row,
    ''' it instead returns the sum of the running total taken after each matching row. If acname is
    ''' positive but no row carries that account, the function exits before assigning a result, so
    ''' the caller gets Nothing.
    ''' </summary>
    Public Function RG_TaxCalFree(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Integer, ByVal acname As Integer, ByVal ddd As Integer)
        ' Any runtime error jumps to the next statement, so a bad field value or a failed query
        ' leaves variables at their previous values instead of stopping the calculation.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim Per_con As New ADODB.Connection
        Dim Pertmp As New ADODB.Recordset
        Dim tWg, tsv, tax2, tnd, twb As String
        Dim Cnt3, tottax As Integer
        Dim tn1, tn2, tn3, tn4, tot1, Percent As Double


        If Per_con.State = 1 Then Per_con.Close()
        Per_con.Open(constring)
        Dim tt1, tt2, tt3 As Double
        Dim tt4, Tot5 As Double
        If Pertmp.State = 1 Then Pertmp.Close()
        ' Row order matters because compounding rows (calculateon) and surcharge rows (taxsur 2)
        ' read totals left by earlier rows. Quotes in the plan name are doubled before the name is
        ' concatenated into the query.
        Pertmp.Open("select * from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", Per_con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' A positive account filter with no matching plan row ends the function before any tax is
        ' computed.
        If acname > 0 Then
            Dim cnttt As Integer = 0
            If Pertmp.RecordCount > 0 Then
                Pertmp.MoveFirst()
                While Pertmp.EOF = False
                    If Pertmp.Fields("account").Value = Val(acname) Then
                        cnttt += 1
                    End If
                    Pertmp.MoveNext()
                End While
            End If
            If cnttt = 0 Then
                Pertmp.Close()
                Per_con.Close()
                Exit Function
            End If
        End If

        If Pertmp.RecordCount > 0 Then Pertmp.MoveFirst()
        Do While Pertmp.EOF = False

            tsv = Pertmp.Fields("taxsur").Value
            tax2 = Pertmp.Fields("afterbefore").Value
            tWg = Pertmp.Fields("taxonrate").Value
            twb = Pertmp.Fields("taxonfree").Value
            tnd = Pertmp.Fields("calculateon").Value
            ' Picks the taxable base by taxonrate: 1 uses Rate1, 2 uses Mrp1, and 3 strips the
            ' row's percent out of an MRP that already includes it. A false taxonfree gives a zero
            ' base. Example for mode 3: Mrp1 100, Free1 2 and percent 5 give 100/105*100*2 ≈
            ' 190.48.
            If tWg = 1 Then
                If Not CBool(twb) Then
                    tn1 = 0
                    tn2 = 0
                Else
                    tn1 = Val(Rate1 * Free1)
                    tn2 = 0
                End If
                ' A positive ddd is used as a fixed discount amount. Otherwise the percentage path
                ' multiplies tn2, which is zero in both branches above, so no discount results.
                If ddd > 0 Then
                    tn3 = ddd
                Else
                    tn3 = Val(tn2 * Dis1) / 100
                End If
            ElseIf tWg = 2 Then
                If Not CBool(twb) Then
                    tn1 = 0
                Else
                    tn1 = Val(Mrp1) * Val(Free1)
                End If
                tn3 = 0
            ElseIf tWg = 3 Then
                If Not CBool(twb) Then
                    tn1 = 0
                Else
                    tn1 = Val((100 / (100 + Pertmp.Fields("percent").Value)) * Mrp1 * Free1)
                End If
                tn3 = 0
            End If
            ' calculateon 2 taxes the base alone. Any other value adds tot1, the tax from earlier
            ' rows, so this row's tax compounds on prior tax.
            If tnd = 2 Then
                tn1 = Val(tn1)
            Else
                tn1 = Val(tn1 + tot1)
            End If
            ' For rate-based rows, Addl is a per-unit add-on charged on Qty1, not on Free1. It is
            ' applied after the compounding step.
            If tWg = 1 Then
                If Addl <> 0 Then
                    tn1 = Val(tn1) + Val(Addl * Qty1)
                End If
            End If

            If tottax > 0 Then
                tn3 = Val(tn3) - Val(tn3 * tottax / 100)
            End If
            ' tdp5 starts as this row's base and ends as that base plus or minus this row's tax.
            ' tt2 is the amount the percent is applied to.
            Tot5 = 0
            Dim tdp5 As Double = tn1
            tt2 = tdp5
            If Val(Pertmp.Fields("percent").Value) <> 0 Then
                ' taxsur 2 is a surcharge whose base is tn4, the tax produced by the previous
                ' non-zero row, instead of the item value. Example: a base of 200 at 5% leaves tn4
                ' at 10, then a 10% surcharge row adds 1, giving tot1 11.
                If Pertmp.Fields("taxsur").Value = 2 Then
                    tt2 = Val(tn4)
                End If
                tn4 = 0

                ' afterbefore 1 applies the percent after deducting the discount tn3. Any other
                ' value uses the undiscounted base for ordinary rows.
                If Pertmp.Fields("afterbefore").Value = 1 Then
                    ' taxsur 3 amounts are tracked in Tot5 and tt1 and subtracted from tdp5. They
                    ' never reach tot1, so they do not change the returned total.
                    If Pertmp.Fields("taxsur").Value = 3 Then
                        Tot5 = Val(tn4 - Tot5) + Val((tt2 - tn3) * Pertmp.Fields("percent").Value / 100)
                        tt1 = Val(tt1) + Val((tt2 - tn3) * Pertmp.Fields("percent").Value / 100)
                        tdp5 = Val(tdp5) - Val((tt2 - tn3) * Pertmp.Fields("percent").Value / 100)
                    Else
                        ' tn4 and Tot5 are both zero at this point, so tn4 becomes just this row's
                        ' tax, ready for a following surcharge row.
                        tn4 = Val(tn4 - Tot5) + Val((tt2 - tn3) * Pertmp.Fields("percent").Value / 100)
                        tot1 = Val(tot1) + (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                        tdp5 = Val(tdp5) + (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                    End If
                Else
                    If Pertmp.Fields("taxsur").Value = 3 Then
                        Tot5 = Val(tn4 - Tot5) + Val((tt2 - tn3) * Pertmp.Fields("percent").Value / 100)
                        tt1 = Val(tt1) + Val((tt2 - tn3) * Pertmp.Fields("percent").Value / 100)
                        tdp5 = Val(tdp5) - Val((tt2 - tn3) * Pertmp.Fields("percent").Value / 100)
                    Else
                        tn4 = Val(tn4 - Tot5) + Val(tt2 * Pertmp.Fields("percent").Value / 100)
                        tot1 = Val(tot1) + Val(tt2 * Pertmp.Fields("percent").Value / 100)
                        tdp5 = Val(tdp5) + Val(tt2 * Pertmp.Fields("percent").Value / 100)
                    End If
                End If
                If Pertmp.Fields("taxsur").Value = 1 Then
                    tt2 = tdp5
                ElseIf Pertmp.Fields("taxsur").Value = 3 Then
                    tt2 = tdp5
                End If

                ' tt3 adds the whole running total tot1 at each matching row, so it also includes
                ' tax from earlier non-matching rows.
                If Pertmp.Fields("account").Value = Val(acname) Then
                    tt3 = Val(tt3 + tot1)
                End If
            End If
            Pertmp.MoveNext()
        Loop
        Per_con.Close()
        ' The account-specific figure is returned only when it is positive. Otherwise the plan's
        ' whole accumulated tax is returned.
        If tt3 > 0 And acname > 0 Then
            RG_TaxCalFree = Val(tt3)
        Else
            RG_TaxCalFree = Val(tot1)
        End If
    End Function

    ''' <summary>
    ''' Walks the plan rows the same way as RG_TaxCalFree but returns an amount instead of tax. For
    ''' each row with a non-zero percent, it adds that row's base plus its tax to tt3; one 5% row on
    ''' a base of 200 gives 210. acname acts only as the early-exit filter and does not select which
    ''' rows are summed.
    ''' </summary>
    Public Function RG_TaxCalFreeOnAmount(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Double, ByVal acname As Integer, ByVal ddd As Double)
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim Per_con As New ADODB.Connection
        Dim Pertmp As New ADODB.Recordset
        Dim tWg, tsv, tax2, tnd, twb, tatf As String
        Dim tn1, tn2, tn3, tn4, tottax, tot1, Percent As Double
        Dim Cnt3 As Integer

        If Per_con.State = 1 Then Per_con.Close()
        Per_con.Open(constring)

        Dim tt1, tt2, tt3 As Double
        Dim tt4, Tot5 As Double
        If Pertmp.State = 1 Then Pertmp.Close()
        Pertmp.Open("select * from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", Per_con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If acname > 0 Then
            Dim cnttt As Integer = 0
            If Pertmp.RecordCount > 0 Then
                Pertmp.MoveFirst()
                While Pertmp.EOF = False
                    If Pertmp.Fields("account").Value = acname Then
                        cnttt += 1
                    End If
                    Pertmp.MoveNext()
                End While
            End If
            If cnttt = 0 Then
                Pertmp.Close()
                Per_con.Close()
                Exit Function
            End If
        End If

        If Pertmp.RecordCount > 0 Then Pertmp.MoveFirst()
        Do While Pertmp.EOF = False

            tsv = Pertmp.Fields("taxsur").Value
            tax2 = Pertmp.Fields("afterbefore").Value
            tWg = Pertmp.Fields("taxonrate").Value
            twb = Pertmp.Fields("taxonfree").Value
            tnd = Pertmp.Fields("calculateon").Value
            If tWg = 1 Then
                If Not CBool(twb) Then
                    tn1 = 0
                    tn2 = 0
                Else
                    tn1 = Val(Rate1 * Free1)
                    tn2 = 0
                End If
                If ddd > 0 Then
                    tn3 = ddd
                Else
                    tn3 = Val(tn2 * Dis1 / 100)
                End If
            ElseIf tWg = 2 Then
                If Not CBool(twb) Then
                    tn1 = 0
                Else
                    tn1 = Val(Mrp1) * Val(Free1)
                End If
                tn3 = 0
            ElseIf tWg = 3 Then
                If Not CBool(twb) Then
                    tn1 = 0
                Else
                    ' Val converts the percent field before the inclusive-price division, unlike
                    ' the raw field use in RG_TaxCalFree.
                    tn1 = Val((100 / (100 + Val(Pertmp.Fields("percent").Value))) * Mrp1 * Free1)
                End If
                tn3 = 0
            End If
            If tnd = 2 Then
                tn1 = Val(tn1)
            Else
                tn1 = Val(tn1) + Val(tot1)
            End If
            If tWg = 1 Then
                If Addl <> 0 Then
                    tn1 = Val(tn1) + Val(Addl * Qty1)
                End If
            End If

            If tottax > 0 Then
                tn3 = Val(tn3) - Val(tn3 * tottax / 100)
            End If
            Tot5 = 0
            Dim tdp5 As Double = tn1
            tt2 = tdp5
            If Val(Pertmp.Fields("percent").Value) <> 0 Then
                ' Every row with a non-zero percent is taxed here, whether or not a discount tn3
                ' applies.
                    If Pertmp.Fields("taxsur").Value = 2 Then
                        tt2 = tn4
                    End If
                    tn4 = 0
                    If Pertmp.Fields("afterbefore").Value = 1 Then
                        If Pertmp.Fields("taxsur").Value = 3 Then
                            Tot5 = (tn4 - Tot5) + (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                            tt1 = tt1 + (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                            tdp5 = tdp5 - (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                        Else
                            tn4 = (tn4 - Tot5) + (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                            tot1 = tot1 + (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                            tdp5 = tdp5 + (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                        End If
                    Else
                        If Pertmp.Fields("taxsur").Value = 3 Then
                            Tot5 = (tn4 - Tot5) + (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                            tt1 = tt1 + (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                            tdp5 = tdp5 - (tt2 - tn3) * Pertmp.Fields("percent").Value / 100
                        Else
                            tn4 = (tn4 - Tot5) + tt2 * Pertmp.Fields("percent").Value / 100
                            tot1 = tot1 + tt2 * Pertmp.Fields("percent").Value / 100
                            tdp5 = tdp5 + tt2 * Pertmp.Fields("percent").Value / 100
                        End If
                    End If
                    If Pertmp.Fields("taxsur").Value = 1 Then
                        tt2 = tdp5
                    ElseIf Pertmp.Fields("taxsur").Value = 3 Then
                        tt2 = tdp5
                    End If
                ' tdp5 is recomputed per row, so each taxed row contributes its own base as well
                ' as its tax. Rows with a zero percent add nothing.
                tt3 += tdp5
            End If
            Pertmp.MoveNext()
        Loop
        If Per_con.State = 1 Then Per_con.Close()
        RG_TaxCalFreeOnAmount = tt3
    End Function

    ''' <summary>
    ''' For each row of the two-dimensional P_Marray, looks up the footer amounts for the party name
    ''' in column 0 under the given mno and Type. It writes a signed value as a two-decimal string
    ''' into column 1 of the same row. The array is changed in place and no return value is
    ''' assigned.
    ''' </summary>
    Public Function Sk_AcValueInFooterdetail_SR(ByVal constring As String, ByVal P_Mno As Object, ByVal P_Type As Object, ByVal P_Drtype As Long, ByRef P_Marray As Object) 'P_Drtype=1 for ordinary & P_Drtype=2 for partyexpream
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim Qrystring As String
        Dim Fcr As Integer, cnt1, cnt2 As Double
        Dim Fcv As Double
        Dim con As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        Dim ix
        con.Open(constring)
        ' Bounds are taken from the first dimension, and every row must have columns 0 and 1.
        For ix = LBound(P_Marray) To UBound(P_Marray)
            Fcv = 0
            cnt1 = 0
            cnt2 = 0
            Qrystring = P_Marray(ix, 0)
            If rs.State = 1 Then rs.Close()
            ' Only the first matching footer record is read; any further records for the same
            ' party are ignored.
            rs.Open("Select Footerdetail.Cramount As Cramount, Footerdetail.Dramount As dramount From Footerdetail INNER JOIN Party On Footerdetail.Pcode = Party.Pcode Where Footerdetail.mno = '" & Replace(P_Mno & "", "'", "''") & "' And Footerdetail.Type = '" & Replace(P_Type & "", "'", "''") & "' And Party.Pname = '" & Replace(Qrystring, "'", "''") & "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Fcr = rs.RecordCount
            If Fcr > 0 Then
                ' Null amounts stay at zero, so a party with no record, or with only null amounts,
                ' gets 0.00.
                If IsDBNull(rs.Fields("dramount").Value) = False Then
                    cnt2 = rs.Fields("dramount").Value
                End If
                If IsDBNull(rs.Fields("cramount").Value) = False Then
                    cnt1 = rs.Fields("cramount").Value
                End If
                ' When both amounts are positive, the debit check runs second and wins. With
                ' P_Drtype 1, credit 50 and debit 0 give -50; with P_Drtype 2 the same record
                ' gives 50.
                If P_Drtype = 1 Then
                    If cnt1 > 0 Then
                        Fcv = -Val(cnt1)
                    End If
                    If cnt2 > 0 Then
                        Fcv = Val(cnt2)
                    End If
                Else
                    If cnt1 > 0 Then
                        Fcv = Val(cnt1)
                    End If
                    If cnt2 > 0 Then
                        Fcv = -Val(cnt2)
                    End If
                End If
            End If
            rs.Close()
            ' The format pattern turns 1234.5 into "1234.50" and -50 into "-50.00".
            P_Marray(ix, 1) = Format(Val(Fcv), "########0.00")
        Next
        If con.State = 1 Then con.Close()
    End Function

End Class
