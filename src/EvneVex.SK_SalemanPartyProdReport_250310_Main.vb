' Two report helpers share this partial class. ProfitMarginWTax2 prices one proposal line and
' prefers the stock net rate of the matching batch over the line rate. It then adds the given tax
' amount and walks the rows of the named tax plan to turn that gross into a margin base.
' SK_SalemanPartyProdReport_250310_Main is the entry point for the salesman/HQtr/party/product
' report: it settles the date range, runs up to three selection dialogs through Sk_LoadCusparty
' and the shared SK_FrmCusparty form, turns the ticks into filter strings, records them on the
' DispRecord stack and hands them to SK_SalemanPartyProdReport_250310. The class-level cdt1, cdt2
' and retval11 carry the dates and the returned collection between these steps.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class EvneVex

    '------------TAX PROFIT MARGIN--------------'
    '- FOR PROPOSAL DETAIL(DESC.,BATCH,QTY,R ,F,DIS)
    Public Function ProfitMarginWTax2(ByVal constring As ADODB.Connection, ByVal ppno1 As Object, ByVal Mrp1 As Object, ByVal Rate1 As Object, ByVal Qty1 As Object, ByVal Free1 As Object, ByVal Dis1 As Object, ByVal disamt As Object, ByVal Batch1 As Object, ByVal TaxPlan As Object, ByVal TaxAmt As Object)
        ' Computes a margin figure for one line: a net amount, taken from quantity, rate and
        ' discount or from the stock net rate when the batch is found, plus TaxAmt, then reduced
        ' according to the taxplan rows named by TaxPlan. Any runtime error jumps to PMErr.
        On Error GoTo PMErr
        Dim PmsErrorLog As New clsPmsErrorLog
        Dim rst16 As New ADODB.Recordset 'For Taxplan
        Dim Rstpro As New ADODB.Recordset
        Dim netamt As Double
        Dim amount As Double
        Dim vt1 As Double
        Dim extra1 As Double
        Dim vt3 As Double
        Dim Pm1 As Double
        Dim Taxabl As Double
        Dim pmp1 As Double
        Dim pmp2 As Double
        netamt = 0
        ' Starting value from the line itself, e.g. 10 units at rate 50 with a discount of 20
        ' gives 480.
        netamt = (Qty1 * Rate1) - disamt
        '----Everything is Based on Batch1--------'
        Rstpro = Nothing
        Rstpro = New ADODB.Recordset
        ' Str$ puts a leading space before positive numbers, which the trims remove; quotes in the
        ' batch number are doubled so the SQL literal stays intact.
        Rstpro.Open("select stock.* from stock where pno1=" & LTrim$(RTrim(Str$(ppno1))) & " and batchno='" & Replace(LTrim$(Batch1), "'", "''") & "'", constring, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If Rstpro.RecordCount > 0 Then
            ' When the product and batch exist in stock, the line value is replaced: free units
            ' are now priced too, and the rate and discount no longer count, e.g. 10 sold plus 2
            ' free at a net rate of 40 gives 480. A null net rate makes this 0.
            netamt = (Qty1 + Free1) * IIf(Not IsDBNull(Rstpro!netrate.Value), Rstpro!netrate.Value, 0)
        End If
        If Not IsNothing(Rstpro) Then
            If Rstpro.State = 1 Then Rstpro.Close()
            Rstpro = Nothing
        End If
        vt1 = TaxAmt
        vt3 = netamt + vt1
        amount = 0
        ' extra1 keeps its default 0 here, so amount is the net amount plus TaxAmt.
        amount = (vt3) - (extra1)

        rst16 = Nothing
        rst16 = New ADODB.Recordset
        ' Reads the component rows of the named tax plan; the loop below depends on the order they
        ' come back in, since reimbursable rows take tax off one after another.
        rst16.Open("select taxplan.* from taxplan where taxname = '" & Replace(LTrim$(TaxPlan), "'", "''") & "'", constring, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rst16.RecordCount > 0 Then
            rst16.MoveFirst()
        End If
        ' Taxabl keeps the gross before any reductions so a -1 row can return it unchanged.
        Taxabl = amount
        pmp2 = 0
        pmp1 = 0

        ' If the plan has no rows the loop is skipped and the function returns 0. With several
        ' rows, a 0 or -1 row overwrites pmp1, so the last such row decides, while reimbursable 1
        ' rows add to it.
        Do While Not rst16.EOF
            If rst16!reimbursable.Value = 0 Then 'if taxitem is not reimbursable
                ' Non-reimbursable component: the result is the current amount less the given tax
                ' amount, and amount may already be reduced by earlier reimbursable rows.
                pmp1 = amount - TaxAmt
            ElseIf rst16!reimbursable.Value = 1 Then
                'like slabwise for combination of ed and cst

                amount = amount - pmp2 'it is the amount to be deducted with the new taxitem

                Pm1 = rst16!percent.Value
                ' Backs the component's tax out of a tax-inclusive figure. Example: amount 1180
                ' with percent 18 gives 118000 / 118 = 1000. A following reimbursable row at 2
                ' percent would first reduce amount by that 1000 to 180, then add 18000 / 102,
                ' about 176.47, to pmp1.
                pmp2 = ((amount * 100) / (Pm1 + 100))  ' ed taxvalue
                pmp1 = pmp1 + pmp2

            ElseIf rst16!reimbursable.Value = -1 Then
                ' Passes the gross amount through unchanged.
                pmp1 = Taxabl
            End If
            rst16.MoveNext()
        Loop
        If Not IsNothing(rst16) Then
            If rst16.State = 1 Then rst16.Close()
            rst16 = Nothing
        End If
        ProfitMarginWTax2 = pmp1
        Exit Function
PMErr:
        ' Captured first so the exception thrown below is the original error reported by Err.
        Dim pmEx As Exception = Err.GetException()
        PmsErrorLog.pmsRuntimeExceptionTracker(Err, "EvneVex", True)
        ' After logging, the error is passed on to the caller so no partial margin is returned.
        Throw pmEx
    End Function

    ''' <summary>
    ''' Builds the salesman/HQtr/party/product report for myform: it resolves dates, collects
    ''' choices through SK_FrmCusparty dialogs, runs the report, and returns retval11 holding the
    ''' new stack depth under key "1" and the DispRecord array under key "2". It returns early,
    ''' after closing its own connection, when a date dialog returns 5 or any selection dialog is
    ''' rejected.
    ''' </summary>
    Public Function SK_SalemanPartyProdReport_250310_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every runtime error in this function is skipped and the next statement runs, so nothing
        ' here throws to the caller.
        On Error Resume Next
        Dim cnt101 As ADODB.Connection
        Dim PmsErrorLog As New clsPmsErrorLog
        Dim s As String
        Dim cnt As String
        ' Opened here and closed before every return below; it is passed to each dialog and used
        ' for the company lookup.
        cnt101 = New ADODB.Connection
        cnt101.Open(constring)
        ' Clears the target form's grid and captions before the report fills them.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        ' Copied into the class-level cdt1 and cdt2, which the rest of the function reads for the
        ' date range.
        cdt1 = cddt1
        cdt2 = cddt2

        ' Without the universal report date, a missing start or end date (not a date, or the
        ' midnight default) falls back to the company's year range before the date dialog opens;
        ' with it, the dialog appears only when a date is missing.
        If UseReportDateUniv = False Then
            Dim Rstcompany As Recordset

            Rstcompany = New Recordset
            s = "SELECT yearfrom, yearto,prefix From company"
            Rstcompany.Open(s, cnt101, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = Rstcompany!Yearfrom.Value
                cdt1.AddDays(-1)
                cdt2 = Rstcompany!Yearto.Value
                cdt1.AddDays(1)
                Dim yrfrom As Date
                yrfrom = Rstcompany!Yearfrom.Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rstcompany.Close()
            ' A dialog result of 5 ends the function without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnt101.Close()
                Exit Function
            End If

        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnt101.Close()
                    Exit Function
                End If
            End If
        End If

        Dim strdt1 As String
        Dim strdt2 As String
        ' Month-first text copies of the range, passed to the report and stored in DispRecord
        ' columns 3 and 4.
        strdt1 = Format(cdt1, "MM/dd/yyyy")
        strdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim c1 As String
        Dim c2 As String
        Dim c3 As String
        Dim t1 As String
        Dim criteriy1 As String
        Dim criteriy2 As String
        Dim criteriy3 As String
        Dim criteriy4 As String
        Dim criteriy5 As String
        Dim criteriy6 As String
        Dim criteriy7 As String
        Dim criteria As String
        Dim retbywhat1 As String
        Dim retbywhat2 As String
        Dim rettbylevel As Integer
        Dim retbywhatparty As String
        Dim retbywhatproduct As String
        Dim cnt10 As String
        Dim cnt19 As String
        Dim retstring As String
        Dim SalesManParty As String
        ' Configuration for the first dialog: two invoice-type choices, the salesman list
        ' (accounttype 30 parties), the district (HQtr) list and the three report levels listed in
        ' cnt19, each with its own width and flag strings.
        c1 = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        SalesManParty = "SELECT"
        c2 = "3000"
        c3 = "1"
        cnt = "Select Party.Pname From Party Where Party.accounttype = 30 Order By Party.Pname"
        t1 = "SALESMAN"
        Dim headstring As String
        criteriy1 = "3500"
        criteriy2 = "1"
        cnt10 = "Select Districtname From District Order By Districtname"
        headstring = "HQtr"
        criteriy3 = "3500"
        criteriy4 = "1"
        cnt19 = "|SL|PARTY WISE,PRODUCT WISE,HQtr/PRODUCT WISE"
        criteriy5 = "SELECT"
        criteriy6 = "3500"
        criteriy7 = "1"
        criteria = "Select Invoice Type/SalesMan/HQtr Wise Report"
        Sk_LoadCusparty(c1, 1, SalesManParty, c2, c3, 1, cnt101, 0, "", "GROUP BY SALESMAN", cnt, 0, t1, criteriy1, criteriy2, 1, cnt101, cnt10, 0, headstring, criteriy3, criteriy4, 1, cnt101, cnt19, 1, criteriy5, criteriy6, criteriy7, 2, cnt101, "", 0, 0, 0, 0, 0, 0, 0, False, criteria, "", "", False)
        ' Rejecting the dialog abandons the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnt101.Close()
            Exit Function
        End If
        Dim retchkby As Integer
        Dim u, retchkgroupby1 As Integer
        Dim retchkgroupby2 As Integer
        retchkby = 0

        ' Rows 1 and 2 of MSHFlexGrid1 count as ticked when their text is 1; exactly one ticked
        ' gives 1 or 2, and both or neither give 3.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                retchkby = 3
            Else
                retchkby = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                retchkby = 2
            Else
                retchkby = 3
            End If
        End If

        ' Ticked rows of MSHFlexGrid2 become a quoted, comma-separated list with inner quotes
        ' doubled, e.g. rows AB and C'D give 'AB','C''D'. The list stays empty when nothing is
        ' ticked.
        For u = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(u, 1) = 1 Then
                If retbywhat1 = "" Then
                    retbywhat1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(u, 2), "'", "''") & "'"
                Else
                    retbywhat1 = retbywhat1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(u, 2), "'", "''") & "'"
                End If
            End If
        Next u

        ' Same list building for MSHFlexGrid3, stored in retbywhat2.
        For u = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(u, 1) = 1 Then
                If retbywhat2 = "" Then
                    retbywhat2 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(u, 2), "'", "''") & "'"
                Else
                    retbywhat2 = retbywhat2 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(u, 2), "'", "''") & "'"
                End If
            End If
        Next u

        ' The three rows give level 1, 2 or 3; the checks run in order, so if more than one row is
        ' ticked the last one wins, and with none ticked rettbylevel stays 0, neither selection
        ' step below runs and retstring stays empty.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            rettbylevel = 1
        End If

        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
            rettbylevel = 2
        End If

        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then
            rettbylevel = 3
        End If
        ' Check1 on this first dialog becomes retchkgroupby1, passed to the report and stored in
        ' column 14.
        If SK_FrmCusparty.Check1.Checked = True Then
            retchkgroupby1 = 1
        Else
            retchkgroupby1 = 0
        End If
        ' Every value is read from the form before it is closed, since the next Sk_LoadCusparty
        ' call loads the same form again.
        SK_FrmCusparty.Close()
        ' Level 1 asks for parties first; levels 2 and 3 ask for products first.
        If rettbylevel = 1 Then
            cnt = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) Order By Party.Pname"
            c1 = "P.CODE,PARTY NAME,HQtr,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
            c2 = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
            c3 = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"
            criteria = "Select Party Wise Report"

            Sk_LoadCusparty(cnt, False, c1, c2, c3, 1, cnt101, 1, "", "PRODUCT SELECTION", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, criteria, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cnt101.Close()
                Exit Function
            End If
            Dim tickflagpro As Integer
            tickflagpro = 0
            ' tickflagpro becomes 5 as soon as any row is ticked; if none is ticked, every listed
            ' party is taken.
            For u = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 1) = 1 Then
                    tickflagpro = 5
                    Exit For
                End If
            Next
            ' Party codes from column 2 are joined without quotes, e.g. codes 12 and 15 give
            ' "12,15" and the filter "Party.Pcode In (12,15)".
            For u = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If tickflagpro = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 1) = 1 Then
                    If retbywhatparty = "" Then
                        retbywhatparty = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 2)
                    Else
                        retbywhatparty = retbywhatparty & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 2)
                    End If
                End If
            Next


            ' A tick on Check1 here asks for a second, narrowing selection of the other kind
            ' below.
            If SK_FrmCusparty.Check1.Checked = True Then
                retchkgroupby2 = 1
            End If
            SK_FrmCusparty.Close()
            retstring = "Party.Pcode In (" & retbywhatparty & ")"
        ElseIf rettbylevel = 2 Or rettbylevel = 3 Then
            c1 = "NO,PRODUCT NAME,PNO,PACKING,GROUP,COMPANY"
            c2 = "1000,3000,2000,1000,2000,3000,2000"
            c3 = "1,1,1,7,1,1,1"
            ' Product list joined to its maker's party name, with packing shown as Pack1 X Pack2.
            cnt = "SELECT Product.Pno1 As Pno1,Product.Pname As Product,Product.Pno As Pno,Str(Product.Pack1) + ' X ' + Str(Product.Pack2) As Packing,Product.Groupname As Groupname,Party.Pname As Company From Product LEFT JOIN Party On Product.Company = Party.Pcode Order By Product.Pname"
            criteria = "Select Product Wise Report"
            Sk_LoadCusparty(cnt, False, c1, c2, c3, 1, cnt101, 1, "", "PARTY SELECTION", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, criteria, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cnt101.Close()
                Exit Function
            End If
            Dim tickflagpro As Integer
            tickflagpro = 0
            For u = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 1) = 1 Then
                    tickflagpro = 5
                    Exit For
                End If
            Next
            ' Same rule as for parties: with no tick every product row is used, and the Pno1
            ' values in column 2 form "Product.Pno1 In (...)".
            For u = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If tickflagpro = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 1) = 1 Then
                    If retbywhatproduct = "" Then
                        retbywhatproduct = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 2)
                    Else
                        retbywhatproduct = retbywhatproduct & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 2)
                    End If
                End If
            Next
            If SK_FrmCusparty.Check1.Checked = True Then
                retchkgroupby2 = 1
            End If
            SK_FrmCusparty.Close()
            retstring = "Product.Pno1 In (" & retbywhatproduct & ")"
        End If
        ' And binds tighter than Or, so this reads as level 2 or 3 with the second selection
        ' requested; the chosen parties are added to the product filter with And.
        If rettbylevel = 2 And retchkgroupby2 = 1 Or rettbylevel = 3 And retchkgroupby2 = 1 Then
            cnt = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) Order By Party.Pname"
            c1 = "P.CODE,PARTY NAME,HQtr,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
            c2 = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
            c3 = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"
            criteria = "Select Party Wise Report"
            Sk_LoadCusparty(cnt, False, c1, c2, c3, 1, cnt101, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, criteria, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cnt101.Close()
                Exit Function
            End If
            Dim tickflagpro As Integer
            tickflagpro = 0
            For u = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 1) = 1 Then
                    tickflagpro = 5
                    Exit For
                End If
            Next
            For u = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If tickflagpro = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 1) = 1 Then
                    If retbywhatparty = "" Then
                        retbywhatparty = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 2)
                    Else
                        retbywhatparty = retbywhatparty & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 2)
                    End If
                End If
            Next


            If SK_FrmCusparty.Check1.Checked = True Then
                retchkgroupby2 = 1
            End If
            SK_FrmCusparty.Close()

            ' Result example: "Product.Pno1 In (7,9) And Party.Pcode In (12)".
            retstring = retstring & " And Party.Pcode In (" & retbywhatparty & ")"
        ElseIf rettbylevel = 1 And retchkgroupby2 = 1 Then
            c1 = "NO,PRODUCT NAME,PNO,PACKING,GROUP,COMPANY"
            c2 = "1000,3000,2000,1000,2000,3000,2000"
            c3 = "1,1,1,7,1,1,1"
            cnt = "SELECT Product.Pno1 As Pno1,Product.Pname As Product,Product.Pno As Pno,Str(Product.Pack1) + ' X ' + Str(Product.Pack2) As Packing,Product.Groupname As Groupname,Party.Pname As Company From Product LEFT JOIN Party On Product.Company = Party.Pcode Order By Product.Pname"
            criteria = "Select Product Wise Report"
            Sk_LoadCusparty(cnt, False, c1, c2, c3, 1, cnt101, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, criteria, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cnt101.Close()
                Exit Function
            End If
            Dim tickflagpro As Integer
            tickflagpro = 0
            For u = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 1) = 1 Then
                    tickflagpro = 5
                    Exit For
                End If
            Next
            For u = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If tickflagpro = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 1) = 1 Then
                    If retbywhatproduct = "" Then
                        retbywhatproduct = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 2)
                    Else
                        retbywhatproduct = retbywhatproduct & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(u, 2)
                    End If
                End If
            Next
            If SK_FrmCusparty.Check1.Checked = True Then
                retchkgroupby2 = 1
            End If
            SK_FrmCusparty.Close()
            retstring = retstring & " And Product.Pno1 In (" & retbywhatproduct & ")"
        End If

        ' Pushes this run onto the display stack: column 0 holds the title, and columns 1 to 14
        ' hold the form, connection string, both date forms and every selection value passed to
        ' the report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALESMAN HQtr/PARTY/PRODUCT WISE REPORT|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strdt1
        DispRecord(DispStack, 4) = strdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(retchkby)
        DispRecord(DispStack, 8) = CStr(rettbylevel)
        DispRecord(DispStack, 9) = retbywhat1
        DispRecord(DispStack, 10) = retbywhat2
        DispRecord(DispStack, 11) = retbywhatparty
        DispRecord(DispStack, 12) = retbywhatproduct
        DispRecord(DispStack, 13) = retstring
        DispRecord(DispStack, 14) = CStr(retchkgroupby1)
        ' Runs the report with the collected filters.
        SK_SalemanPartyProdReport_250310(myform, constring, strdt1, strdt2, cdt1, cdt2, retchkby, rettbylevel, retbywhat1, retbywhat2, retbywhatparty, retbywhatproduct, retstring, retchkgroupby1, LoginOperator)

        ' DispStack is passed by value, so its new depth reaches the caller only through retval11;
        ' the shared collection is cleared first so it holds just these two entries.
        retval11.Clear()

        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cnt101.Close()
        Return retval11
    End Function
End Class
