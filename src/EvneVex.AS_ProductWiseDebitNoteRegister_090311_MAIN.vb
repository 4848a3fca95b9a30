' Runs an interactive product-wise register of purchase returns (debit notes). It opens an ADODB
' connection and settles the report period in the class-level cdt1/cdt2 fields. It then shows the
' SK_FrmCusparty selection dialog twice: the first pass picks company-wise or supplier-wise and
' which return sources to include, and the second offers party and product lists whose SQL is
' built from those answers and dates. The final choices pick one of four report routines. Before
' that routine runs, a new entry is pushed onto DispStack/DispRecord, and both are handed back
' through retval11.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports EvneVex.PMSGeneral
Imports EvneVex.DorlaNoNth
Imports System.Data.SqlClient
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns retval11 holding the updated DispStack under key "1" and DispRecord under key "2";
    ''' each early Exit Function returns Nothing instead, since no value was assigned. DispRecord
    ''' must already have room for row DispStack + 1 and seven columns.
    ''' </summary>
    Public Function AS_ProductWiseDebitNoteRegister_090311_MAIN(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution carries on with the next statement, so a
        ' failed open, query or grid read does not stop the function.
        On Error Resume Next
        Dim myRptDatas As New clsPmsErrorLog
        Dim cn As New Connection
        cn.Open(constring)
        ' Clears the target form's grid, label and caption so the chosen report routine starts
        ' from an empty display.
        myForm.mshflexgrid1.rows = 0
        myForm.mshflexgrid1.set_cols(0)
        myForm.Label3.Text = ""
        myForm.Text = ""
        Dim delrt As Boolean
        Dim myform1 As Object
        myform1 = myForm
        ' cdt1 and cdt2 are not declared in this function, so they keep their values outside it;
        ' the code after this point reads them rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim sql As String
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open((sql), (cn), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A bound that is not a date, or that shows only midnight the way an unset Date does,
            ' counts as missing, and both bounds are then taken from the company table.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                ' Uses the first company row's financial year: yearfrom becomes the start and
                ' yearto the end of the period.
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim CoYearBegin As Date
                CoYearBegin = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' The date dialog is always shown on this path; a result of 5 closes the connection
            ' and abandons the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal report date in use, the dialog appears only when a bound is
            ' missing, so valid dates pass straight through.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim rptfromdate As String
        Dim rptToDate As String
        ' Month-first text such as "03/05/2011" for 5 March 2011; the same MM/dd/yyyy pattern is
        ' wrapped in # marks inside the SQL below as date literals.
        rptfromdate = Format(cdt1, "MM/dd/yyyy")
        rptToDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If
        Dim sql1 As String
        Dim sql2 As String

        ''Line Change 01
        Dim CdateType As String
        Dim supp(), comp() As String
        Dim suppOn, compOn, tinOn As Boolean
        'End Line Change 01

        Dim ColHead As String
        Dim ColWidth As String
        Dim ColAlignment As String
        Dim CheckOption As String
        Dim CheckOption2 As String
        Dim SrchStr As String
        Dim fld As Integer
        Dim ColHead2 As String
        Dim ColWidth2 As String
        Dim ColAlignment2 As String
        Dim CheckOption3 As String
        Dim CheckOption4 As String
        Dim CheckOption5 As String
        Dim CheckOption6 As String
        Dim FixedColHead As String
        Dim ColHead3 As String
        Dim ColWidth3 As String
        Dim ColWidth4 As String
        Dim ColAlignment3 As String
        Dim InvGroup As Boolean


        'Line Change 02
        Dim Regardingheading As String


        'Start
        sql1 = "|SL|COMPANY WISE,SUPPLIER WISE"
        ColHead = ""
        ColWidth = "3500"
        ColAlignment = "1"
        sql2 = "INCLUDE PURCHASE RETURN,INCLUDE TIN RETURN"
        CheckOption2 = ""
        ColWidth2 = "3500"
        ColAlignment2 = "1"
        Regardingheading = "Select Invoice Type Wise Report"
        ' The first dialog pass offers the two layout options in sql1 and the two inclusion
        ' checkboxes in sql2; its grids are read back right after it returns.
        Sk_LoadCusparty(sql1, 1, ColHead, ColWidth, ColAlignment, 2, cn, 0, "", "", sql2, 1, CheckOption2, ColWidth2, ColAlignment2, 1, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Regardingheading, "", "", False)
        ' A ticked reject box ends the report here, after the connection is closed.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        ' A grid holding only its header row gives nothing to choose, so the report is dropped.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        With SK_FrmCusparty
            'Line Change 03
            suppOn = True : compOn = False : tinOn = False
            ' A 1 in column 1 of row 2 (the supplier-wise option) clears suppOn. So suppOn True
            ' actually means the company-wise layout, and it drives every branch below.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                suppOn = False
            Else
                suppOn = True
            End If
            ' Row 1 of the second grid is the purchase-return checkbox and row 2 the transfer-in
            ' return checkbox; each adds a UNION source to the supplier-wise queries.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                compOn = True
            Else : compOn = False
            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                tinOn = True
            Else : tinOn = False
            End If
            CdateType = ""
            If suppOn = False Then
                CdateType = "Supp"
            Else : CdateType = "Comp"
            End If
            If CdateType = "" Then
                Exit Function
            End If
            ' Closes the first dialog before it is loaded again with new lists.
            .Close()
            If suppOn = True Then

                ' Company-wise pass: all parties with account type 2 and the whole product list,
                ' with no date filter.
                sql1 = "Select pname, pcode From party where accounttype=2 Order By pname"
                ColHead = "COMPANY NAME,COMPANY CODE"
                ColWidth = "3600"
                ColAlignment = "1,1"
                sql2 = "select pname,pno1,company from product order by pname"
                CheckOption2 = "PRODUCT NAME,PRODUCT NO"
                ColWidth2 = "3600"
                ColAlignment2 = "1,1,1"
            Else
                Dim MaSqlStatemtnc As String
                ' Supplier-wise pass: only parties that have a debit note dated inside the period,
                ' with names joined from party.
                MaSqlStatemtnc = "SELECT DISTINCT party.pname,debit.pcode FROM (debit LEFT OUTER JOIN party ON debit.pcode = party.pcode) " & _
                    "WHERE debit.creditdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                    "AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "ORDER BY party.pname"

                If compOn = True Then


                    ' Adds suppliers of purchases whose invdate falls in the period when purchase
                    ' returns are included.
                    MaSqlStatemtnc = MaSqlStatemtnc & vbNewLine & " Union  " & _
                        "SELECT DISTINCT party_1.pname,purchase.pcode " & _
                        "FROM (purchase LEFT OUTER JOIN party party_1 ON purchase.pcode = party_1.pcode) " & _
                        "WHERE purchase.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                        "AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                        "ORDER BY party.pname"

                End If
                If tinOn = True Then
                    MaSqlStatemtnc = MaSqlStatemtnc & vbNewLine & " Union  " & _
                        "SELECT DISTINCT party_2.pname,transferin.pcode " & _
                        "FROM (transferin LEFT OUTER JOIN party party_2 ON transferin.pcode = party_2.pcode) " & _
                        "WHERE transferin.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                        "AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                        "ORDER BY party.pname"
                End If
                Dim ExecuteSqlString As String = ""
                ' The outer DISTINCT select merges suppliers that appear in more than one source
                ' and sorts the combined list by name.
                ExecuteSqlString = "Select distinct Pname, Pcode from (" & MaSqlStatemtnc & ") order by pname"

                sql1 = ExecuteSqlString
                ColHead = "SUPPLIER NAME,SUPPLIER CODE"
                ColWidth = "3600"
                ColAlignment = "1,1"
                'Line Change 04
                Dim MaSqlStatemnt As String

                ' Products on debit-note lines in the period, with the note's party code as a
                ' third column; ColAlignment2 therefore has three entries.
                MaSqlStatemnt = "SELECT DISTINCT product.pname, debitdetail.pno1, debit.pcode " & _
                                "FROM ((debit LEFT OUTER JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT OUTER JOIN product ON debitdetail.pno1 = product.pno1) " & _
                                "WHERE (debit.creditdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                                "AND #" & Format(cdt2, "MM/dd/yyyy") & "#)"
                If compOn = True Then

                    ' Purchase-return lines link to purchase through purchase.sno =
                    ' PurReturnDetail.creditno and are filtered on purchase.sdate.
                    MaSqlStatemnt = MaSqlStatemnt & vbNewLine & " Union SELECT DISTINCT product_1.pname, PurReturnDetail.pno1, Purchase.Pcode " & _
                        "FROM  ((purchase INNER JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT OUTER JOIN product product_1 ON PurReturnDetail.pno1 = product_1.pno1) " & _
                        "WHERE (purchase.sdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                        "AND #" & Format(cdt2, "MM/dd/yyyy") & "#)"

                End If
                If tinOn = True Then

                    ' Transfer-in return lines link through transferin.sno and use an inner join
                    ' to product, so lines without a matching product are left out.
                    MaSqlStatemnt = MaSqlStatemnt & vbNewLine & " Union SELECT DISTINCT product_2.pname, TinReturnDetail.pno1, TransferIn.Pcode " & _
                        "FROM ((transferin INNER JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) INNER JOIN product product_2 ON TinReturnDetail.pno1 = product_2.pno1) " & _
                        "WHERE (transferin.sdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                        "AND #" & Format(cdt2, "MM/dd/yyyy") & "#) ORDER BY product.pname"
                End If
                sql2 = MaSqlStatemnt
                CheckOption2 = "PRODUCT NAME,PRODUCT NO"
                ColWidth2 = "3600"
                ColAlignment2 = "1,1,1"
            End If
            'line Change 02
            'Start Checkbox & Regarding
            CheckOption4 = "PURCHASE RETURN,BREKAGE,EXPIRED"
            CheckOption5 = ""
            ColWidth3 = "3500"
            CheckOption = "2"
            CheckOption6 = "GROUP BY INVOICE"
            FixedColHead = ""
            ColWidth4 = "3500"
            CheckOption = "1"
            Regardingheading = "Select Company / Product Wise Report "
            ' The same reject and empty-grid checks follow this pass, so the user can still back
            ' out after seeing the filtered lists.
            Sk_LoadCusparty(sql1, 0, ColHead, ColWidth, ColAlignment, 1, cn, 0, "", "Only Price Difference", sql2, 0, CheckOption2, ColWidth2, ColAlignment2, 1, cn, CheckOption4, 1, CheckOption5, ColWidth3, _
            CheckOption, 1, cn, CheckOption6, 1, FixedColHead, ColWidth4, ColHead3, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, Regardingheading, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' A 1 in the first row of the fourth grid turns on grouping by invoice number, which
            ' selects the INVGroup routines.
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
                InvGroup = True
            Else : InvGroup = False
            End If

            'Line Change 03
            If InvGroup = False Then                        ''Taking this Condition For Report Without INVNO Grouping
                If suppOn = True Then
                    ' Each branch pushes one stack entry. For example, a DispStack of 3 becomes 4,
                    ' and row 4 receives the title "PURCHASE RETURN PRODUCT WISE/COMPANY
                    ' WISE|PMS|5", the form, the connection string, the two flags as
                    ' "True"/"False" text and both dates as text.
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = "PURCHASE RETURN PRODUCT WISE/COMPANY WISE|PMS|" & 5
                    DispRecord(DispStack, 1) = myForm
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = CStr(compOn)
                    DispRecord(DispStack, 4) = CStr(tinOn)
                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)
                    ' Company-wise report without invoice grouping; it receives the inclusion
                    ' flags directly, while the period remains in cdt1/cdt2.
                    AS_ProductWiseDebitNoteRegister_WithoutINVGroup_100311(myForm, constring, compOn, tinOn, True)
                Else
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = "PURCHASE RETURN PRODUCT WISE/COMPANY WISE|PMS|" & 5
                    DispRecord(DispStack, 1) = myForm
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = CStr(compOn)
                    DispRecord(DispStack, 4) = CStr(tinOn)
                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)
                    ' Supplier-wise report without invoice grouping.
                    AS_ProductWiseDebitNoteRegisterSuppWise_WithoutINVGroup_120311(myForm, constring, compOn, tinOn, True)
                End If
            Else                                             ''Taking this Condition For Report With INVNO Grouping
                If suppOn = True Then
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = "PURCHASE RETURN PRODUCT WISE/COMPANY WISE|PMS|" & 5
                    DispRecord(DispStack, 1) = myForm
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = CStr(compOn)
                    DispRecord(DispStack, 4) = CStr(tinOn)
                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)
                    ' Company-wise report grouped by invoice.
                    AS_ProductWiseDebitNoteRegister_INVGroup_100311(myForm, constring, compOn, tinOn, True)
                Else
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = "PURCHASE RETURN PRODUCT WISE/COMPANY WISE|PMS|" & 5
                    DispRecord(DispStack, 1) = myForm
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = CStr(compOn)
                    DispRecord(DispStack, 4) = CStr(tinOn)
                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)
                    ' Supplier-wise report grouped by invoice.
                    AS_ProductWiseDebitNoteRegisterSuppWise_INVGroup_110311(myForm, constring, compOn, tinOn, True)
                End If
            End If

            ' Closes the second dialog only after the report routine has returned.
            .Close()
        End With
        With myform1
            .Show()
            ' Closes the connection only if it is still open at this point.
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
                cn.Close()
            End If
        End With
        myform1 = Nothing
        ' retval11 is not declared here; the stack depth and the record array are added to it
        ' under the keys "1" and "2" for the caller.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
