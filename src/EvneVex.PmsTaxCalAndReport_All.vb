' Computes item tax from rows of the taxplan table and prepares the bank clearing-date report;
' both connect through the supplied connection string. PmsTaxCal reads the named plan's rows in
' orderby order, applies each row in turn to a base amount, and carries running tax totals so that
' later rows can be charged on earlier ones. It returns either the total tax of all rows or only
' the share posted to one account. K_Report_All_Main settles the report dates, takes the user's
' choices from the selection form, records them on a display stack, and then calls K_Report_All to
' build the report.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    'Tax calculation for report
    Public Function PmsTaxCal(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Double _
                         , ByVal acname As Integer, ByVal ddd As Double, ByVal RsDis As Double, Optional ByVal Actualrate As Double = 0, Optional ByVal KotAmt As Double = 0 _
                         , Optional ByVal jkonamt As Double = 0, Optional ByVal constring As String = "")

        ' With Resume Next, a failing query or field read moves on to the next statement, so a bad
        ' plan row yields partial totals rather than an error.
        On Error Resume Next
        'Declare Variables for Calculation of Tax.....................

        Dim pb As New clsPmsErrorLog
        Dim Con As ADODB.Connection
        Con = New ADODB.Connection
        Con.Open(constring)
        Dim Amount400 As Double, Amount401 As Double, Amount402 As Double, Amount403 As Double, Amount405 As Double, Amount406 As Double
        Dim Amount407 As Double
        Dim RateDis As Double
        Dim RsDisDis As Double

        Dim amountrec As Double, amountrec1 As Double, Amount408 As Double, Amount409 As Double, Amount410 As Double
        Dim RecTempRs1 As ADODB.Recordset
        RecTempRs1 = New ADODB.Recordset
        Dim RstParameter1 As ADODB.Recordset
        RstParameter1 = New ADODB.Recordset

        Dim RateAfterDis1 As Double, Amount411 As Double, AddTaxOnAddL1 As Double
        Dim DisperRef As Double, RateAfterDis As Double

        Amount411 = 0
        amountrec1 = 0
        Amount402 = 0
        Amount401 = 0

        If RstParameter1.State = ADODB.ObjectStateEnum.adStateOpen Then
            RstParameter1.Close()
        End If
        RstParameter1 = Nothing

        RstParameter1 = New ADODB.Recordset
        ' Only the current row (the first after a static open) of parameter is read later, for
        ' showkot, once per tax row.
        RstParameter1.Open("select * from parameter", Con, ADODB.CursorTypeEnum.adOpenStatic)

        If RecTempRs1.State = ADODB.ObjectStateEnum.adStateOpen Then RecTempRs1.Close()
        RecTempRs1 = Nothing
        RecTempRs1 = New ADODB.Recordset
        ' Rows are read in orderby order because each row can build on totals left by the rows
        ' before it; quotes in the plan name are doubled.
        RecTempRs1.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "')" _
                        & " order by orderby", Con, ADODB.CursorTypeEnum.adOpenStatic)
        ' An unknown or empty plan ends the call before any value is assigned, so the function
        ' returns Nothing, not 0.
        If RecTempRs1.RecordCount <= 0 Then
            RecTempRs1.Close()
            RstParameter1.Close()
            Con.Close()
            Exit Function
        End If
        Dim CFLAG As Double

        '*********************************ACNAME CHECK*********************

        If acname > 0 Then
            ' CFLAG counts plan rows posted to the requested account; without at least one, the
            ' account's share is 0 and no rows are processed.
            CFLAG = 0

            If RecTempRs1.RecordCount > 0 Then
                RecTempRs1.MoveFirst()
                Do While Not RecTempRs1.EOF
                    'Check for existence of account
                    If RecTempRs1.Fields("account").Value = acname Then
                        CFLAG = CFLAG + 1
                    End If
                    RecTempRs1.MoveNext()
                Loop
            End If

            If CFLAG = 0 Then
                PmsTaxCal = 0
                RecTempRs1.Close()
                RstParameter1.Close()
                Con.Close()
                Exit Function
            End If
        End If

        '*********************************ACNAME CHECK*********************


        'This handles taxplans that are entirely account dependent (changes rate)
        If Actualrate > 0 Then
            ' A positive Actualrate replaces Rate1 only if at least one plan row is marked
            ' schemewisetaxplan; otherwise the passed rate stands.
            RecTempRs1.MoveFirst()
            Dim UpdateRate As Boolean
            UpdateRate = False
            Do While Not RecTempRs1.EOF
                If RecTempRs1.Fields("schemewisetaxplan").Value > 0 Then
                    UpdateRate = True
                    Exit Do
                End If
                RecTempRs1.MoveNext()
            Loop
            If UpdateRate = True Then Rate1 = Actualrate
        End If

        If RecTempRs1.RecordCount > 0 Then RecTempRs1.MoveFirst()
        Dim TaxInQtyValue As Double
        TaxInQtyValue = 0

        ' Running totals kept across rows: Amount402 is the tax summed so far, Amount403 is a
        ' second running tax figure, Amount401 is Amount402 as of the last row not calculated on
        ' tax, and Amount411 is the first non-zero value of Amount402.
        Do While Not RecTempRs1.EOF
            TaxInQtyValue = RecTempRs1.Fields("TaxInQty").Value
            Amount410 = RecTempRs1.Fields("taxsur").Value
            Amount409 = RecTempRs1.Fields("afterbefore").Value
            Amount408 = RecTempRs1.Fields("taxonrate").Value
            Amount407 = RecTempRs1.Fields("taxonfree").Value
            Amount406 = RecTempRs1.Fields("calculateon").Value
            Amount405 = RecTempRs1.Fields("LessPerOnAmt").Value

            ' taxonrate picks the base: 1 for rate times quantity, 2 for MRP times quantity, 3 for
            ' MRP with this row's percent taken out; taxonfree adds the free quantity to any of
            ' them.
            If Amount408 = 1 Then  'RATE 
                If Amount407 = 0 Then 'free no
                    amountrec = Rate1 * Qty1
                    Amount400 = Rate1 * Qty1
                Else
                    'For Calculation of tax including Free Qty
                    amountrec = Rate1 * (Qty1 + Free1)
                    Amount400 = Rate1 * (Qty1 + Free1)
                End If
                ' A positive ddd is used as the discount amount; otherwise Dis1 percent of the
                ' gross is rounded to two places through Format, e.g. 200 at 10 percent gives
                ' 20.00, and RsDis is then added on top.
                If ddd > 0 Then
                    RateDis = ddd
                Else
                    RateDis = Format(((Amount400 * Dis1) / 100), "#########0.00")
                End If
                If RsDis > 0 Then
                    RateDis = RateDis + RsDis
                End If
            ElseIf Amount408 = 2 Then  'MRP 
                If Amount407 = 0 Then 'free no
                    amountrec = Mrp1 * Qty1
                Else
                    'For Calculation of tax including Free Qty
                    amountrec = Mrp1 * (Qty1 + Free1)
                End If
                RateDis = 0
            ElseIf Amount408 = 3 Then  'RATE-TAX 
                If Amount407 = 0 Then 'free no
                    ' Takes the tax back out of an inclusive MRP: with percent 5, MRP 105 and
                    ' quantity 2, 100/105 × 105 × 2 gives 200.
                    amountrec = (100) / (100 + Val(RecTempRs1.Fields("percent").Value)) * Mrp1 * Qty1
                Else
                    amountrec = (100) / (100 + Val(RecTempRs1.Fields("percent").Value)) * Mrp1 * (Qty1 + Free1)
                End If
                RateDis = 0
            End If

            ' calculateon 2 keeps the plain base, 3 with taxsur 1 adds Amount401, 3 with taxsur 2
            ' uses only Amount401, and any other value adds all tax summed so far (Amount402).
            If Amount406 = 2 Then ' ON RATE
                amountrec = amountrec
            ElseIf Amount406 = 3 And Amount410 = 1 Then 'ON TAX
                amountrec = amountrec + Amount401
            ElseIf Amount406 = 3 And Amount410 = 2 Then 'On Tax(Base)
                amountrec = Amount401
            Else 'On Net 
                amountrec = amountrec + Amount402
            End If

            ' LessPerOnAmt cuts the base by its percent, so 200 with 10 becomes 180.
            If Not Amount405 = 0 Then
                amountrec = amountrec - amountrec * Amount405 / 100
            End If

            ' Addl is a per-unit addition that applies only to rate-based rows.
            If Amount408 = 1 Then
                If Not Addl = 0 Then
                    amountrec = amountrec + Addl * Qty1
                End If
            End If

            If RsDisDis > 0 Then
                RateDis = RateDis - RateDis * RsDisDis / 100
            End If

            'For Calculation of Taxes====================================
            Dim Amount400A As Double
            Amount400A = 0
            DisperRef = 0
            ' When the parameter showkot is 2, KotAmt is added to the taxable amount of every row.
            If RstParameter1.Fields("showkot").Value = 2 Then
                RateAfterDis = amountrec + KotAmt
                RateAfterDis1 = RateAfterDis
            Else
                RateAfterDis = amountrec
                RateAfterDis1 = RateAfterDis
            End If
            ' For taxsur 2, the amount taxed comes from an earlier total rather than from this
            ' row's base: Amount411 when on rate, Amount401 when on tax, Amount403 otherwise.
            If RecTempRs1.Fields("taxsur").Value = 2 Then
                If Amount406 = 2 Then ' ON RATE
                    RateAfterDis1 = Amount411
                ElseIf Amount406 = 3 Then
                    RateAfterDis1 = Amount401
                Else 'On Net
                    RateAfterDis1 = Amount403
                End If
            End If

            ' afterbefore 1 charges the percent on the amount less the discount, and any other
            ' value charges it on the full amount; e.g. 200 less 20 at 5 percent gives 9, and 200
            ' at 5 percent gives 10.
            If RecTempRs1.Fields("afterbefore").Value = 1 Then
                If RecTempRs1.Fields("taxsur").Value = 3 Then
                    ' taxsur 3 rows go into AddTaxOnAddL1 and lower RateAfterDis, but they leave
                    ' Amount402 and DisperRef unchanged, so they add nothing to the returned
                    ' value.
                    Amount400A = Amount403 - Amount400A + (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                    AddTaxOnAddL1 = AddTaxOnAddL1 + (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                    RateAfterDis = RateAfterDis - (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                Else
                    ' A zero TaxInQty charges a percentage; a non-zero TaxInQty is a fixed amount
                    ' per unit, so quantity 2 at 1.5 gives 3, and percent is ignored.
                    If Val(TaxInQtyValue) = 0 Then
                        Amount403 = Amount403 - Amount400A + (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                        Amount402 = Amount402 + (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                        DisperRef = (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                        RateAfterDis = RateAfterDis + (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                    Else
                        Amount403 = Amount403 - Amount400A + Qty1 * RecTempRs1.Fields("TAXINQTY").Value
                        Amount402 = Amount402 + Qty1 * RecTempRs1.Fields("TAXINQTY").Value
                        DisperRef = Qty1 * RecTempRs1.Fields("TAXINQTY").Value
                        RateAfterDis = RateAfterDis + Qty1 * RecTempRs1.Fields("TAXINQTY").Value
                    End If

                End If
            Else
                If RecTempRs1.Fields("taxsur").Value = 3 Then
                    Amount400A = Amount403 - Amount400A + (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                    AddTaxOnAddL1 = AddTaxOnAddL1 + (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                    RateAfterDis = RateAfterDis - (RateAfterDis1 - RateDis) * RecTempRs1.Fields("percent").Value / 100
                Else
                    If Val(TaxInQtyValue) = 0 Then
                        Amount403 = Amount403 - Amount400A + (RateAfterDis1) * RecTempRs1.Fields("percent").Value / 100
                        Amount402 = Amount402 + (RateAfterDis1) * RecTempRs1.Fields("percent").Value / 100
                        DisperRef = (RateAfterDis1) * RecTempRs1.Fields("percent").Value / 100
                        RateAfterDis = RateAfterDis + (RateAfterDis1) * RecTempRs1.Fields("percent").Value / 100
                    Else
                        Amount403 = Amount403 - Amount400A + Qty1 * RecTempRs1.Fields("TAXINQTY").Value
                        Amount402 = Amount402 + Qty1 * RecTempRs1.Fields("TAXINQTY").Value
                        DisperRef = Qty1 * RecTempRs1.Fields("TAXINQTY").Value
                        RateAfterDis = RateAfterDis + Qty1 * RecTempRs1.Fields("TAXINQTY").Value
                    End If

                End If
            End If

            ' Amount411 is set only once, from the first row that leaves a non-zero tax total;
            ' later taxsur 2 rows calculated on rate are charged on that figure.
            If Amount411 = 0 Then
                Amount411 = Amount402
            End If
            ' Rows calculated on tax do not move Amount401, so later rows that use it still see
            ' the total from before those rows.
            If Not Amount406 = 3 Then
                Amount401 = Amount402
            End If

            If RecTempRs1.Fields("taxsur").Value = 1 Then
                RateAfterDis1 = RateAfterDis
            ElseIf RecTempRs1.Fields("taxsur").Value = 3 Then
                RateAfterDis1 = RateAfterDis
            End If


            '****************for tax[Groupwise]*********************
            If RecTempRs1.Fields("account").Value = acname Then
                ' Only the tax of rows posted to acname is summed here; with acname 0 or less,
                ' this figure is not returned.
                amountrec1 = amountrec1 + DisperRef
            End If


            RecTempRs1.MoveNext()
        Loop
        If Con.State = ADODB.ObjectStateEnum.adStateOpen Then
            Con.Close()
            Con = Nothing
        End If

        ' A positive acname returns that account's share; otherwise the total tax of all
        ' non-taxsur-3 rows is returned.
        If acname > 0 Then
            PmsTaxCal = Val(amountrec1)
        Else
            PmsTaxCal = Amount402
        End If
    End Function

    ''' <summary>
    ''' Returns a collection holding the updated stack count under key "1" and the record array
    ''' under key "2", so the caller can reopen this report later with the same choices.
    ''' </summary>
    Public Function K_Report_All_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Errors fall through to the next statement, so a failed form or grid access does not stop
        ' the report.
        On Error Resume Next
        Dim pb As New clsPmsErrorLog
        Dim Con As ADODB.Connection
        Con = New ADODB.Connection
        Con.Open(constring)

        ' Clears the calling form's grid, label and caption before the new report is drawn.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim Rstemp As ADODB.Recordset
        Rstemp = New ADODB.Recordset
        Rstemp = Nothing
        Rstemp = New ADODB.Recordset
        Rstemp.Open("select * from party", Con, ADODB.CursorTypeEnum.adOpenStatic)
        ' The dates are kept in Module1 because the date dialog and the later report steps read
        ' them from there.
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        Dim i As Integer
        Dim DNitem As String
        Dim DNcustomer As Object
        Dim DNAcname As Object
        Dim dd1 As String
        Dim dd2 As String
        Dim DNcategory As String
        Dim DNcategory1 As String
        Dim DNSelMode As String
        Dim DNColWidth As String
        Dim DNSelType As String
        Dim DNHeading As String

        '=======================================================================================================================================
        'DISPLAY REPORT DETAILS
        '=======================================================================================================================================
        '--------------------------------------------------------------------------------------
        ' CHECK WHETHER TO USE RECORDSET OR TO USE SOME REPORT DATE E.G START OF YEAR & TODAY
        '--------------------------------------------------------------------------------------
        Dim Yrecset As ADODB.Recordset
        Dim DNStr As String
        Dim DNdtfrom As Date
        ' When not told to use the preset report dates, missing dates fall back to the company's
        ' year range, and the date dialog is always shown.
        If UseReportDateUniv = False Then
            Yrecset = New ADODB.Recordset
            DNStr = "SELECT yearfrom, yearto,prefix From company"
            Yrecset.Open(DNStr, Con, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date equal to the bare time 12:00:00 AM is the default Date value, so it is
            ' treated as no date.
            If Not VB.IsDate(Module1.cdt1) Or (Module1.cdt1 = "12:00:00 AM") Or (Not VB.IsDate(Module1.cdt2) Or (Module1.cdt2 = "12:00:00 AM")) Then
                Module1.cdt1 = Yrecset.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = Yrecset.Fields("yearto").Value
                Module1.cdt1.AddDays(1)
                DNdtfrom = Yrecset.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            Yrecset.Close()
            ' A dialog result of 5 means the user backed out, so the report ends and the
            ' connection is closed.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                Con.Close()
                Exit Function
            End If
        Else
            ' With preset report dates, the dialog is shown only when a date is missing.
            If Not VB.IsDate(Module1.cdt1) Or (Module1.cdt1 = "12:00:00 AM") Or (Not VB.IsDate(Module1.cdt2) Or (Module1.cdt2 = "12:00:00 AM")) Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    Con.Close()
                    Exit Function
                End If
            End If
        End If
        '--------------------------------------------------------------------------------------

        dd1 = Format(Module1.cdt1, "MM/dd/yyyy")
        ' The month/day/year strings are passed to the report and stored in the record for query
        ' text.
        dd2 = Format(Module1.cdt2, "MM/dd/yyyy")
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2
        If Not VB.IsDate(Module1.cdt1) Then
            Exit Function
        End If
        If Not VB.IsDate(Module1.cdt2) Then
            Exit Function
        End If

        ' The leading "|SL|" marks each string as a fixed pick list; the first list selects
        ' voucher types and the second selects the clearing-date condition.
        DNcategory = "|SL|Money Receipt,Voucher,Journal"
        DNcategory1 = "|SL|Transaction Having Clearing Date,Transaction Not Having Clearing Date,Clearing Date In Range,To Be Deposit/Withdrow Date"
        DNSelMode = "1"
        DNColWidth = "3000"
        DNSelType = "SELECT TYPE"
        DNHeading = "Select Invoice Type Transacted Clearing Date"

        ' Opens the selection form with the two lists; the results are read back from its two
        ' grids below.
        Sk_ModCusparty.Sk_LoadCusparty(DNcategory, 1, DNSelType, DNColWidth, DNSelMode, 1, Con, 0, "", "", DNcategory1, 1, DNSelType, DNColWidth, DNSelMode, 2, Con, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, DNHeading, "", "", False)

        ' Checking reject on the selection form cancels the report.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            Con.Close()
            Exit Function
        End If


        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then Exit Function

        ' Column 1 holds 1 for checked rows, and the checked row numbers are joined as, for
        ' example, "1,3,".
        For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                DNitem = DNitem & i & ","
            End If
        Next i

        ' Checking nothing in the first list selects every row.
        If DNitem = "" Then
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                DNitem = DNitem & i & ","
            Next i
        End If

        ' Removes the trailing comma, so "1,3," becomes "1,3".
        DNitem = Mid(DNitem, 1, Len(DNitem) - 1)

        DNcustomer = Split(DNitem, ",")

        Dim DNcustomer1 As Integer
        ' Only the last checked row of the second list is kept, as a single clearing-date option.
        For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                DNcustomer1 = i
            End If
        Next i

        ' Column 2 of the chosen row supplies the text passed to the report as the account name.
        DNAcname = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(DNcustomer1, 2)

        ' DispStack and DispRecord are ByVal, so the caller sees the new count only through the
        ' returned collection; the record array is shared, so the caller sees the new entry
        ' directly.
        DispStack = DispStack + 1
        ' The record keeps the title, the form, the connection and every choice, in slots 0 to 10,
        ' so the report can be rebuilt without asking again.
        DispRecord(DispStack, 0) = "OTHER REPORT" & "-" & "BANK(CLEAR DATE/TRANS. DATE)|PMS|" & CStr(3)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(Module1.cdt1)
        DispRecord(DispStack, 4) = CStr(Module1.cdt2)
        DispRecord(DispStack, 5) = dd1
        DispRecord(DispStack, 6) = dd2
        DispRecord(DispStack, 7) = DNitem
        DispRecord(DispStack, 8) = DNcustomer
        DispRecord(DispStack, 9) = CStr(DNcustomer1)
        DispRecord(DispStack, 10) = CStr(DNAcname)

        ' The report is built from the chosen types, the clearing-date option and the dates
        ' settled above.
        Call K_Report_All(myform, constring, Module1.cdt1, Module1.cdt2, dd1, dd2, DNitem, DNcustomer, DNcustomer1, CStr(DNAcname), LoginOperator)

        '-------------------------------------------------------------------
        ' Resetting Stack and Record
        '-------------------------------------------------------------------
        retval11.Clear()
        ' retval11 is shared and cleared first, so each call returns only its own stack and
        ' record.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Con.Close()
        Return retval11
    End Function

End Class
