' Runs the selection steps for a party-wise commission report and then hands off to one of two
' report builders. It settles the date range, then uses SK_LoadCusparty to ask for the invoice
' source, the commission type and the account groups. It builds name lists from Sale and
' Transferout with UNION queries and asks again for the names to include. The choices become
' comma-separated filters, are pushed as one frame onto the DispRecord stack, and are passed to
' SK_ or NK_SalesCoMMissionPartyWise_Original12102020. Every early exit closes the connection k,
' and each SK_FrmCusparty value is read after the dialog call that fills it and before
' SK_FrmCusparty.Close().
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns retval11 holding the new stack depth and the record array, or Nothing when a dialog
    ''' is rejected or a selection grid has no data rows. DispRecord is an array, so the frame
    ''' written into it is seen by the caller; DispStack is passed by value, so its incremented
    ''' value reaches the caller only through retval11.
    ''' </summary>
    Public Function SK_SalesCoMMissionPartyWise_Main_Original12102020(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal P_Qtype As Long = 0, Optional ByVal LetterFormat As Integer = 0) As Object
        ' With this in force a failing statement is skipped and the next one runs. For example,
        ' reading salespersonshow from an empty parameter table fails, ParamSalesPerson stays 0,
        ' and the header-level salesman queries are used.
        On Error Resume Next
        Dim stDbErrorLog As New clsPmsErrorLog
        Dim k As New ADODB.Connection
        ' k is the single connection for every query and dialog call below, and each exit path
        ' closes it.
        k.Open(constring)
        ' Clears the calling form's grid, label and caption before any dialog is shown, so a run
        ' that ends early leaves them blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        Dim cnt As Integer
        Dim bd1 As Date
        cnt = 0
        ' cdt1 and cdt2 are not declared in this method; they hold the working range that the rest
        ' of it reads.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rscompany As New ADODB.Recordset
            Dim SqlStr As String
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            rscompany.Open(SqlStr, k, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
            ' A Date left at its default converts to the string 12:00:00 AM, so this test treats
            ' such a date, or a value that is not a date, as missing and loads the company's
            ' yearfrom and yearto instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscompany.Fields("yearto").Value
                cdt1.AddDays(+1)
                bd1 = rscompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscompany.Close()
            ' In this branch the date dialog is shown every time, after the defaults are loaded; a
            ' return of 5 ends the run.
            If SK_CallDateDialog(constring, 0) = 5 Then
                k.Close()
                Exit Function
            End If
        Else
            ' Here the dialog is shown only when the passed range is unusable; a usable range goes
            ' straight to selection.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then
                    k.Close()
                    Exit Function
                End If
            End If
        End If

        Dim ndate1 As String
        Dim ndate2 As String
        Dim field1 As String
        Dim value1 As String
        Dim value2 As String
        Dim value3 As String
        Dim value4 As String
        Dim value5 As String
        Dim value6 As String
        Dim value7 As String
        Dim value8 As String
        Dim value9 As String
        Dim rptlegend1 As String
        Dim value11 As String
        Dim value10 As String
        Dim field7 As String
        Dim value12 As String
        Dim value13 As String
        Dim value14 As String
        Dim nrow As Integer
        Dim lstrsearch3 As String

        Dim DSalesMan As String

        Dim sel As String
        Dim DGroup As String
        Dim DAccno As String

        Dim lstrsearch9 As String
        Dim value22 As Integer
        Dim ParamSalesPerson As Integer

        ' Dates go into the SQL as #MM/dd/yyyy# literals, so 1 April 2020 becomes #04/01/2020#
        ' whatever the machine's regional format is.
        ndate1 = Format(cdt1, "MM/dd/yyyy")
        ndate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' Inputs for the first dialog: value1 to value4 describe a two-entry invoice-source list,
        ' value6 to value9 a two-entry commission-type list, and value11 to value14 a query of
        ' account groups that have CoMMission rows, each with its captions and the numeric strings
        ' passed alongside.
        value1 = "|SL|SALE, TRANSFEROUT"
        value2 = "SELECT TYPE"
        value3 = "3000"
        value4 = "1"
        value6 = "|SL|SALESMAN COMMISSION, PARTY COMMISSION"
        value7 = "SELECT TYPE"
        value8 = "3000"
        value9 = "1"
        value11 = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        value12 = "SELECT GROUP,GROUP NO"
        value13 = "3000,1000"
        value14 = "1,1"
        rptlegend1 = "Select Invoie Type SalesMan Group Wise Report"
        SK_LoadCusparty(value1, 1, value2, value3, value4, 1, k, 0, "", "", value6, _
                        1, value7, value8, value9, 2, k, value11, 0, value12, _
                        value13, value14, 1, k, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptlegend1, "", "", False)
        ' A checked cbCheckReject ends the run before any grid is read.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            k.Close()
            Exit Function
        End If

        ' Rows 1 and 2 of the first grid are the two source entries, and column 1 holds 1 when a
        ' row is ticked. Both ticked or neither ticked gives nrow 3 (Sale and Transferout). Only
        ' row 1 gives 1 (Sale), and only row 2 gives 2 (Transferout).
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or _
            (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            nrow = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                nrow = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    nrow = 2
                End If
            End If
        End If
        ' Only the first ticked row of the commission-type grid is used, and its text in column 2
        ' picks the query family below. If neither row is ticked, sel stays empty.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            sel = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 2)
        Else
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                sel = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 2)
            End If
        End If

        Dim S As Integer
        S = 0
        Dim rows_count As Integer
        Dim i5 As Integer
        ' Rows counts header row 0, which the loops skip, so a value of 1 means there are no
        ' groups to pick from.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            k.Close()
            Exit Function
        End If
        rows_count = SK_FrmCusparty.MSHFlexGrid3.Rows - 1
        ' Collects the group numbers from column 3 of the ticked rows as a comma list; for
        ' example, ticked rows holding 12 and 15 give 12,15. S counts the ticked rows so the next
        ' step can fall back.
        For i5 = 1 To rows_count
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i5, 1) = 1 Then
                If DGroup = "" Then
                    DGroup = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i5, 3)
                Else
                    DGroup = DGroup & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i5, 3)
                End If
                cnt = cnt + 1
                S = S + 1
            End If
        Next
        ' If nothing is ticked, every group is treated as selected and every row's number is
        ' added.
        If S = 0 Then
            rows_count = SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            For i5 = 1 To rows_count
                If DGroup = "" Then
                    DGroup = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i5, 3)
                Else
                    DGroup = DGroup & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i5, 3)
                End If
                cnt = cnt + 1
            Next
        End If
        Dim rstemp1 As New ADODB.Recordset
        lstrsearch3 = "SELECT parameter.* FROM parameter"
        rstemp1 = Nothing
        rstemp1 = New ADODB.Recordset
        ' salespersonshow decides where the salesman is read from: a value of 2 reads
        ' Salespersonno from the detail lines, and any other value reads it from the invoice
        ' header.
        rstemp1.Open(lstrsearch3, k, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
        If rstemp1.RecordCount > 0 Then
            rstemp1.MoveFirst()
        End If
        ParamSalesPerson = rstemp1.Fields("salespersonshow").Value
        rstemp1.Close()
        If ParamSalesPerson = 2 Then

            ' Each commission type has three name queries: lstrsearch3 for invoices whose Pcode
            ' has a numeric value of 0, value1 for Sale invoices in range, and value6 for
            ' Transferout invoices in range. All alias the name as Name so they can be joined by
            ' UNION.
            If sel = "SALESMAN COMMISSION" Then
                lstrsearch3 = "Select Distinct Party.Pname As Name " & _
                                     "From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"
                value1 = "Select Distinct Party.Pname As Name " & _
                                    "From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO  Where Sale.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                value6 = "Select Distinct Party.Pname As Name " & _
                                    "From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode)INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
            Else
                If sel = "REFBY COMMISSION" Then
                    lstrsearch3 = "Select Distinct Doctor.Pname As Name " & _
                                         "From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                    value1 = "Select Distinct Doctor.Pname As Name " & _
                        "From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                    value6 = "Select Distinct Doctor.Pname As Name " & _
                                        "From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                Else
                    If sel = "PARTY COMMISSION" Then
                        lstrsearch3 = "Select Distinct Party.Pname As Name " & _
                                             "From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                        value1 = "Select Distinct Party.Pname As Name " & _
                            "From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                        value6 = "Select Distinct Party.Pname As Name " & _
                                            "From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                    End If
                End If
            End If
        Else
            ' These are the same three queries, except the salesman comes from the invoice header
            ' instead of the detail lines; the REFBY and PARTY forms match the branch above.
            If sel = "SALESMAN COMMISSION" Then
                lstrsearch3 = "Select Distinct Party.Pname As Name " & _
                                    "From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                value1 = "Select Distinct Party.Pname As Name " & _
                    "From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                value6 = "Select Distinct Party.Pname As Name " & _
                                    "From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
            Else
                If sel = "REFBY COMMISSION" Then
                    lstrsearch3 = "Select Distinct Doctor.Pname As Name " & _
                                         "From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                    value1 = "Select Distinct Doctor.Pname As Name " & _
                        "From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                    value6 = "Select Distinct Doctor.Pname As Name " & _
                                        "From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                Else
                    If sel = "PARTY COMMISSION" Then
                        lstrsearch3 = "Select Distinct Party.Pname As Name " & _
                                             "From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                        value1 = "Select Distinct Party.Pname As Name " & _
                            "From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                        value6 = "Select Distinct Party.Pname As Name " & _
                                            "From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
                    End If
                End If
            End If
        End If


        ' Party-name queries for the second list, built the same way whatever sel holds.
        lstrsearch9 = "Select Distinct Party.Pname As Name " & _
                               "From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
        value11 = "Select Distinct Party.Pname As Name " & _
                  "From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"
        value10 = "Select Distinct Party.Pname As Name " & _
                  "From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & ndate1 & "# And #" & ndate2 & "#"

        ' nrow picks which in-range queries are joined to the Pcode-0 query. UNION drops duplicate
        ' names, so a party billed in both Sale and Transferout appears once, sorted by Name.
        If nrow = 1 Then
            field1 = lstrsearch3 & " UNION " & value1 & " Order By Name"
            field7 = lstrsearch9 & " UNION " & value11 & " Order By Name"
        Else
            If nrow = 2 Then
                field1 = lstrsearch3 & " UNION " & value6 & " Order By Name"
                field7 = lstrsearch9 & " UNION " & value10 & " Order By Name"
            Else
                If nrow = 3 Then
                    field1 = lstrsearch3 & " union " & value1 & " UNION " & value6 & " Order By Name"
                    field7 = lstrsearch9 & " union " & value11 & " UNION " & value10 & " Order By Name"
                End If
            End If
        End If

        rptlegend1 = "Select Party Wise Report"
        ' field1 and field7 are the two name lists shown by this call; the dialog's Text1 entry is
        ' read further down as value22.
        SK_LoadCusparty(field1, 0, value2, value3, value4, 1, k, 0, "TDS DEDUCTION %", "", field7, 0, value5, value8, value9, 1, k, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, _
                  "", 0, 0, 0, 0, 0, 0, 0, False, rptlegend1, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            k.Close()
            Exit Function
        End If

        S = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            k.Close()
            Exit Function
        End If
        ' Builds a quoted SQL list from column 2 of the ticked rows and doubles any embedded
        ' quotes, so A's Store and B Mart give 'A''s Store','B Mart'. If nothing is ticked, every
        ' row is taken.
        rows_count = SK_FrmCusparty.MSHFlexGrid1.Rows - 1
        For i5 = 1 To rows_count
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i5, 1) = 1 Then
                If DAccno = "" Then
                    DAccno = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i5, 2), "'", "''") & "'"
                Else
                    DAccno = DAccno & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i5, 2), "'", "''") & "'"
                End If
                cnt = cnt + 1
                S = S + 1
            End If
        Next
        If S = 0 Then
            rows_count = SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            For i5 = 1 To rows_count
                If DAccno = "" Then
                    DAccno = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i5, 2), "'", "''") & "'"
                Else
                    DAccno = DAccno & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i5, 2), "'", "''") & "'"
                End If
                cnt = cnt + 1
            Next
        End If
        S = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            k.Close()
            Exit Function
        End If
        ' The second grid is turned into DSalesMan by the same rule, with the same take-all
        ' fallback.
        rows_count = SK_FrmCusparty.MSHFlexGrid2.Rows - 1
        For i5 = 1 To rows_count
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i5, 1) = 1 Then
                If DSalesMan = "" Then
                    DSalesMan = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i5, 2), "'", "''") & "'"
                Else
                    DSalesMan = DSalesMan & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i5, 2), "'", "''") & "'"
                End If
                cnt = cnt + 1
                S = S + 1
            End If
        Next
        If S = 0 Then
            rows_count = SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            For i5 = 1 To rows_count
                If DSalesMan = "" Then
                    DSalesMan = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i5, 2), "'", "''") & "'"
                Else
                    DSalesMan = DSalesMan & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i5, 2), "'", "''") & "'"
                End If
                cnt = cnt + 1
            Next
        End If
        ' An empty DAccno ends the run before any frame is pushed or builder called.
        If DAccno = "" Then
            k.Close()
            Exit Function
        End If
        ' Val reads the leading number, so 10abc gives 10 and a blank gives 0. Assigning to an
        ' Integer rounds, so 2.5 becomes 2.
        value22 = Val(SK_FrmCusparty.Text1.Text)
        Dim value26 As String
        value26 = NK_CHECK_LEVEL_DIALOG(constring)
        ' Closed here because every value needed from the dialog has now been read.
        SK_FrmCusparty.Close()
        ' SALESMAN COMMISSION goes to the SK_ builder, and every other type, including an empty
        ' sel, goes to the NK_ builder. Both get the same frame and the same arguments.
        If sel = "SALESMAN COMMISSION" Then
            DispStack = DispStack + 1
            ' Slot 0 holds the tag COMMISSION REPORT PRODUCT WISE|PMS|5. Slots 1 to 15 hold the
            ' builder's first fifteen arguments in the same order as the call.
            DispRecord(DispStack, 0) = "COMMISSION REPORT PRODUCT WISE|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = ndate1
            DispRecord(DispStack, 4) = ndate2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(nrow)
            DispRecord(DispStack, 8) = sel
            DispRecord(DispStack, 9) = DAccno
            DispRecord(DispStack, 10) = DSalesMan
            DispRecord(DispStack, 11) = CStr(value22)
            DispRecord(DispStack, 12) = CStr(P_Qtype)
            DispRecord(DispStack, 13) = value26
            DispRecord(DispStack, 14) = CStr(ParamSalesPerson)
            DispRecord(DispStack, 15) = DGroup

            SK_SalesCoMMissionPartyWise_Original12102020(myform, constring, ndate1, ndate2, cdt1, cdt2, nrow, sel, DAccno, DSalesMan, value22, P_Qtype, value26, ParamSalesPerson, DGroup, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        Else
            ' Same frame layout as the branch above; if a slot is added, keep the two branches in
            ' step.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "COMMISSION REPORT PRODUCT WISE|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = ndate1
            DispRecord(DispStack, 4) = ndate2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(nrow)
            DispRecord(DispStack, 8) = sel
            DispRecord(DispStack, 9) = DAccno
            DispRecord(DispStack, 10) = DSalesMan
            DispRecord(DispStack, 11) = CStr(value22)
            DispRecord(DispStack, 12) = CStr(P_Qtype)
            DispRecord(DispStack, 13) = value26
            DispRecord(DispStack, 14) = CStr(ParamSalesPerson)
            DispRecord(DispStack, 15) = DGroup
            NK_SalesCoMMissionPartyWise_Original12102020(myform, constring, ndate1, ndate2, cdt1, cdt2, nrow, sel, DAccno, DSalesMan, value22, P_Qtype, value26, ParamSalesPerson, DGroup, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        End If
        ' retval11 is cleared first so that only this run's stack depth and record array are
        ' handed back.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        k.Close()
        SK_SalesCoMMissionPartyWise_Main_Original12102020 = retval11
        Exit Function

    End Function
End Class
