' Builds the pending purchase order report by settling a date range, filling a selection form with
' the companies and products that have orders in that range plus option checkboxes, reading back
' the user's choices, and passing them to one of three report routines. The range comes from the
' passed dates, the company table's yearfrom and yearto, and the date dialog, and is kept in cdt1
' and cdt2, which the queries and routines below use. Sk_LoadCusparty must run before
' SK_FrmCusparty is read, because its four grids and check boxes hold the choices. Each completed
' run pushes its arguments onto DispRecord at the next DispStack slot and returns both through
' retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex


    Public Function As_PurchasePendingOrderReport_220511_main(ByRef myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object

        ' With On Error Resume Next, any failing statement, such as a bad connection string or a
        ' missing field, is skipped and execution carries on, so later steps can run on partial
        ' data.
        On Error Resume Next

        Dim errlog As clsPmsErrorLog = New clsPmsErrorLog()

        'declare sql and recordset variables
        Dim sqlstr, dclauses, wclauses As String
        Dim Tstr As String

        '    'open connection
        Dim ledcon As ADODB.Connection
        '    'open recordsets
        Dim cmprs As ADODB.Recordset
        Dim fromdate As Date

        ledcon = New ADODB.Connection
        ledcon.Open(constring) 'LEDGER MASTER DATA
        ' Clearing the host form's grid and captions first means a cancelled selection leaves an
        ' empty form rather than the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        myform.Label3.Text = ""
        myform.text = ""

        'get from and todates
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            cmprs = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            cmprs.Open(sqlstr, ledcon, ADODB.CursorTypeEnum.adOpenStatic)


            ' A date that is not valid, or that equals the bare time 12:00:00 AM (how an unset
            ' Date compares), makes the company's yearfrom and yearto the default range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = cmprs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = cmprs.Fields("yearto").Value
                cdt1.AddDays(1)
                fromdate = cmprs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cmprs.Close()
            ' On this path the date dialog is shown whether or not the passed dates were usable; a
            ' result of 5 closes the connection and returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                ledcon.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the passed dates are used as they are, and the dialog
            ' appears only when one of them is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    ledcon.Close()
                    Exit Function
                End If

            End If
        End If

        Dim formdate_db, todate_db As String
        ' These strings keep the MM/dd/yyyy order used inside the #...# date literals of the
        ' queries below, and are also passed to the report routines and stored on the DispRecord
        ' stack.
        formdate_db = Format(cdt1, "MM/dd/yyyy")
        todate_db = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        'For Report populate default data
        Tstr = "SELECT pname, pcode FROM (SELECT 'BLANK' AS pname, 0 AS pcode From companyorder " & _
                   "Union SELECT DISTINCT party.pname, companyorder_1.pcode " & _
                   "FROM  (companyorder companyorder_1 INNER JOIN party ON companyorder_1.pcode = party.pcode) " & _
                   " where companyorder_1.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                   ") order by pname"

        ' The company query unions a fixed BLANK row with code 0 with each party that placed an
        ' order in the range, sorted by name. The product query uses right outer joins, so order
        ' lines without a matching product row, and orders without lines, still appear with a null
        ' product name.
        Dim fldcap, fldwid, dispfld, fldcap1, fldwid1, dispfld1, fldcap2, fldsel2, fldwid2, dispfld2, fldcap3, fldsel3, fldwid3, dispfld3 As String

        'field captions for selection
        fldcap = "COMPANY NAME,CODE"
        'field width for selection
        fldwid = "3600"
        'selected fields for display
        dispfld = "0"


        dclauses = "SELECT distinct product.pname, companyorderdetail.pno1 " & _
                        "FROM ((product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) RIGHT OUTER JOIN companyorder ON companyorderdetail.sno = companyorder.sno) " & _
                        " where companyorder.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# order by product.pname"

        'field captions for selection
        fldcap1 = "PRODUCTS NAME,CODE"
        'field width for selection
        fldwid1 = "3600"
        'selected fields for display
        dispfld1 = "0"


        'field captions for selection
        fldcap2 = "INCULDE TRANSFER IN,PURCHASE/TIN INV DATE"
        ' The code below reads rows 1 and 2 of MSHFlexGrid3 and MSHFlexGrid4 for these options,
        ' matching the two comma-separated items in fldcap2 and fldcap3.
        fldsel2 = ""
        'field width for selection
        fldwid2 = "3600"
        'selected fields for display
        dispfld2 = "0"

        'field captions for selection
        fldcap3 = "GORUP BY COMPANY,BATCHWISE"
        fldsel3 = ""
        'field width for selection
        fldwid3 = "3600"
        'selected fields for display
        dispfld3 = "0"

        Dim gridcap4 As String

        gridcap4 = "Select Company / Product Invoice Wise"


        ' Sk_LoadCusparty receives the company query and field settings, the product query, the
        ' two option groups and the ledcon connection; its results are read through SK_FrmCusparty
        ' afterwards.
        Call Sk_LoadCusparty(Tstr, 0, fldcap, fldwid, dispfld, 1, ledcon, 0, "", "Show SuMMary Only", dclauses, 0, fldcap1, fldwid1, dispfld1, 1, ledcon, fldcap2, 1, fldsel2, fldwid2, dispfld2, 1, ledcon, fldcap3, 1, fldsel3, fldwid3, dispfld3, 1, ledcon, "", 0, 0, 0, 0, 0, 0, 0, False, gridcap4, "", "", False)

        ' A ticked cbCheckReject cancels the report and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            ledcon.Close()
            Exit Function
        Else
            'all values are done
            Dim alldisplay As Boolean
            Dim rejdisplay As Boolean
            Dim suppressrwunder As Boolean

            alldisplay = False
            rejdisplay = False
            suppressrwunder = False

            Dim datefield As String
            datefield = "SDATE"

            Dim compstr As String, selectedl As String, selectedf As String
            Dim j As Object, valid As Boolean, totrows As Integer
            valid = False


            '     'selected company for report
            Dim i As Integer
            totrows = 0
            ' A single row means the company grid holds only its header, so there is nothing to
            ' select and the function ends.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                ledcon.Close()
                Exit Function
            End If

            ' A 1 in column 1 marks a ticked row, and column 3 holds its code. Codes are joined
            ' with commas, so ticked rows with codes 12 and 40 give selectedl = "12,40".
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                    If selectedl = "" Then
                        selectedl = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        selectedl = selectedl & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If

                    i = i + 1
                    totrows = totrows + 1
                End If
            Next
            ' When no company is ticked, every row is taken, so an empty selection means all
            ' companies rather than none.
            If totrows = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If selectedl = "" Then
                        selectedl = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        selectedl = selectedl & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If

                    totrows = totrows + 1
                Next
            End If
            compstr = selectedl

            ' i is reset so that the fallback below depends only on product ticks, while totrows
            ' keeps counting across both grids.
            i = 0
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                ledcon.Close()
                Exit Function
            End If

            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 1) = 1 Then
                    If selectedf = "" Then
                        selectedf = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        selectedf = selectedf & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                    totrows = totrows + 1
                    i = i + 1
                End If
            Next
            If i = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If selectedf = "" Then
                        selectedf = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        selectedf = selectedf & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If

                    totrows = totrows + 1
                Next
            End If

            ' An empty product list ends the report with Nothing returned.
            If selectedf = "" Then
                Exit Function
            End If
            Dim sorting As String
            sorting = selectedf
            Dim transferin As Boolean
            ' Row 1 of the first option grid adds transfer-in records; row 2 switches the
            ' filtering date field from SDATE to invdate.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                transferin = True
            End If
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                datefield = "invdate"
            End If
            Dim rejrec As String
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
                rejdisplay = True
            End If
            Dim batchwise As Boolean
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
                batchwise = True
            Else
                batchwise = False
            End If

            Dim Drilled As Boolean

            ' A ticked Check1 selects the summary report, which takes neither the product list nor
            ' rejdisplay.
            If SK_FrmCusparty.Check1.Checked = True Then

                Drilled = True
            Else
                Drilled = False
            End If

            ' The selection form and the connection can be closed here because every choice has
            ' already been copied into local variables.
            SK_FrmCusparty.Close()
            ledcon.Close()

            If Drilled = False Then

                ' DispStack is passed by value, so the new top index reaches the caller only
                ' through retval11. DispRecord is an array, so the slots written here are visible
                ' to the caller directly.
                DispStack = DispStack + 1
                ' Slot 0 holds a label string, and slots 1 to 11 hold the arguments the detail
                ' routines take: form, connection string, formatted and raw dates, company and
                ' product codes, and the three options.
                DispRecord(DispStack, 0) = "PURCHASE ORDER PENDING ORDER|PMS|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = formdate_db
                DispRecord(DispStack, 4) = todate_db
                DispRecord(DispStack, 5) = cdt1
                DispRecord(DispStack, 6) = cdt2
                DispRecord(DispStack, 7) = selectedl
                DispRecord(DispStack, 8) = selectedf
                DispRecord(DispStack, 9) = rejdisplay
                DispRecord(DispStack, 10) = transferin
                DispRecord(DispStack, 11) = datefield

                ' batchwise, taken from row 2 of MSHFlexGrid4, selects the batch-wise variant;
                ' both variants take the same arguments.
                If batchwise = True Then
                    AS_CompanyWise_PendingPurchaseOrder_withbat(myform, constring, formdate_db, todate_db, _
                                                                cdt1, cdt2, selectedl, selectedf, rejdisplay, transferin, datefield, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
                Else
                    AS_CompanyWise_PendingPurchaseOrder_220511(myform, constring, formdate_db, todate_db, _
                                                               cdt1, cdt2, selectedl, selectedf, rejdisplay, transferin, datefield, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
                End If
            Else

                ' The summary entry uses a shorter layout with no product list or rejdisplay, so
                ' transferin and datefield sit in slots 8 and 9 instead of 10 and 11.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "PURCHASE ORDER PENDING ORDER|PMS|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = formdate_db
                DispRecord(DispStack, 4) = todate_db
                DispRecord(DispStack, 5) = cdt1
                DispRecord(DispStack, 6) = cdt2
                DispRecord(DispStack, 7) = selectedl
                DispRecord(DispStack, 8) = transferin
                DispRecord(DispStack, 9) = datefield

                AS_SuMMary_PendingPurchaseOrder_220511(myform, constring, formdate_db, todate_db, _
                                                      cdt1, cdt2, selectedl, transferin, datefield, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            End If


            ' retval11 returns the new stack depth under key "1" and the stack array under key
            ' "2", which the caller needs because DispStack itself was passed by value.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            As_PurchasePendingOrderReport_220511_main = retval11
            Exit Function

        End If


        Exit Function

    End Function

End Class
