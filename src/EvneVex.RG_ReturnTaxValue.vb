' Computes the tax on one item line by walking the rows of a named tax plan in their orderby
' sequence. Each row builds a base from the rate or MRP, the quantity, the free quantity and the
' discount, then applies its percentage to that base. Running totals carry amounts from earlier
' rows into later ones, so a row can tax the invoice value, a previous tax or the accumulated tax.
' A row's amount is added once for each listed tax account whose name matches that row's account,
' and the sum is returned. BuildCodeList turns the caller's code list into SQL literals for both
' queries.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient


Partial Public Class EvneVex

    ''' <summary>
    ''' constring opens the ADODB connection, acc_name selects the taxplan rows by taxname, and
    ''' P_Tax is a comma-separated list of account codes. The Object returned holds the summed tax,
    ''' which is 0 when no plan row matches.
    ''' </summary>
    Public Function RG_ReturnTaxValue(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Double, ByVal acc_name As String, ByVal P_Tax As String) As Object
        ' Any statement that fails is skipped and execution continues, so a failed open or a
        ' missing field gives a partial or zero total instead of an exception.
        On Error Resume Next
        Dim RsL As ADODB.Recordset
        Dim Rs As ADODB.Recordset
        Dim TempRate As Object, Cess As Object
        Dim StrSqL As Object
        Dim taxvalue As Object, Taxpercent As Object, Taxtype As Object
        Dim Taxonrate As Object, Taxonfree As Object, Taxafterbefore As Object
        Dim TaxCalculateFromPrice As Object
        Dim TaxcalcOn As Object
        Dim Tempnetvalue As Object
        Dim LessPer As Object
        Dim LessPerOnAmt As Object
        Dim LessPerOnDis As Object
        Dim Round As Object
        Dim LessRs As Object
        Dim LessRsPerQty As Object
        Dim NetTotal As Object
        Dim SurTaxValue As Object
        Dim SurchargeVal As Object
        Dim PrevTaxVal As Object
        Dim TaxforAcc As Object
        Dim CalcNetTotalTax As Object
        Dim CalNetTotalTax As Object
        Dim Tempvalue As Object, RsData As ADODB.Recordset
        Dim TmpTaxVal As Object
        Dim GrosstaxVal As Object, TxMrp As Object

        Dim pObjSysRights As New clsPmsErrorLog
        Dim pCn As New ADODB.Connection
        pCn.Open(constring)


        RsL = New ADODB.Recordset
        Rs = New ADODB.Recordset
        RsData = New ADODB.Recordset

        If RsData.State = 1 Then RsData.Close()
        RsData = Nothing
        RsData = New ADODB.Recordset
        ' Every party is loaded so that each plan row can later filter this set to find its
        ' account's name. Cursor type 3 is static, which makes RecordCount usable.
        RsData.Open("select party.* from party ", pCn, 3)

        If Rs.State = 1 Then Rs.Close()
        Rs = Nothing
        Rs = New ADODB.Recordset
        Dim TaxCodeList As String = BuildCodeList(P_Tax)
        ' Only parties with accounttype 20 and a code in the list count as tax accounts, and their
        ' names are matched further down.
        StrSqL = "select party.* from party where accounttype=20  AND PCODE IN (" & TaxCodeList & ") order by pcode"

        Rs.Open(StrSqL, pCn, 3)
        Tempnetvalue = 0
        Taxpercent = 0


        NetTotal = TempRate
        Tempnetvalue = NetTotal
        LessPer = 0
        taxvalue = 0
        SurTaxValue = 0
        CalcNetTotalTax = 0
        PrevTaxVal = 0
        CalNetTotalTax = 0
        Cess = 0
        TmpTaxVal = 0
        TaxforAcc = 0

        ' Apostrophes in acc_name are doubled to keep them inside the literal. Ascending orderby
        ' matters because later rows read running totals left by earlier ones.
        StrSqL = "select taxplan.* from taxplan where taxname = '" & Replace(acc_name, "'", "''") & "' and account in (" & TaxCodeList & ") order by orderby asc"

        RsL.Open(StrSqL, pCn, 3)
        TaxCalculateFromPrice = 0
        If RsL.State = 1 Then
            If RsL.RecordCount > 0 Then RsL.MoveFirst()
        End If
        Do Until RsL.EOF
            Taxtype = RsL.Fields("taxsur").Value
            Taxafterbefore = RsL.Fields("afterbefore").Value
            Taxonrate = RsL.Fields("taxonrate").Value
            Taxonfree = RsL.Fields("taxonfree").Value
            TaxcalcOn = RsL.Fields("calculateon").Value
            LessPerOnAmt = RsL.Fields("LessPerOnAmt").Value

            'Tax_calc from Rate
            If Taxonrate = 1 Then
                ' Taxonrate 1 taxes rate times quantity, adding the free quantity when taxonfree
                ' is set, and GrosstaxVal becomes the discount amount. For example, Rate1 100,
                ' Qty1 2 and Dis1 10 give a base of 200 and a discount of 20.00.
                If Taxonfree = False Then
                    TempRate = Rate1 * Qty1
                    TxMrp = Rate1 * Qty1
                Else
                    TempRate = Rate1 * (Qty1 + Free1)
                    TxMrp = Rate1 * (Qty1 + Free1)
                End If
                If Round > 0 Then
                    GrosstaxVal = Round
                Else
                    GrosstaxVal = Format((TxMrp * Dis1) / 100, "##########0.00")
                End If
                If LessRs > 0 Then
                    GrosstaxVal = GrosstaxVal + LessRs
                End If
            ElseIf Taxonrate = 2 Then
                ' Taxonrate 2 taxes MRP times quantity and applies no discount.
                If Taxonfree = False Then
                    TempRate = Mrp1 * Qty1
                Else
                    TempRate = Mrp1 * (Qty1 + Free1)
                End If
                GrosstaxVal = 0
            ElseIf Taxonrate = 3 Then
                If Taxonfree = False Then
                    ' Taxonrate 3 removes the row's own percentage from a tax-inclusive MRP. For
                    ' example, Mrp1 105 at 5 percent with Qty1 1 gives 100/105*105 = 100.
                    TempRate = (100 / (100 + Val(RsL.Fields("percent").Value))) * Mrp1 * Qty1
                Else
                    TempRate = (100 / (100 + Val(RsL.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1)
                End If
                GrosstaxVal = 0
            End If
            ' Calculateon 2 keeps the base. Calculateon 3 with taxsur 1 adds the earlier tax held
            ' in TmpTaxVal, and with taxsur 2 it uses that tax alone. Any other value adds Cess,
            ' the running sum of taxes so far.
            If TaxcalcOn = 2 Then
                TempRate = TempRate

            ElseIf (TaxcalcOn = 3 And Taxtype = 1) Then
                TempRate = TempRate + TmpTaxVal

            ElseIf (TaxcalcOn = 3 And Taxtype = 2) Then
                TempRate = TmpTaxVal
            Else
                TempRate = TempRate + Cess
            End If

            ' The base is cut by a percentage, so 200 with LessPerOnAmt 10 becomes 180.
            If LessPerOnAmt <> 0 Then
                TempRate = TempRate - ((TempRate * LessPerOnAmt) / 100)
            End If
            If LessRsPerQty <> 0 Then
                TempRate = TempRate + (LessRsPerQty * Qty1)
            End If
            If LessPerOnDis > 0 Then
                GrosstaxVal = GrosstaxVal - (((GrosstaxVal) * LessPerOnDis) / 100)
            End If
            NetTotal = TempRate
            Tempnetvalue = NetTotal

            ' A row with a negative percent adds nothing and is never matched to an account.
            If Val(RsL.Fields("percent").Value) >= 0 Then

                ' Taxsur 2 taxes an earlier tax instead of the item value. It uses the first
                ' recorded cumulative tax, the TmpTaxVal total, or the running taxvalue, depending
                ' on calculateon.
                If RsL.Fields("taxsur").Value = 2 Then
                    If TaxcalcOn = 2 Then
                        Tempnetvalue = CalNetTotalTax
                    ElseIf TaxcalcOn = 3 Then
                        Tempnetvalue = TmpTaxVal
                    Else
                        Tempnetvalue = taxvalue
                    End If

                End If
                ' Afterbefore 1 applies the percentage after taking off the discount. Continuing
                ' the example at 5 percent: (200 - 20) * 5 / 100 = 9, and NetTotal becomes 209.
                If RsL.Fields("afterbefore").Value = 1 Then
                    Tempvalue = Tempnetvalue - GrosstaxVal
                Else
                    Tempvalue = Tempnetvalue
                End If
                If RsL.Fields("afterbefore").Value = 1 Then
                    ' taxsur 3 reduces NetTotal and leaves Cess as it was.
                    If RsL.Fields("taxsur").Value = 3 Then
                        ' CalcNetTotalTax still holds this amount as a positive value, so a
                        ' matching account's returned total grows by it even though NetTotal
                        ' falls.
                        SurTaxValue = taxvalue - SurTaxValue + (((Tempnetvalue - GrosstaxVal) * RsL.Fields("percent").Value) / 100)
                        SurchargeVal = SurchargeVal + (((Tempnetvalue - GrosstaxVal) * RsL.Fields("percent").Value) / 100)
                        CalcNetTotalTax = (((Tempnetvalue - GrosstaxVal) * RsL.Fields("percent").Value) / 100)
                        NetTotal = NetTotal - (((Tempnetvalue - GrosstaxVal) * RsL.Fields("percent").Value) / 100)
                    Else
                        ' Every other row adds its amount to taxvalue, Cess and NetTotal, while
                        ' CalcNetTotalTax holds only this row's own amount.
                        taxvalue = taxvalue - SurTaxValue + (((Tempnetvalue - GrosstaxVal) * RsL.Fields("percent").Value) / 100)
                        Cess = Cess + (((Tempnetvalue - GrosstaxVal) * RsL.Fields("percent").Value) / 100)
                        CalcNetTotalTax = (((Tempnetvalue - GrosstaxVal) * RsL.Fields("percent").Value) / 100)
                        NetTotal = NetTotal + (((Tempnetvalue - GrosstaxVal) * RsL.Fields("percent").Value) / 100)
                    End If

                Else
                    If RsL.Fields("taxsur").Value = 3 Then
                        SurTaxValue = taxvalue - SurTaxValue + ((Tempnetvalue * RsL.Fields("percent").Value) / 100)
                        SurchargeVal = SurchargeVal + ((Tempnetvalue * RsL.Fields("percent").Value) / 100)
                        CalcNetTotalTax = ((Tempnetvalue * RsL.Fields("percent").Value) / 100)
                        NetTotal = NetTotal - ((Tempnetvalue * RsL.Fields("percent").Value) / 100)
                    Else
                        taxvalue = taxvalue - SurTaxValue + ((Tempnetvalue * RsL.Fields("percent").Value) / 100)
                        Cess = Cess + ((Tempnetvalue * RsL.Fields("percent").Value) / 100)
                        CalcNetTotalTax = ((Tempnetvalue * RsL.Fields("percent").Value) / 100)
                        NetTotal = NetTotal + ((Tempnetvalue * RsL.Fields("percent").Value) / 100)
                    End If
                End If
                ' CalNetTotalTax keeps the first nonzero value of Cess, which taxsur 2 rows with
                ' calculateon 2 then use as their base.
                If CalNetTotalTax = 0 Then
                    CalNetTotalTax = Cess
                End If
                ' TmpTaxVal is not refreshed on calculateon 3 rows, so a chain of such rows keeps
                ' reading the same earlier total.
                If TaxcalcOn <> 3 Then
                    TmpTaxVal = Cess
                End If

                'if the surcharge is invoice value then

                If RsL.Fields("taxsur").Value = 1 Then
                    Tempnetvalue = NetTotal
                ElseIf RsL.Fields("taxsur").Value = 3 Then
                    Tempnetvalue = NetTotal

                End If
                ' The filter narrows the parties to the one whose pcode equals this row's account,
                ' with the code concatenated unquoted.
                RsData.Filter = "pcode=" & RsL.Fields("account").Value
                Dim TmpTax As Object = 0
                Dim cnt1 As Object = 1
                If Rs.RecordCount > 0 Then Rs.MoveFirst()
                ' Each listed tax account whose name equals the filtered party's name adds this
                ' row's amount, rounded to two decimals. A name listed under two codes counts
                ' twice, and nothing is added when no party matches.
                Do Until Rs.EOF

                    If RsData.Fields("pname").Value = Rs.Fields("pname").Value Then
                        TaxforAcc = Val(TaxforAcc) + CDbl(Format(Val(CalcNetTotalTax), "#########0.00"))
                    End If
                    Rs.MoveNext()
                Loop
            End If
            ' Clearing the filter restores the full party set between rows.
            RsData.Filter = ADODB.FilterGroupEnum.adFilterNone

            RsL.MoveNext()
            PrevTaxVal = CalcNetTotalTax
        Loop

        ' The connection is closed only if it actually opened.
        If pCn.State = 1 Then
            pCn.Close()
            pCn = Nothing
        End If
        ' The result is TaxforAcc, the sum over all plan rows and matching accounts.
        CalcNetTotalTax = TaxforAcc
        RG_ReturnTaxValue = CalcNetTotalTax
    End Function

    ''' <summary>
    ''' Every item becomes a literal for an IN list: numbers stay bare and everything else is quoted
    ''' and escaped.
    ''' </summary>
    Private Function BuildCodeList(ByVal codes As String) As String
        Dim items As New System.Collections.Generic.List(Of String)
        ' A null list is treated as empty, and blank entries from stray commas are skipped.
        For Each part As String In Split(If(codes, ""), ",")
            Dim item As String = Trim(part)
            Dim num As Decimal
            If item.Length = 0 Then
                Continue For
            ElseIf item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                items.Add("'" & Replace(Replace(item.Substring(1, item.Length - 2), "''", "'"), "'", "''") & "'")
            ElseIf Decimal.TryParse(item, Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, num) Then
                items.Add(item)
            Else
                items.Add("'" & Replace(item, "'", "''") & "'")
            End If
        Next
        ' An empty list yields NULL, so IN (NULL) stays valid SQL and matches no rows.
        If items.Count = 0 Then Return "NULL"
        Return String.Join(",", items.ToArray())
    End Function


End Class
