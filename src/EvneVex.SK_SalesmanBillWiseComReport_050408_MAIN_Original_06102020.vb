' Builds the salesman bill-wise commission report through two rounds of selection on
' SK_FrmCusparty and then hands the chosen filters to
' SK_SalesmanBillWiseComReport_050408_Original_06102020. It first settles the date range in the
' shared fields cdt1 and cdt2, using the company year bounds and Sk_CallDateDialog when no usable
' dates came in. It then reads parameter.salespersonshow, which decides whether the salesperson is
' matched on detail rows or on invoice headers. The first dialog picks invoice type, salesmen and
' account groups, and the second picks invoice numbers built from those choices. The chosen values
' are pushed onto the DispRecord stack before the report call, so the same report can be rebuilt
' from that entry.
Partial Public Class EvneVex
    Function SK_SalesmanBillWiseComReport_050408_MAIN_Original_06102020(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Runtime errors are not raised here: a failing statement is skipped and execution goes on
        ' with whatever values the variables already hold.
        On Error Resume Next

        Dim errLog As New clsPmsErrorLog

        Dim myconn As New ADODB.Connection
        myconn.Open(constring)

        ' The caller's output grid, caption label and form text are emptied before any selection,
        ' so nothing from an earlier report stays on screen.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim D_From As String
        Dim Sk_CompanyFr As Date
        Dim catcondition As String

        ' cdt1 and cdt2 are class-level fields, not locals, so their values outlive this call and
        ' are the ones formatted for the SQL after the date dialog.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs2 As New ADODB.Recordset
            D_From = "SELECT yearfrom, yearto,prefix From company"
            rs2.Open(D_From, myconn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date compared with "12:00:00 AM" equals the default, unset Date value, so this
            ' treats unset dates as missing and falls back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs2("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs2("yearto").Value
                cdt1.AddDays(1)
                Sk_CompanyFr = rs2("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs2.Close()

            ' When Sk_CallDateDialog returns 5, the connection is closed and the function returns
            ' without building a report.
            If Sk_CallDateDialog(constring) = 5 Then
                myconn.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the company table is not read, and the date dialog is
            ' shown only when a passed date is missing.
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring) = 5 Then
                    myconn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim Sk_DateFrom As String
        Dim Sk_DateTo As String
        ' Dates go month first because the queries embed them between # signs as Access-style date
        ' literals, so day 5 of month 3 is written as 03/05 followed by the year.
        Sk_DateFrom = Format(cdt1, "MM/dd/yyyy")
        Sk_DateTo = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim tmprs As ADODB.Recordset
        tmprs = New ADODB.Recordset
        D_From = "SELECT parameter.* FROM parameter"
        tmprs = Nothing
        tmprs = New ADODB.Recordset
        ' Only the first row of the parameter table is used: MoveFirst runs only when rows exist,
        ' and salespersonshow is read from that row.
        tmprs.Open(D_From, myconn, ADODB.CursorTypeEnum.adOpenStatic)
        If tmprs.RecordCount > 0 Then
            tmprs.MoveFirst()
        End If
        Dim sk_salepersonshow As Integer
        sk_salepersonshow = tmprs("salespersonshow").Value
        tmprs.Close()

        Dim txttitle As String
        Dim sk_connectgroup As String

        Dim cond10 As String
        Dim sk_title10 As String
        Dim sk_value10 As String
        Dim sk_report_no10 As String
        Dim sk_strsearch10 As String
        Dim sk_title11 As String
        Dim sk_value11 As String
        Dim sk_report_no11 As String
        Dim sk_strsearch11 As String
        Dim cond12 As String
        Dim sk_title12 As String
        Dim sk_value12 As String
        Dim sk_report_no12 As String
        Dim sk_title13 As String
        Dim sk_value13 As String
        Dim sk_report_no13 As String

        ' The text after the |SL| prefix lists the two invoice kinds offered as rows. Row 1 is
        ' SALE and row 2 is TRANSFEROUT, and the checks on those rows are read back further down.
        cond10 = "|SL|SALE, TRANSFEROUT"
        sk_title10 = "SELECT TYPE" : sk_value10 = "3000" : sk_report_no10 = "1"

        ' When salespersonshow is 2, the salesperson is joined through SaleDETAIL and
        ' TransferoutDETAIL and the header is joined only for the date. Any other value joins
        ' Party directly on the invoice header. UNION removes names that appear in both kinds of
        ' invoice.
        If sk_salepersonshow = 2 Then
            sk_strsearch10 = "Select Distinct Party.Pname As Name From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)" & _
            "INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "#" & _
            " UNION " & _
            "Select Distinct Party.Pname As Name From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode)" & _
            " INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "#" & _
            " Order By Name"
        Else
            sk_strsearch10 = "Select Distinct Party.Pname As Name From (Sale Inner join Party On Sale.Salespersonno = Party.Pcode) Where Sale.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "#" & _
            " UNION " & _
            "Select Distinct Party.Pname As Name From (Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode)  Where Transferout.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "#" & _
            " Order By Name"
        End If

        sk_title11 = "SELECT PARTY" : sk_value11 = "4000" : sk_report_no11 = "1" : cond12 = "|SL|ON SALE, ON COLLECTION"
        sk_title12 = "SELECT TYPE" : sk_value12 = "4000" : sk_report_no12 = "1"

        ' Only account groups that have at least one CoMMission row are offered. Both the name and
        ' the number are selected because the group number is later read from the third grid
        ' column.
        D_From = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno" & _
        " FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup" & _
        " ORDER BY groupaccount.groupname"

        sk_strsearch11 = D_From
        sk_title13 = "SELECT GROUP,GROUP NO" : sk_value13 = "3000,1000" : sk_report_no13 = "1,1"

        txttitle = " Select Invoice Type SalesMan Group Wise Report"

        ' Three pick lists are passed in one call: invoice kinds from cond10, salesmen from
        ' sk_strsearch10, and groups from sk_strsearch11, which reuse the titles and widths set
        ' above.
        Sk_LoadCusparty(cond10, 1, sk_title10, sk_value10, sk_report_no10, 1, myconn, 0, "", "", sk_strsearch10, 0, sk_title11, sk_value11, sk_report_no11, 1, myconn, sk_strsearch11, 0, sk_title13, sk_value13, sk_report_no13, 1, myconn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, 0, txttitle)

        ' A checked cbCheckReject on the shared form is taken as a cancel. The connection is
        ' closed and nothing is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            myconn.Close()
            Exit Function
        Else
            Dim sk_billwisecom_partyreport As Integer

            ' Column 1 of rows 1 and 2 holds the check for SALE and TRANSFEROUT. Both checked or
            ' both unchecked gives 3, meaning both kinds. Only SALE gives 1, and only TRANSFEROUT
            ' gives 2.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                sk_billwisecom_partyreport = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                sk_billwisecom_partyreport = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                sk_billwisecom_partyreport = 2
            End If

            Dim I As Integer
            Dim K As Integer

            'saleman

            Dim checkcurr As Integer
            checkcurr = 0
            Dim sk_salesman As String

            ' A grid with just its header row has no salesmen to offer, so the report stops here.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                myconn.Close()
                Exit Function
            End If

            ' Checked rows (column 1 = 1) add the name in column 2 to a quoted, comma-separated
            ' list for the SQL IN clause. Apostrophes are doubled, so A'B becomes 'A''B'.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1) = 1 Then
                    If sk_salesman = "" Then
                        sk_salesman = "'" + Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") + "'"
                    Else
                        sk_salesman = sk_salesman + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") + "'"
                    End If
                    K = K + 1
                    checkcurr = checkcurr + 1
                End If
            Next

            ' When no salesman is checked, every listed salesman is used, so choosing none gives
            ' the same result as choosing all.
            If checkcurr = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If sk_salesman = "" Then
                        sk_salesman = "'" + Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") + "'"
                    Else
                        sk_salesman = sk_salesman + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") + "'"
                    End If
                    K = K + 1
                Next
            End If

            'group
            checkcurr = 0
            Dim sk_place As String

            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                myconn.Close()
                Exit Function
            End If

            ' Group numbers from column 3 are joined without quotes, for example 12,15, and follow
            ' the same rule that an empty choice means all groups.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 1) = 1 Then
                    If sk_connectgroup = "" Then
                        sk_connectgroup = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                    Else
                        sk_connectgroup = sk_connectgroup + "," + SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                    End If
                    K = K + 1
                    checkcurr = checkcurr + 1
                End If
            Next

            If checkcurr = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If sk_connectgroup = "" Then
                        sk_connectgroup = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                    Else
                        sk_connectgroup = sk_connectgroup + "," + SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                    End If
                    K = K + 1
                Next
            End If

            ' All four grids on SK_FrmCusparty are emptied because the same form is loaded again
            ' for the invoice-number selection.
            SK_FrmCusparty.MSHFlexGrid1.Clear()
            SK_FrmCusparty.MSHFlexGrid2.Clear()
            SK_FrmCusparty.MSHFlexGrid3.Clear()
            SK_FrmCusparty.MSHFlexGrid4.Clear()

            ' The invoice query follows the same salespersonshow join rule as the salesman list
            ' and is limited to the chosen salesmen and the date range. The SALE- or TOUT- prefix
            ' keeps numbers from the two tables apart in one list, so sale invoice 101 shows as
            ' SALE-101.
            If sk_salepersonshow = 2 Then
                If sk_billwisecom_partyreport = 1 Then
                    cond10 = "Select Distinct 'SALE-'+ saleDETAIL.invno AS INVNO From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)" & _
                    " INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "# and party.pname in(" & sk_salesman & ") "

                ElseIf sk_billwisecom_partyreport = 2 Then
                    cond10 = "Select Distinct 'TOUT-'+ TransferoutDETAIL.invno AS INVNO From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode)" & _
                    "INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "# and party.pname in(" & sk_salesman & ")"

                ElseIf sk_billwisecom_partyreport = 3 Then
                    cond10 = "Select Distinct 'SALE-'+ saleDETAIL.invno AS INVNO From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)" & _
                    " INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "# and party.pname in(" & sk_salesman & ") UNION Select Distinct 'TOUT-'+ TransferoutDETAIL.invno AS INVNO From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode)INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO  Where Transferout.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "# and party.pname in(" & sk_salesman & ") "
                End If
            Else
                If sk_billwisecom_partyreport = 1 Then
                    cond10 = "Select Distinct 'SALE-'+sale.invno AS INVNO From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "# and party.pname in(" & sk_salesman & ")"
                ElseIf sk_billwisecom_partyreport = 2 Then
                    cond10 = "Select Distinct 'TOUT-'+Transferout.invno AS INVNO From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "# and party.pname in(" & sk_salesman & ")"
                ElseIf sk_billwisecom_partyreport = 3 Then
                    cond10 = "Select Distinct 'SALE-'+sale.invno AS INVNO From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "# and party.pname in(" & sk_salesman & ")" & _
                    " UNION Select Distinct 'TOUT-'+Transferout.invno AS INVNO From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & Sk_DateFrom & "# And #" & Sk_DateTo & "# and party.pname in(" & sk_salesman & ")"
                End If
            End If

            sk_title10 = "SELECT INVNO" : sk_value10 = "2000" : sk_report_no10 = "1"
            txttitle = "Select Invoice Type Report"

            ' The second dialog shows only the invoice list from cond10, with every other list
            ' slot passed empty.
            Sk_LoadCusparty(cond10, 0, sk_title10, sk_value10, sk_report_no10, 1, myconn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, 0, txttitle)


            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                myconn.Close()
                Exit Function
            Else

                Dim invnomsg As String

                checkcurr = 0
                ' If the invoice grid has only its header row, no invoices matched the earlier
                ' choices, and the function returns.
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    myconn.Close()
                    Exit Function
                End If
                ' Invoice choices follow the salesman rule: checked rows are quoted with
                ' apostrophes doubled, and when none is checked all rows are taken. The prefixed
                ' values such as 'SALE-101' are kept as they are.
                For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 1) = 1 Then
                        If invnomsg = "" Then
                            invnomsg = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2), "'", "''") + "'"
                        Else
                            invnomsg = invnomsg + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2), "'", "''") + "'"
                        End If
                        K = K + 1
                        checkcurr = checkcurr + 1
                    End If
                Next
                If checkcurr = 0 Then
                    For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If invnomsg = "" Then
                            invnomsg = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2), "'", "''") + "'"
                        Else
                            invnomsg = invnomsg + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2), "'", "''") + "'"
                        End If
                        K = K + 1
                    Next
                End If

                ' An empty invoice list ends the function before the form is closed or anything is
                ' stored.
                If invnomsg = "" Then
                    Exit Function
                End If
                SK_FrmCusparty.Close()

                ' A new entry is pushed onto the caller's DispRecord array. Slot 0 holds the
                ' report caption with its |PMS|5 tag, and slots 1 to 12 hold the same arguments
                ' passed to the report call below, so the report can be run again from this entry.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "COMMISSION REPORT BILL WISE|PMS|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = Sk_DateFrom
                DispRecord(DispStack, 4) = Sk_DateTo
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(sk_billwisecom_partyreport)
                DispRecord(DispStack, 8) = sk_salesman
                DispRecord(DispStack, 9) = sk_place
                DispRecord(DispStack, 10) = invnomsg
                DispRecord(DispStack, 11) = CStr(sk_salepersonshow)
                DispRecord(DispStack, 12) = sk_connectgroup

                ' The report routine receives the date strings for SQL, the raw dates, the
                ' invoice-kind code 1, 2 or 3, and the quoted salesman and invoice lists. The
                ' group numbers go in unquoted.
                Call SK_SalesmanBillWiseComReport_050408_Original_06102020(myform, constring, Sk_DateFrom, Sk_DateTo, cdt1, cdt2, sk_billwisecom_partyreport, sk_salesman, sk_place, invnomsg, sk_salepersonshow, sk_connectgroup, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

                ' retval11 is emptied and then given the new stack depth and the updated
                ' DispRecord, and that is what the caller receives.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                myconn.Close()
                Return retval11
            End If
        End If
    End Function

End Class
