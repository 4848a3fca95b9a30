' Gathers a date range and selections for a salesman-wise sale report, runs the report, and
' records the run on a display stack. The dates come from the caller, from the company year range
' or from a date dialog, and are kept in Module1.cdt1 and cdt2. A first selection form picks the
' invoice types, the salesmen, the product-wise option and the load-wise option. When the
' load-wise option is on, a second form picks order numbers from the matching companyorder rows.
' The chosen filters are written into DispRecord and passed to Sk_SalesmanSaleReport_250310, and
' the new stack depth and the array are returned in retval11.
Option Explicit On
Imports EvneVex.SK_ModCusparty
Imports EvneVex.EvneVex
Partial Public Class EvneVex
    Public Function Sk_SalesmanSaleReport_250310_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional letterformat As Integer = 0) As Object
        ' A failing statement is skipped and the next one runs, so a query that fails to open does
        ' not stop the report and later reads still go ahead.
        On Error Resume Next
        Dim Vserror As New clsPmsErrorLog
        Dim Oconn As New ADODB.Connection
        Oconn.Open(constring)
        ' The target form's grid, label and title are emptied before any selection is made, so a
        ' cancelled run still leaves a blank display.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = "" : myform.text = ""
        Dim adorst As New ADODB.Recordset
        Dim qstr As String
        Dim rcount As Integer
        Dim fdate1 As String = ""
        Dim tdate1 As String = ""
        Dim jtype As Integer
        Dim namesalesman As String = ""
        Dim incprodwise As Integer
        Dim prdsale As Integer
        Dim vvs As String
        Dim vstworeportword As String
        Dim fyrom As Date

        Dim typewisesale As Integer
        Dim billtypestr As String
        Dim billtypestr1 As String = ""
        Dim jk As Integer
        Dim salesoption As String
        Dim salesoption1 As String
        Dim fld1 As String = ""
        Dim order1 As String = ""

        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2
        ' When UseReportDateUniv is False the date dialog is always shown, and the company year
        ' range is used to fill the dates only when the passed dates are unset.
        If UseReportDateUniv = False Then
            Dim adorst12 As New ADODB.Recordset
            qstr = "SELECT yearfrom, yearto,prefix From company"
            adorst12.Open(qstr, Oconn, 3, -1)

            ' An unset Date holds midnight of its default day, and the string "12:00:00 AM"
            ' converts to that same value, so this test catches dates the caller never filled.
            If IsDate(Module1.cdt1) = False Or Module1.cdt1 = "12:00:00 AM" _
            Or IsDate(Module1.cdt2) = False Or Module1.cdt2 = "12:00:00 AM" _
            Then

                Module1.cdt1 = adorst12.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)

                Module1.cdt2 = adorst12.Fields("yearto").Value
                Module1.cdt1.AddDays(1)

                fyrom = CType(adorst12.Fields("yearfrom").Value, Date)
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            adorst12.Close()
            ' A dialog result of 5 ends the run: the connection is closed and the function returns
            ' without a result object.
            If Sk_CallDateDialog(constring, 0) = 5 Then Oconn.Close() : Exit Function
        Else
            ' Here the passed dates are kept, and the dialog appears only if either of them is
            ' missing.
            If IsDate(Module1.cdt1) = False Or Module1.cdt1 = "12:00:00 AM" _
            Or IsDate(Module1.cdt2) = False Or Module1.cdt2 = "12:00:00 AM" _
            Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Oconn.Close() : Exit Function
            End If
        End If

        ' The bounds are formatted month first because they go between # delimiters in the
        ' Access-style SQL below. They are read from Module1 after any dialog, not from the
        ' original arguments.
        fdate1 = Format(Module1.cdt1, "MM/dd/yyyy")
        tdate1 = Format(Module1.cdt2, "MM/dd/yyyy")
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2

        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open("Select * From Parameter", Oconn, 3, -1)

        ' Each report word becomes a quoted SQL literal with a trailing hyphen: a SaleReportWord
        ' of INV gives 'INV-', and a null column gives the empty literal ''.
        If Not IsDBNull(adorst.Fields("SaleReportWord").Value) Then
            vvs = "'" & adorst.Fields("SaleReportWord").Value & "-'"
        Else
            vvs = "''"
        End If

        If Not IsDBNull(adorst.Fields("ToutReportWord").Value) Then
            vstworeportword = "'" & adorst.Fields("ToutReportWord").Value & "-'"
        Else
            vstworeportword = "''"
        End If


        If Not IsNothing(adorst) Then
            If adorst.state = 1 Then adorst.Close()
            adorst = Nothing
        End If

        billtypestr = "|SL|DISTRIBUTION,TRANSFEROUT"
        ' Rows 1 and 2 of grid 1 on this form are read as the two invoice-type flags, and grid 2
        ' lists the parties with accounttype 30 as salesmen. Check1 is the product-wise option and
        ' row 1 of grid 3 is the load-wise option.
        Sk_LoadCusparty(billtypestr, 1, "SELECT", 3000, 1, 1, Oconn, 0, "", "INCLUDE PRODUCT WISE SALE DETAIL", "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname", 0, "SALESMAN", 3500, 1, 1, Oconn, "|SL|LOAD WISE SELECTION", 1, "HQtr", 3500, 1, 1, Oconn, "", 0, "", "", "", 0, Nothing, "Saleman Wise Analysis", 1, 1, 0, 1, 0, 0, 1, False, "Select Invoice Type / SalesMan Wise Report", "", "", False)

        ' If the form was rejected, the connection is closed and no later branch runs, so the
        ' function returns no result object.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            prdsale = 0
            Oconn.Close()
        Else
            ' A grid that holds only its header row has no choices to read, so the run stops.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Oconn.Close()
                Exit Function
            End If
            ' Column 1 holds the tick flag. Only row 1 ticked gives 1 (SALE) and only row 2 ticked
            ' gives 2 (TOUT). Both ticked or neither ticked gives 3, so an empty choice means both
            ' types.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    typewisesale = 3
                Else
                    typewisesale = 1

                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    typewisesale = 2
                Else
                    typewisesale = 3
                End If
            End If

            ' jk becomes 5 if any salesman is ticked and salesoption is then YES. Otherwise
            ' salesoption stays empty and every listed salesman is taken.
            jk = 0
            For jtype = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 Step 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(jtype, 1) = 1 Then
                    jk = 5
                    salesoption = "YES"
                    Exit For
                End If
            Next jtype
            For jtype = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 Step 1
                If jk = 0 Or SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(jtype, 1) = 1 Then
                    If namesalesman = "" Then
                        ' The names are built two ways. namesalesman is an SQL IN list with
                        ' apostrophes doubled, so O'Neil and Ray give 'O''Neil','Ray'.
                        ' salesoption1 is the raw names joined by :$:, giving O'Neil:$:Ray.
                        namesalesman = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(jtype, 2), "'", "''") & "'"
                    Else
                        namesalesman = namesalesman & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(jtype, 2), "'", "''") & "'"
                    End If
                    If salesoption1 = "" Then
                        salesoption1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(jtype, 2)
                    Else
                        salesoption1 = salesoption1 & ":$:" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(jtype, 2)
                    End If
                End If
            Next jtype

            If SK_FrmCusparty.Check1.Checked = True Then
                incprodwise = 1
            Else
                incprodwise = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                prdsale = 1
            Else
                prdsale = 0
            End If
            SK_FrmCusparty.Close()

            ' The order selection and the report itself run only when the load-wise option was
            ' ticked. Otherwise only the return value is built.
            If Val(prdsale) > 0 Then
                If typewisesale = 1 Then
                    billtypestr1 = "'SALE'"

                End If

                If typewisesale = 2 Then
                    billtypestr1 = "'TOUT'"

                End If
                If typewisesale = 3 Then
                    billtypestr1 = "'SALE','TOUT'"

                End If

                ' With salesmen ticked, orders are limited to those names through an inner join on
                ' Party. With none ticked, a left join keeps orders that have no matching
                ' salesman.
                If Not LTrim(RTrim(salesoption)) = "" Then

                    adorst = Nothing

                    adorst = New ADODB.Recordset
                    adorst.Open("SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode Where Party.Pname In (" + namesalesman + ") And companyorder.date Between #" & fdate1 & "# And #" & tdate1 & "# And CompanyOrderbilldetails.Type In (" & billtypestr1 & ") Order BY companyorder.sno", Oconn, 3, -1)
                Else

                    adorst = Nothing

                    adorst = New ADODB.Recordset
                    adorst.Open("SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode Where companyorder.date Between #" & fdate1 & "# And #" & tdate1 & "# And CompanyOrderbilldetails.Type In (" & billtypestr1 & ") Order BY companyorder.sno", Oconn, 3, -1)


                End If

                rcount = 0
                ' The recordset is opened static (cursor type 3), so RecordCount gives the real
                ' row count. When the count is zero the second form is skipped, and fld1 and
                ' order1 stay empty.
                rcount = adorst.RecordCount
                If rcount > 0 Then
                    If Not LTrim(RTrim(salesoption)) = "" Then

                        ' The same query text is handed to the second form as its list source, so
                        ' the form lists the rows just counted.
                        billtypestr = "SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode Where Party.Pname In (" + namesalesman + ") And companyorder.date Between #" & fdate1 & "# And #" & tdate1 & "# And CompanyOrderbilldetails.Type In (" & billtypestr1 & ") Order BY companyorder.sno"

                    Else

                        billtypestr = "SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode Where companyorder.date Between #" & fdate1 & "# And #" & tdate1 & "# And CompanyOrderbilldetails.Type In (" & billtypestr1 & ") Order BY companyorder.sno"


                    End If


                    Sk_LoadCusparty(billtypestr, 0, "LOAD-BILL NO", 3000, 1, 1, Oconn, 0, "", "", "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname", 0, "SALESMAN", 3500, 1, 1, Oconn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / SalesMan Wise Report", "", "", False)


                    If SK_FrmCusparty.cbCheckReject.Checked = True Then
                        Oconn.Close()
                        Exit Function
                    Else

                        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                            Oconn.Close()
                            Exit Function
                        End If
                        jk = 0
                        ' As with the salesmen, the ticked orders are taken, or every order if
                        ' none is ticked. order1 is a plain comma list such as 12,15,20.
                        For jtype = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 Step 1
                            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jtype, 1) = 1 Then
                                jk = 5

                                Exit For
                            End If
                        Next jtype
                        For jtype = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 Step 1
                            If jk = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jtype, 1) = 1 Then
                                If order1 = "" Then
                                    order1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jtype, 2)
                                Else
                                    order1 = order1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jtype, 2)
                                End If
                            End If
                        Next jtype
                        ' fld1 takes only the ticked salesmen from this form, each wrapped in
                        ' quotes. With none ticked it stays empty rather than listing everyone.
                        For jtype = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 Step 1
                            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(jtype, 1) = 1 Then
                                If fld1 = "" Then
                                    fld1 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(jtype, 2) & "'"
                                Else
                                    fld1 = fld1 & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(jtype, 2) & "'"
                                End If
                            End If
                        Next jtype

                        SK_FrmCusparty.Close()

                    End If

                End If
                If Not IsNothing(adorst) Then
                    If adorst.state = 1 Then adorst.Close()
                    adorst = Nothing
                End If
                ' DispStack is passed by value, so the raised depth reaches the caller only
                ' through retval11. DispRecord is an array, so the writes into its elements are
                ' seen by the caller directly.
                DispStack = DispStack + 1
                ' Slot 0 holds the caption, and slots 1 to 15 hold the values passed to the report
                ' call below, in the same order.
                DispRecord(DispStack, 0) = " SalesMan Summary" + "|" + "PMS" + "|" + CStr(3)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(Module1.cdt1)
                DispRecord(DispStack, 4) = CStr(Module1.cdt2)
                DispRecord(DispStack, 5) = fdate1
                DispRecord(DispStack, 6) = tdate1
                DispRecord(DispStack, 7) = fld1
                DispRecord(DispStack, 8) = order1
                DispRecord(DispStack, 9) = CStr(typewisesale)
                DispRecord(DispStack, 10) = salesoption1
                DispRecord(DispStack, 11) = namesalesman
                DispRecord(DispStack, 12) = salesoption
                DispRecord(DispStack, 13) = CStr(prdsale)
                DispRecord(DispStack, 14) = vvs
                DispRecord(DispStack, 15) = vstworeportword

                ' incprodwise is passed to the report but is not stored in the stack record.
                Sk_SalesmanSaleReport_250310(myform, constring, Module1.cdt1, Module1.cdt2, fdate1, tdate1, fld1, order1, typewisesale, salesoption1, namesalesman, salesoption, prdsale, vvs, vstworeportword, LoginOperator, incprodwise)
            End If

            ' retval11 is not declared in this method, so it keeps its contents between calls. It
            ' is cleared first so that keys "1" and "2" can be added again.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Oconn.Close()
            Sk_SalesmanSaleReport_250310_Main = retval11
        End If
    End Function
End Class
