' Computes tax for a line item's free quantity by walking the rows of a named plan in the taxplan
' table, plus a helper that splits a percentage expression into two chained amounts. TaxCalFree
' and TaxCalFreeOnAmount each open their own ADODB connection from the given string and read the
' plan's rows in orderby order. They carry running totals from row to row, so later rows can add
' earlier tax to their base or tax it again as a surcharge, and they close the recordset and
' connection before returning. All three run under On Error Resume Next, so a failing statement is
' skipped and its variables keep their earlier values.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class EvneVex

    ''' <summary>
    ''' Results come back only through P_Value1 and P_Value2. An expression "a+b" applies a% to
    ''' P_Amt, then b% to what remains: P_Amt 1000 with "10+5" gives "100.00" and 45% of... rather
    ''' 5% of 900, so "45.00".
    ''' </summary>
    Function Sk_ReturnTwinValue(ByVal P_Amt, ByVal P_Expr, ByRef P_Value1, ByRef P_Value2)

        On Error Resume Next

        Dim Pmserrorlog As New clsPmsErrorLog

        Dim Bln_Found_Plus As Boolean
        Dim Str_Amt As String
        Dim Dbl_1st As Double, Dbl_2nd As Double
        Dim Dbl_1st_Value As Double, Dbl_2nd_Value As Double
        Dim Pos
        Dim Len1 As Long
        Len1 = Len(P_Expr)
        ' Only the first "+" splits the expression; any further text stays in the right-hand part.
        For Pos = 1 To Len1
            Str_Amt = Mid(P_Expr, Pos, 1)
            If Str_Amt = "+" Then
                Bln_Found_Plus = True
                ' The text is converted implicitly to Double. Text that does not convert, such as
                ' the empty left side of "+5", raises an error that is skipped, leaving the part
                ' at 0.
                Dbl_1st = Left(P_Expr, Pos - 1)
                Dbl_2nd = Right(P_Expr, Len1 - Pos)
                Exit For
            End If
        Next Pos

        ' A zero or negative percentage on either side yields 0 for that amount instead of a
        ' negative figure.
        If Bln_Found_Plus = True Then
            If Val(Dbl_1st) > 0 Then
                Str_Amt = Val(P_Amt) * Val(Dbl_1st) / 100
            Else
                Str_Amt = 0
            End If

            ' The second percentage applies to the amount left after the first deduction, not to
            ' the full P_Amt.
            Dbl_1st_Value = (Val(P_Amt)) - Val(Str_Amt)

            If Val(Dbl_2nd) > 0 Then
                Dbl_2nd_Value = Val(Dbl_1st_Value) * Val(Dbl_2nd) / 100
            Else
                Dbl_2nd_Value = 0
            End If

            ' The format gives two decimals with no thousands separators and at least one integer
            ' digit, so 0 becomes "0.00".
            P_Value1 = Format(Val(Str_Amt), "########0.00")
            P_Value2 = Format(Val(Dbl_2nd_Value), "########0.00")
        Else
            ' Without a "+", the whole expression is one percentage and P_Value2 is set to an
            ' empty string.
            Str_Amt = Val(P_Amt) * Val(P_Expr) / 100
            P_Value1 = Format(Val(Str_Amt), "########0.00")
            P_Value2 = ""
        End If


    End Function
    ''' <summary>
    ''' Returns the tax added across the plan's rows for the free quantity, or only the part tied to
    ''' account acname when that part is positive. It returns Nothing when acname is positive but no
    ''' plan row carries that account.
    ''' </summary>
    Function TaxCalFree(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Integer, ByVal acname As Integer, ByVal ddd As Integer) As Object


        On Error Resume Next

        Dim Pmserrorlog As New clsPmsErrorLog

        Dim cn As Connection
        cn = New Connection
        cn.Open(constring)
        Dim taxsur As Double, b1Rate As Double, b1Disc As Double
        Dim bl As Double, bf As Double, ca As Double, az As Double, sub7 As Double, bd As Double, z As Double, b1OrgTaxedAmt As Double, ax As Double, avptaxablevalue As Double, bc As Double
        Dim s As Integer
        Dim bg, bh As Double
        Dim rs1 As New ADODB.Recordset
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' The plan name is trimmed and its single quotes doubled before being placed in the SQL
        ' text. The static cursor makes RecordCount usable for the checks below.
        rs1.Open("select * from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", cn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' When acname is positive, at least one row must match it; otherwise nothing is
        ' calculated.
        If acname > 0 Then
            s = 0
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                Do While rs1.EOF = False
                    If rs1.Fields("account").Value = Val(acname) Then
                        s = s + 1
                    End If
                    rs1.MoveNext()
                Loop

            End If
            If s = 0 Then
                If rs1.State = 1 Then rs1.Close()
                If cn.State = 1 Then cn.Close()
                Exit Function
            End If
        End If
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
        End If
        While Not rs1.EOF
            taxsur = rs1.Fields("taxsur").Value

            ' Flags per row: taxonrate picks the base (1 rate, 2 MRP, 3 MRP with this row's
            ' percent backed out); taxonfree 0 makes the base zero; calculateon 2 leaves out tax
            ' already added by earlier rows.
            bl = rs1.Fields("afterbefore").Value 'after before
            bf = rs1.Fields("taxonrate").Value
            ca = rs1.Fields("taxonfree").Value
            az = rs1.Fields("calculateon").Value

            ' The base is priced on Free1, not Qty1. bg is 0 in both branches, so the discount
            ' here is 0 unless ddd is positive.
            If bf = 1 Then
                If ca = 0 Then
                    b1Rate = 0
                    bg = 0
                Else
                    b1Rate = Val(Rate1 * Free1) 'mrp to rate margin
                    bg = 0
                End If
                If ddd > 0 Then
                    b1Disc = ddd
                Else
                    b1Disc = Val(bg * Dis1) / 100 'discount
                End If

            ElseIf bf = 2 Then ' if cal on is mrp
                If ca = 0 Then
                    b1Rate = 0
                Else
                    b1Rate = Val(Mrp1) * Val(Free1)
                End If
                b1Disc = 0
            ElseIf bf = 3 Then ' if cal on is mrp
                ' Backs the row's percent out of MRP: percent 12 and MRP 112 with one free unit
                ' give a base of 100.
                If ca = 0 Then
                    b1Rate = 0
                Else
                    b1Rate = Val((100 / (100 + (rs1.Fields("percent").Value))) * Mrp1 * Free1)
                End If
                b1Disc = 0
            End If
            ' bd holds all tax added so far, so any other calculateon value taxes that earlier tax
            ' again.
            If az = 2 Then       'apply addon or not
                b1Rate = Val(b1Rate)
            Else
                b1Rate = Val(b1Rate + bd)
            End If
            ' The additional amount uses Qty1 rather than Free1 and applies only to rate-based
            ' rows.
            If bf = 1 Then
                If Addl <> 0 Then
                    b1Rate = Val(b1Rate) + Val(Addl * Qty1)
                End If
            End If
            If bh > 0 Then
                b1Disc = Val(b1Disc) - Val(b1Disc * bh / 100) 'reduce discount first
            End If
            'these 3 lines are to store values before tax calculation
            b1OrgTaxedAmt = 0
            ' z starts at the row's base and ends as base plus or minus this row's tax. Rows with
            ' percent 0 change no totals.
            z = b1Rate
            ax = z
            If Val(rs1.Fields("percent").Value) <> 0 Then
                ' A surcharge row (taxsur 2) takes as its base the tax from the last non-zero row,
                ' read before the reset below. That value is 0 when that row was subtractive.
                If rs1.Fields("taxsur").Value = 2 Then 'after tax
                    ax = Val(avptaxablevalue)
                End If
                avptaxablevalue = 0
                ' With afterbefore 1 the discount is taken off before taxing. Subtractive rows
                ' (taxsur 3) always deduct the discount, and their tax goes to bc, which is never
                ' returned.
                If rs1.Fields("afterbefore").Value = 1 Then ' surcharge on normal
                    If rs1.Fields("taxsur").Value = 3 Then   'subtactive
                        b1OrgTaxedAmt = Val(avptaxablevalue - b1OrgTaxedAmt) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        bc = Val(bc) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        z = Val(z) - Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                    Else      'additive
                        avptaxablevalue = Val(avptaxablevalue - b1OrgTaxedAmt) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        bd = Val(bd) + ((ax - b1Disc) * rs1.Fields("percent").Value) / 100
                        z = Val(z) + ((ax - b1Disc) * rs1.Fields("percent").Value) / 100
                    End If
                Else
                    If rs1.Fields("taxsur").Value = 3 Then   'subtactive
                        b1OrgTaxedAmt = Val(avptaxablevalue - b1OrgTaxedAmt) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        bc = Val(bc) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        z = Val(z) - Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                    Else      'additive
                        ' Example: base 100 at 10% gives bd 10. A following taxsur 2 row at 5%
                        ' taxes that 10, making bd 10.5.
                        avptaxablevalue = Val(avptaxablevalue - b1OrgTaxedAmt) + Val((ax * rs1.Fields("percent").Value) / 100)
                        bd = Val(bd) + (Val((ax * rs1.Fields("percent").Value) / 100))
                        z = Val(z) + (Val((ax * rs1.Fields("percent").Value) / 100))
                    End If
                End If
                If rs1.Fields("taxsur").Value = 1 Then
                    ax = z
                Else
                    If rs1.Fields("taxsur").Value = 3 Then
                        ax = z
                    End If
                End If
                ' This adds the running bd, including earlier rows' tax, not only this row's
                ' amount.
                If rs1.Fields("account").Value = Val(acname) Then
                    sub7 = Val(sub7 + bd)
                End If
            End If
            rs1.MoveNext()
        End While
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If
        If cn.State = 1 Then
            cn.Close()
        End If
        ' When acname is 0, or no matching row produced a positive total, the whole added tax bd
        ' is returned.
        If sub7 > 0 And acname > 0 Then
            TaxCalFree = Val(sub7)

        Else
            TaxCalFree = Val((bd))
        End If


    End Function

    ''' <summary>
    ''' Follows the same row walk as TaxCalFree, with be as the running added tax. It returns the
    ''' sum of z, each non-zero row's base plus or minus its tax, for every row whatever its
    ''' account. acname only decides the early exit with Nothing.
    ''' </summary>
    Function TaxCalFreeOnAmount(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Double, ByVal acname As Integer, ByVal ddd As Double) As Object


        On Error Resume Next

        Dim Pmserrorlog As New clsPmsErrorLog

        Dim cn As Connection
        cn = New Connection
        cn.Open(constring)
        Dim taxsur As Double, b1Rate As Double, b1Disc As Double
        Dim bl As Double, bf As Double, ca As Double, az As Double, be As Double, sub7 As Double, z As Double, b1OrgTaxedAmt As Double, ax As Double, avptaxablevalue As Double, bc As Double
        Dim s As Integer
        Dim bg, bh As Double
        Dim rs1 As New ADODB.Recordset
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' Same query, name escaping and static cursor as TaxCalFree.
        rs1.Open("select * from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", cn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If acname > 0 Then
            s = 0
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                Do While rs1.EOF = False
                    ' Here the account is compared directly with acname, without Val.
                    If rs1.Fields("account").Value = acname Then
                        s = s + 1
                    End If
                    rs1.MoveNext()
                Loop

            End If
            If s = 0 Then
                If rs1.State = 1 Then rs1.Close()
                If cn.State = 1 Then cn.Close()
                Exit Function
            End If
        End If
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
        End If
        While Not rs1.EOF
            taxsur = rs1.Fields("taxsur").Value


            bl = rs1.Fields("afterbefore").Value 'after before
            bf = rs1.Fields("taxonrate").Value
            ca = rs1.Fields("taxonfree").Value
            az = rs1.Fields("calculateon").Value

            If bf = 1 Then
                If ca = 0 Then
                    b1Rate = 0
                    bg = 0
                Else
                    b1Rate = Val(Rate1 * Free1) 'mrp to rate margin
                    bg = 0
                End If
                If ddd > 0 Then
                    b1Disc = ddd
                Else
                    b1Disc = Val(bg * Dis1 / 100) 'discount
                End If

            ElseIf bf = 2 Then ' if cal on is mrp
                If ca = 0 Then
                    b1Rate = 0
                Else
                    b1Rate = Val(Mrp1) * Val(Free1)
                End If
                b1Disc = 0
            ElseIf bf = 3 Then ' if cal on is mrp
                If ca = 0 Then
                    b1Rate = 0
                Else

                    b1Rate = Val((100 / (100 + Val(rs1.Fields("percent").Value)) * Mrp1 * Free1))
                End If
                b1Disc = 0
            End If
            If az = 2 Then       'apply addon or not
                b1Rate = Val(b1Rate)
            Else
                ' be plays the role of bd, feeding earlier added tax into the base unless
                ' calculateon is 2.
                b1Rate = Val(b1Rate) + Val(be)
            End If
            If bf = 1 Then
                If Addl <> 0 Then
                    b1Rate = Val(b1Rate) + Val(Addl * Qty1)
                End If
            End If
            If bh > 0 Then
                b1Disc = Val(b1Disc) - Val(b1Disc * bh / 100) 'reduce discount first
            End If
            'these 3 lines are to store values before tax calculation
            b1OrgTaxedAmt = 0
            z = b1Rate
            ax = z
            ' Rows with percent 0 add nothing to sub7, not even their base.
            If Val(rs1.Fields("percent").Value) <> 0 Then
                If rs1.Fields("taxsur").Value = 2 Then 'after tax
                    ax = avptaxablevalue
                End If
                avptaxablevalue = 0
                If rs1.Fields("afterbefore").Value = 1 Then ' surcharge on normal
                    If rs1.Fields("taxsur").Value = 3 Then   'subtactive
                        b1OrgTaxedAmt = Val(avptaxablevalue - b1OrgTaxedAmt) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        bc = Val(bc) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        z = Val(z) - Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                    Else      'additive
                        avptaxablevalue = Val(avptaxablevalue - b1OrgTaxedAmt) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        be = Val(be) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        z = Val(z) + ((ax - b1Disc) * rs1.Fields("percent").Value) / 100
                    End If
                Else
                    If rs1.Fields("taxsur").Value = 3 Then   'subtactive
                        b1OrgTaxedAmt = Val(avptaxablevalue - b1OrgTaxedAmt) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        bc = Val(bc) + Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                        z = Val(z) - Val(((ax - b1Disc) * rs1.Fields("percent").Value) / 100)
                    Else      'additive
                        avptaxablevalue = Val(avptaxablevalue - b1OrgTaxedAmt) + Val(((ax) * rs1.Fields("percent").Value) / 100)
                        be = Val(be) + Val(((ax) * rs1.Fields("percent").Value) / 100)
                        z = Val(z) + Val(((ax) * rs1.Fields("percent").Value) / 100)
                    End If
                End If
                If rs1.Fields("taxsur").Value = 1 Then
                    ax = z
                Else
                    If rs1.Fields("taxsur").Value = 3 Then
                        ax = z
                    End If
                End If
                ' Example: base 100 with 10% gives z 110. A following taxsur 2 row at 5% has z
                ' 100.5, so sub7 is 210.5.
                sub7 = Val(sub7 + z)
            End If
            rs1.MoveNext()
        End While
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If
        If cn.State = 1 Then
            cn.Close()
        End If
        ' The result is returned even when every row had percent 0, giving 0.
        TaxCalFreeOnAmount = Val(sub7)


    End Function

End Class
