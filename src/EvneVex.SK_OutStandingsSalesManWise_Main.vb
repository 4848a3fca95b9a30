' Gathers the filter choices for a salesman-wise outstandings report and hands them to
' SK_OutStandingsSalesManWise. It settles the date range, then shows the SK_FrmCusparty dialog,
' where the user picks invoice types, options, salesmen, HQtrs and bill series. It turns the
' checked grid rows into quoted SQL lists and flag integers. When the per-party option is on, it
' builds a union query of parties that still owe money and shows the dialog again so single
' parties can be picked. The choices are also pushed onto the DispRecord stack, and the new stack
' depth and the array are returned under keys "1" and "2".
Imports ADODB
Imports System.Collections.Specialized
Imports VB = Microsoft.VisualBasic


Partial Public Class EvneVex
    Public Function SK_OutStandingsSalesManWise_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Any runtime error moves on to the next statement, so a failed open, query or grid read
        ' does not stop the function. Later steps then run with whatever values were already set.
        On Error Resume Next
        Dim OpQuery1L As Object
        Dim OpQuery2L As Object
        Dim OpQuery3L As Object
        Dim pcds As New ADODB.Connection
        pcds.Open(constring)

        ' myform is late-bound, so these members are resolved at run time. Clearing the grid and
        ' captions first keeps an earlier report from showing if the user cancels below.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.text = ""
        myform.text = ""
        ' cdt1 and cdt2 are class-level dates, and the rest of the report reads them rather than
        ' the parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim pcrs As ADODB.Recordset
            pcrs = New ADODB.Recordset
            Dim pcsql1 As String
            pcsql1 = "SELECT yearfrom, yearto,prefix From company"
            pcrs.Open(pcsql1, pcds, ADODB.CursorTypeEnum.adOpenStatic)
            ' A non-date, or a value equal to the default Date, counts as unset, and then the
            ' range comes from the company year columns.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = pcrs!yearfrom
                cdt1.AddDays(-1)
                cdt2 = pcrs!yearto
                cdt1.AddDays(+1)
                Dim paydate As Date
                paydate = pcrs!yearfrom
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            pcrs.Close()
            ' When Sk_CallDateDialog returns 5, the function closes the connection and exits
            ' before any report is built. The caller then gets Nothing, because no return value
            ' has been set.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                pcds.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    pcds.Close()
                    Exit Function
                End If
            End If
        End If

        Dim sfromdate As String
        Dim stoDate As String

        ' Dates go into the SQL as #MM/dd/yyyy# literals, so the month comes first whatever the
        ' machine's locale is.
        sfromdate = Format(cdt1, "MM/dd/yyyy")
        stoDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim gcustquery, gcusttitle, gcustwidth, gcustalign As String
        Dim gcolswidth, gcolsalign As String
        Dim gcolshead1, gcolshead2, gcolshead3 As String
        Dim gfrmcaption, gpostype As String
        Dim vsman, vseriesname As String

        ' Each comma-separated entry is one option row in MSHFlexGrid1. Rows 1 to 6 are read back
        ' below as the invoice-type and option flags.
        gpostype = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,ONE LINE SPACE,ORDER BY PARTY,JOURNAL INCLUDED,SHOW PARTY ALSO"
        gcusttitle = "SELECT"
        gcustwidth = "3500"
        gcustalign = "1"

        ' Account type 30 limits the list to the party records that are used as salesmen, and
        ' those names later filter on Salespersonno.
        gcustquery = "Select Distinct Party.Pname As Party From Party Where Party.accounttype = (30) Order By Party.Pname"
        gcolshead1 = "SALESMAN NAME"
        gcolswidth = "3500"
        gcolsalign = "1"

        vsman = "Select districtname From district Order By districtname"
        gcolshead2 = "HQtr NAME"
        gcolswidth = "3500"
        gcolsalign = "1"

        vseriesname = "Select Seriesname From BillSeries Order By Seriesname"
        gcolshead3 = "BILL-SERIES"
        gcolswidth = "3500"
        gcolsalign = "1"

        gfrmcaption = "Select Invoice Type/Salesman/HQtr/Bill Series wise Report"

        ' Shows the selection dialog and loads three lists into it, all with the same width and
        ' alignment strings. The salesman list fills MSHFlexGrid2, the HQtr list fills
        ' MSHFlexGrid3 and the bill-series list fills MSHFlexGrid4.
        Call Sk_LoadCusparty(gpostype, 1, gcusttitle, gcustwidth, gcustalign, 1, pcds, 1, "", "HQtr SUB-TOTAL", gcustquery, 0, gcolshead1, gcolswidth, gcolsalign, 1, pcds, vsman, 0, gcolshead2, gcolswidth, gcolsalign, 1, pcds, vseriesname, 0, gcolshead3, gcolswidth, gcolsalign, 1, pcds, "", 0, 0, 0, 0, 0, 0, 0, True, gfrmcaption, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            pcds.Close()
            Exit Function
        End If

        ' A grid with only its header row has no salesmen to report on.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            SK_FrmCusparty.Close()
            pcds.Close()
            Exit Function
        End If

        Dim vtran As Integer
        ' The first two option rows pick the invoice sources. Row 1 alone gives 1 (opening plus
        ' sale), row 2 alone gives 2 (opening plus transfer-out), and both or neither give 3 (all
        ' three).
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                vtran = 3
            Else
                vtran = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                vtran = 2
            Else
                vtran = 3
            End If
        End If

        Dim ICusAll As Integer
        Dim vcus, vcust, vproduct, vpro, vscheme As String
        Dim gi As Integer

        ICusAll = 0
        ' This scan starts at row 0, while the collecting loop starts at row 1. When no row is
        ' checked, ICusAll stays 0 and every salesman is included.
        For gi = 0 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(gi, 1)) = 1 Then
                ICusAll = 5
                Exit For
            End If
        Next
        For gi = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If ICusAll = 0 Or Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(gi, 1)) = 1 Then
                If vcus = "" Then
                    ' Names are wrapped in single quotes with embedded quotes doubled, so O'Neil
                    ' and Rao become 'O''Neil','Rao' for the SQL IN lists.
                    vcus = Chr(39) + Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(gi, 2), "'", "''") + Chr(39)
                Else
                    vcus = vcus + "," + Chr(39) + Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(gi, 2), "'", "''") + Chr(39)
                End If
            End If
        Next

        ' Only checked HQtr rows are kept. If none is checked, vpro stays empty and the district
        ' filter is left out below.
        For gi = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(gi, 1)) = 1 Then
                If vpro = "" Then
                    vpro = Chr(39) + Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(gi, 2), "'", "''") + Chr(39)
                Else
                    vpro = vpro + "," + Chr(39) + Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(gi, 2), "'", "''") + Chr(39)
                End If
            End If
        Next

        Dim ICusbill As Integer
        ICusbill = 0
        For gi = 0 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(gi, 1)) = 1 Then
                ' Each checked series becomes a prefix match on the invoice number. Series A and B
                ' give "Cinvno Like 'A%' Or Cinvno Like 'B%'", and ICusbill is set to 5 to show
                ' that a series filter exists.
                vscheme = Replace(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(gi, 2), "'", "''") & "%"
                If vproduct = "" Then
                    vproduct = "Cinvno Like '" & vscheme & "'"
                Else
                    vproduct = vproduct & " Or Cinvno Like '" & vscheme & "'"
                End If
                ICusbill = 5
            End If
        Next

        Dim vbrkpg, vclosing, vbonus, ifoot, verpage As Integer
        ' Check1 sets the page-break flag. Option rows 3 to 6 set the closing, bonus, journal
        ' (verpage) and per-party (ifoot) flags.
        If SK_FrmCusparty.Check1.Checked = True Then
            vbrkpg = 1
        Else
            vbrkpg = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            vclosing = 1
        Else
            vclosing = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
            vbonus = 1
        Else
            vbonus = 0
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
            verpage = 1
        Else
            verpage = 0
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(6, 1) = 1 Then
            ifoot = 1
        Else
            ifoot = 0
        End If


        ' vcust stays Nothing unless the per-party step below fills it.
        vcust = Nothing

        If ifoot = 1 Then
            If LTrim(RTrim(vpro)) <> "" Then
                ' Each source query returns the parties whose documents are not fully paid and
                ' that have both a salesman and a party code. Opening balances are limited to type
                ' Distribution and are not date-filtered. Sales and transfer-outs must fall inside
                ' the date range.
                OpQuery1L = "SELECT distinct party_1.pname As Party,party_1.pcode FROM ((Openingbalance LEFT JOIN party AS party_1 ON Openingbalance.pcode = party_1.pcode) LEFT JOIN party ON Openingbalance.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where Ltrim(rtrim(Party.Pname)) In (" + vcus + ") And district.districtname In (" + vpro + ")  And Openingbalance.Dramount > Openingbalance.paid And Openingbalance.Type = 'Distribution' And Openingbalance.Salespersonno Is Not Null And Openingbalance.Pcode is not null"
                OpQuery2L = "SELECT distinct party_1.pname As Party,party_1.pcode FROM ((sale LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where Ltrim(rtrim(Party.Pname)) In (" + vcus + ") And district.districtname In (" + vpro + ") And Sale.Invdate Between #" + (sfromdate) + "# And #" + (stoDate) + "# And Sale.gross > sale.paid And Sale.Salespersonno Is Not Null And Sale.Pcode is not null"
                OpQuery3L = "SELECT distinct party_1.pname As Party,party_1.pcode FROM ((Transferout LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode) LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where Ltrim(rtrim(Party.Pname)) In (" + vcus + ") And district.districtname In (" + vpro + ") And Transferout.Invdate Between #" + (sfromdate) + "# And #" + (stoDate) + "# And Transferout.gross > Transferout.Paid And Transferout.Salespersonno Is Not Null And Transferout.Pcode is not null"

            Else
                OpQuery1L = "SELECT distinct party_1.pname As Party,party_1.pcode FROM ((Openingbalance LEFT JOIN party AS party_1 ON Openingbalance.pcode = party_1.pcode) LEFT JOIN party ON Openingbalance.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where Ltrim(rtrim(Party.Pname)) In (" + vcus + ") And Openingbalance.Dramount > Openingbalance.paid And Openingbalance.Type = 'Distribution' And Openingbalance.Salespersonno Is Not Null And Openingbalance.Pcode is not null"
                OpQuery2L = "SELECT distinct party_1.pname As Party,party_1.pcode FROM ((sale LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where Ltrim(rtrim(Party.Pname)) In (" + vcus + ") And Sale.Invdate Between #" + (sfromdate) + "# And #" + (stoDate) + "# And Sale.gross > sale.paid And Sale.Salespersonno Is Not Null And Sale.Pcode is not null"
                OpQuery3L = "SELECT distinct party_1.pname As Party,party_1.pcode FROM ((Transferout LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode) LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where Ltrim(rtrim(Party.Pname)) In (" + vcus + ") And Transferout.Invdate Between #" + (sfromdate) + "# And #" + (stoDate) + "# And Transferout.gross > Transferout.Paid And Transferout.Salespersonno Is Not Null And Transferout.Pcode is not null"
            End If
            ' gfrmcaption is reused here to hold the party-picker SQL instead of a form caption.
            gfrmcaption = ""

            ' Both branches join the same source queries for a given vtran. Only the trailing
            ' whitespace differs, so vbonus does not change the party list.
            If Val(vbonus) > 0 Then
                If vtran = 1 Then
                    gfrmcaption = "" & OpQuery1L & " UNION " & OpQuery2L & " "
                Else
                    If vtran = 2 Then
                        gfrmcaption = "" & OpQuery1L & " UNION " & OpQuery3L & " "
                    Else
                        If vtran = 3 Then
                            gfrmcaption = "" & OpQuery1L & " UNION " & OpQuery2L & " UNION " & OpQuery3L & " "
                        End If
                    End If
                End If
            Else
                If vtran = 1 Then
                    gfrmcaption = "" & OpQuery1L & " UNION " & OpQuery2L & ""
                Else
                    If vtran = 2 Then
                        gfrmcaption = "" & OpQuery1L & " UNION " & OpQuery3L & " "
                    Else
                        If vtran = 3 Then
                            gfrmcaption = "" & OpQuery1L & " UNION " & OpQuery2L & " UNION " & OpQuery3L & ""
                        End If
                    End If
                End If

            End If
            If verpage > 0 Then
                Dim opsqlb As String
                opsqlb = ""
                ' Adds journal parties with an unpaid debit in the date range, but only those
                ' whose code appears on sales booked to the selected salesmen.
                opsqlb = "SELECT distinct party.pname AS Party,party.pcode FROM (JOURNAL LEFT JOIN journaldetail ON journaldetail.mno=journal.mno) LEFT JOIN party ON journaldetail.Pcode = party.pcode WHERE journaldetail.dramount >paid AND JOURNAL.MDATE Between #" & (sfromdate) & "# And #" & (stoDate) & "# And Ltrim(Rtrim(party.pcode)) In (Select pcode from (Select distinct Sale.Pcode from (sale LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) LEFT JOIN party ON sale.Salespersonno = party.pcode WHERE party.pname in (" & (vcus) & "))) "
                gfrmcaption = gfrmcaption + " Union " + opsqlb
            End If

            gcolshead1 = "PARTY NAME"
            gcolswidth = "3500,1"
            gcolsalign = "1,1"
            ' Shows the dialog a second time with the union query, and each returned row is one
            ' party that can be checked.
            Call Sk_LoadCusparty(gfrmcaption, 0, gcolshead1, gcolswidth, gcolsalign, 1, pcds, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            ' Column 3 of each checked row is joined with commas into vcust, with no quoting, and
            ' is passed on to the report.
            For gi = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(gi, 1)) = 1 Then
                    If vcust = "" Then
                        vcust = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(gi, 3) & ""
                    Else
                        vcust = vcust + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(gi, 3) & ""
                    End If
                End If
            Next
            ' Rejecting the party picker stops the report even though the first dialog was
            ' accepted.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_FrmCusparty.Close()
                pcds.Close()
                Exit Function
            End If
        End If

        SK_FrmCusparty.Close()
        ' DispStack is passed by value, so the caller learns the new depth only from key "1" of
        ' the return value. The array elements are shared with the caller.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Salesman Wise Outstandings|PMS|" & CStr(13)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(vtran)
        DispRecord(DispStack, 4) = vcus
        DispRecord(DispStack, 5) = vpro
        DispRecord(DispStack, 6) = CStr(ICusbill)
        DispRecord(DispStack, 7) = vproduct
        DispRecord(DispStack, 8) = CStr(vbrkpg)
        DispRecord(DispStack, 9) = CStr(vclosing)
        DispRecord(DispStack, 10) = CStr(vbonus)
        DispRecord(DispStack, 11) = sfromdate
        DispRecord(DispStack, 12) = stoDate
        DispRecord(DispStack, 13) = CStr(cdt1)
        DispRecord(DispStack, 14) = CStr(cdt2)

        ' The report routine gets the full set of filters. That includes verpage, ifoot and vcust,
        ' which are not among the stack columns 0 to 14.
        Call SK_OutStandingsSalesManWise(myform, constring, vtran, vcus, vpro, ICusbill, vproduct, vbrkpg, vclosing, vbonus, verpage, sfromdate, stoDate, cdt1, cdt2, LoginOperator, RptMenuPath, RptLegend, LetterFormat, ifoot, vcust)

        ' retval11 is a class-level holder that is cleared and refilled on each successful run.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        pcds.Close()
        SK_OutStandingsSalesManWise_Main = retval11
    End Function
End Class
