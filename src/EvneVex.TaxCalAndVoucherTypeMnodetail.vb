' Computes line-item tax from a configured tax plan and drives the multi-type voucher register
' report. TaxCal reads the plan's rows in their stored order and carries running tax totals from
' row to row, so later rows can tax earlier tax. SK_VoucherTypeMnodetail_Main settles the report
' period in the class fields cdt1 and cdt2, lets the user pick voucher types and groups, then
' pushes a record onto the caller's display stack before calling SK_VoucherTypeMnodetail.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex


    ''' <summary>
    ''' Returns the total tax for one item when acname is 0 or less, or only the tax from plan rows
    ''' posted to account acname when it is positive. Rate1, Mrp1, Qty1 and Free1 give the base
    ''' amount; Dis1 (a percent), ddd and RsDis (flat amounts) give the discount.
    ''' </summary>
    Function TaxCal(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Object, ByVal acname As Integer, ByVal ddd As Double, ByVal RsDis As Double) As Object

        ' Any failing statement is skipped and execution carries on at the next one, so a bad
        ' connection or field read does not raise to the caller.
        On Error Resume Next


        Dim k As clsPmsErrorLog

        k = New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        Dim RSA As New ADODB.Recordset

        Dim a3 As Double
        Dim tpscal As Double
        Dim taxamt1 As Double
        Dim taxamt2 As Double
        Dim bef1 As Double
        Dim bef2 As Double
        Dim bef3 As Double
        Dim ssval, staxval, taxon, calat, aval, btons As Object
        Dim calon As Double
        Dim bef As Double
        Dim blessper As Double
        Dim blessdis As Double
        Dim divby As Double
        Dim taxamt As Double
        Dim newfreet21 As Double
        Dim btotind As Integer

        conn.Open(constring)
        btons = 0
        tpscal = 0
        a3 = 0
        calat = 0
        taxamt2 = 0
        RSA = Nothing
        RSA = CreateObject("ADODB.Recordset")
        ' Trimming and doubling single quotes keeps the plan name intact inside the SQL literal.
        ' The static cursor makes RecordCount return the real row count, which the checks below
        ' rely on.
        RSA.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", conn, CursorTypeEnum.adOpenStatic)
        ' An unknown plan exits without assigning TaxCal, so the caller gets Nothing rather than
        ' 0.
        If RSA.RecordCount <= 0 Then
            RSA.Close()
            conn.Close()
            Exit Function
        End If
        ' When one account is asked for but no row of the plan posts to it, the result is 0 and no
        ' tax is worked out.
        If acname > 0 Then
            btotind = 0
            If RSA.RecordCount > 0 Then
                RSA.MoveFirst()

                Do Until RSA.EOF
                    If RSA.Fields("account").Value = acname Then
                        btotind = btotind + 1
                    End If
                    RSA.MoveNext()
                Loop
            End If
            If btotind = 0 Then
                TaxCal = 0
                RSA.Close()
                conn.Close()
                Exit Function
            End If
        End If
        If RSA.RecordCount > 0 Then
            RSA.MoveFirst()
        End If

        ' taxamt1 and taxamt2 persist across iterations, so each row sees the tax added by the
        ' rows before it in orderby order.
        Do Until RSA.EOF
            staxval = RSA.Fields("taxsur").Value
            ssval = RSA.Fields("afterbefore").Value
            btons = RSA.Fields("taxonrate").Value
            newfreet21 = RSA.Fields("taxonfree").Value
            calat = RSA.Fields("calculateon").Value
            blessper = RSA.Fields("LessPerOnAmt").Value

            ' taxonrate picks the base: 1 uses the selling rate, 2 uses MRP, and 3 takes the tax
            ' out of MRP. taxonfree adds the free quantity to the quantity.
            If btons = 1 Then
                If newfreet21 = False Then
                    calon = Rate1 * Qty1
                    taxon = Rate1 * Qty1
                Else
                    calon = Rate1 * (Qty1 + Free1)
                    taxon = Rate1 * (Qty1 + Free1)
                End If
                If ddd > 0 Then
                    divby = ddd
                Else
                    ' Without a flat discount ddd, the discount is Dis1 percent of the base,
                    ' rounded to two decimals. Example: rate 100, qty 2, Dis1 10 gives divby
                    ' 20.00.
                    divby = Format((taxon * Dis1) / 100, "#########0.00")
                End If
                ' A flat rupee discount is added on top of either form of discount.
                If RsDis > 0 Then divby = divby + RsDis


            ElseIf btons = 2 Then
                If newfreet21 = False Then
                    calon = Mrp1 * Qty1
                Else
                    calon = Mrp1 * (Qty1 + Free1)
                End If
                divby = 0

            ElseIf btons = 3 Then
                If newfreet21 = False Then
                    ' Backs the row's own percent out of MRP. Example: percent 12, MRP 112, qty 1
                    ' gives 100 / 112 × 112 = 100.
                    calon = (100 / (100 + Val(RSA.Fields("percent").Value))) * Mrp1 * Qty1
                Else
                    calon = (100 / (100 + Val(RSA.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1)
                End If
                divby = 0

            End If
            ' calculateon 2 keeps the bare base, and 3 with taxsur 2 uses only the tax so far. Any
            ' other case adds the earlier tax to the base.
            If calat = 2 Then
                calon = calon
            ElseIf calat = 3 And staxval = 1 Then
                calon = calon + taxamt2
            ElseIf calat = 3 And staxval = 2 Then
                calon = taxamt2
            Else
                calon = calon + taxamt1
            End If
            ' LessPerOnAmt cuts the base by that percent before tax, e.g. 10 on 200 leaves 180.
            If blessper <> 0 Then
                calon = calon - ((calon * blessper) / 100)
            End If

            ' The additional per-unit amount is added only for rate-based rows.
            If btons = 1 Then
                If Addl <> 0 Then
                    calon = calon + (Addl * Qty1)
                End If
            End If

            If blessdis > 0 Then
                divby = divby - ((divby * blessdis) / 100)
            End If
            bef3 = 0

            bef2 = 0
            tpscal = 0
            bef1 = calon
            bef = bef1

            ' Rows with a zero percent add nothing and do not count toward an account's share.
            If Val(RSA.Fields("percent").Value) <> 0 Then
                ' A taxsur 2 row is a surcharge: its base becomes tax already accumulated (taxamt2
                ' under calculateon 3, taxamt1 otherwise) instead of the item amount.
                If RSA.Fields("taxsur").Value = 2 Then
                    If calat = 2 Then
                        bef = bef2
                    ElseIf calat = 3 Then
                        bef = taxamt2
                    Else
                        bef = taxamt1
                    End If
                End If
                ' afterbefore 1 taxes the amount after the discount divby. Otherwise the full base
                ' is taxed, except for taxsur 3 rows, which subtract the discount in both
                ' branches.
                If RSA.Fields("afterbefore").Value = 1 Then
                    ' taxsur 3 rows are deductions: they go into bef3 and taxamt and reduce calon,
                    ' but never reach taxamt2 or the returned value.
                    If RSA.Fields("taxsur").Value = 3 Then
                        bef3 = bef3 + ((bef - divby) * RSA.Fields("percent").Value / 100)
                        taxamt = taxamt + ((bef - divby) * RSA.Fields("percent").Value / 100)
                        calon = calon - ((bef - divby) * RSA.Fields("percent").Value / 100)

                    Else
                        ' Example: base 200, discount 20, percent 5, afterbefore 1 adds (200 − 20)
                        ' × 5 / 100 = 9. A later taxsur 2 row of 10 percent with afterbefore 0
                        ' then adds 9 × 10 / 100 = 0.9, giving 9.9 in total.
                        taxamt1 = taxamt1 + ((bef - divby) * (RSA.Fields("percent").Value) / 100)
                        taxamt2 = taxamt2 + ((bef - divby) * (RSA.Fields("percent").Value) / 100)
                        ' tpscal holds only this row's tax. It is reset to 0 each row, so a
                        ' deduction row adds nothing to an account's share.
                        tpscal = ((bef - divby) * RSA.Fields("percent").Value) / 100

                        calon = calon + ((bef - divby) * RSA.Fields("percent").Value / 100)

                    End If
                Else
                    If RSA.Fields("taxsur").Value = 3 Then
                        bef3 = bef3 + ((bef - divby) * RSA.Fields("percent").Value / 100)
                        taxamt = taxamt + ((bef - divby) * RSA.Fields("percent").Value / 100)
                        calon = calon - ((bef - divby) * RSA.Fields("percent").Value / 100)
                    Else
                        taxamt1 = taxamt1 + ((bef) * (RSA.Fields("percent").Value) / 100)
                        taxamt2 = taxamt2 + ((bef) * (RSA.Fields("percent").Value) / 100)

                        tpscal = ((bef) * RSA.Fields("percent").Value) / 100

                        calon = calon + ((bef) * RSA.Fields("percent").Value / 100)

                    End If
                End If
                If a3 = 0 Then
                    a3 = taxamt2
                End If
                If calat <> 3 Then
                    bef1 = taxamt2
                End If
                If RSA.Fields("taxsur").Value = 1 Then
                    bef = calon
                ElseIf RSA.Fields("taxsur").Value = 3 Then
                    bef = calon
                End If
                ' Only rows whose account matches acname add to aval, which is the value returned
                ' when an account is asked for.
                If RSA.Fields("account").Value = acname Then
                    aval = aval + tpscal
                End If

            End If

            RSA.MoveNext()
        Loop
        If IsNothing(RSA) = False Then
            If RSA.State = 1 Then RSA.Close()
            RSA = Nothing
        End If
        If IsDBNull(taxamt2) Then taxamt2 = 0
        ' An account request returns the summed share; otherwise the running total taxamt2 is
        ' returned.
        If acname > 0 Then
            If conn.State = 1 Then conn.Close()
            TaxCal = Val(aval)
        Else

            If conn.State = 1 Then conn.Close()
            TaxCal = taxamt2
        End If
        Exit Function

    End Function

    ''' <summary>
    ''' Shows the voucher register for the chosen voucher types and groups. It returns retval11,
    ''' holding the new stack depth and record array, or Nothing when the user cancels, rejects or
    ''' nothing is found.
    ''' </summary>
    Function SK_VoucherTypeMnodetail_Main(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        On Error Resume Next
        Dim k As clsPmsErrorLog
        k = New clsPmsErrorLog
        Dim conn As New ADODB.Connection

        conn.Open(constring)
        ' Clears the target form's grid, label and title before any prompt, so an early exit
        ' leaves it empty.
        myForm.mshflexgrid1.Rows = 0
        myForm.mshflexgrid1.Cols = 0
        myForm.label3.text = ""
        myForm.text = ""

        Dim b3, curcdt2, curaccno As String
        Dim rowindex As Integer
        Dim Temp1 As Date
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset

        Dim i As Integer

        b3 = ""
        curaccno = ""

        ' cdt1 and cdt2 are class fields, so the period chosen here stays set for other code in
        ' the class.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rssid As New ADODB.Recordset
            Dim sysdate As String

            sysdate = "SELECT yearfrom, yearto,prefix From company"
            rssid.Open(sysdate, conn, CursorTypeEnum.adOpenStatic)
            ' A value that is not a date, or that is midnight with no date part, counts as missing
            ' and is replaced by the company's financial year.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rssid.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rssid.Fields("yearto").Value
                cdt1.AddDays(1)
                Temp1 = rssid.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssid.Close()
            ' A dialog result of 5 means the user backed out, so nothing is shown.
            If SK_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim t1, t2 As String
        ' MM/dd/yyyy is the order that the #…# date literals in the query below expect.
        t1 = Format(cdt1, "MM/dd/yyyy")
        t2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not (IsDate(cdt1)) Then Exit Function
        If Not (IsDate(cdt2)) Then Exit Function

        Dim fildname, fildsize, fildtyp, rpttil, BGLaccNo1, vchtype2, BGrpName2, BGLaccNo2 As String
        Dim totl As Integer
        totl = 0

        ' Offers only the voucher types that actually occur in Mjournal within the period.
        vchtype2 = "SELECT Distinct Type As vchtype From Mjournal Where mdate between #" & t1 & "# And #" & t2 & "#"
        BGLaccNo1 = "1"
        fildsize = "1200"
        fildtyp = "3000"
        rpttil = "Voucher Name"
        BGrpName2 = "select groupname, groupaccno from groupaccount order by groupname"
        BGLaccNo2 = "1"
        fildsize = "1200"
        fildtyp = "3000"
        fildname = "Group Name,Gno"
        rpttil = "Select Voucher Type Accounts Wise Report"
        ' Opens the selection form with voucher types in its first grid and groups in its second.
        SK_LoadCusparty(vchtype2, 0, rpttil, fildtyp, BGLaccNo1, 1, conn, 0, "", "", BGrpName2, 0, fildname, fildsize, BGLaccNo2, 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rpttil, "", "", False)

        ' When the reject box is ticked, nothing is collected and the function only closes the
        ' connection.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' A grid holding just its header row has nothing to choose, so the report is skipped.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                conn.Close()
                Exit Function
            End If

            rowindex = 0

            ' Rows with 1 in column 1 are ticked. Their column 2 voucher types are quoted and
            ' joined, e.g. 'Sales','Receipt', ready for an SQL IN list.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If curaccno = "" Then
                        curaccno = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        curaccno = curaccno & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If

                    totl = totl + 1
                    rowindex = rowindex + 1
                End If
            Next
            ' Ticking nothing means all listed voucher types are used.
            If rowindex = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If curaccno = "" Then
                        curaccno = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        curaccno = curaccno & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If

                    totl = totl + 1

                Next

            End If

            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                conn.Close()
                Exit Function
            End If

            rowindex = 0

            ' Group numbers from column 3 are joined unquoted. If none are ticked, every group is
            ' taken.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then

                    If curcdt2 = "" Then
                        curcdt2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        curcdt2 = curcdt2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If

                    totl = totl + 1
                    rowindex = rowindex + 1
                End If
            Next
            If rowindex = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If curcdt2 = "" Then
                        curcdt2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        curcdt2 = curcdt2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If

                    totl = totl + 1
                Next
            End If

            ' curcdt2 starts as Nothing, which VB treats as equal to "", so no group numbers at
            ' all leads here.
            If curcdt2 = "" Then
                MsgBox("No Voucher Found...,Exiting!!")
                conn.Close()
                Exit Function

            Else
                SK_FrmCusparty.Close()
                ' The record in slot 0 names the report, and slots 1 to 8 keep the form,
                ' connection string, dates and selections. Together they describe enough to
                ' rebuild this view.
                DispStack = DispStack + 1

                DispRecord(DispStack, 0) = "OTHER REPORT-MULTI TYPE VOUCHER REGISTER|PMS|3"
                DispRecord(DispStack, 1) = myForm
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = cdt1
                DispRecord(DispStack, 4) = cdt2
                DispRecord(DispStack, 5) = t1
                DispRecord(DispStack, 6) = t2
                DispRecord(DispStack, 7) = curaccno
                DispRecord(DispStack, 8) = curcdt2
                SK_VoucherTypeMnodetail(myForm, constring, cdt1, cdt2, t1, t2, curaccno, curcdt2, LoginOperator)

                ' DispStack is passed by value, so the caller sees the new depth only through this
                ' returned collection.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                conn.Close()
                Return retval11
            End If


        End If

        If conn.State = 1 Then conn.Close()
    End Function
End Class
