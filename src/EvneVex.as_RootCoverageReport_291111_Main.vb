' Builds a root activity report. The public entry clears the given form and settles the report
' date range into the shared cdt1/cdt2 fields. It then shows a selection form for headquarters,
' companies and invoice type, passes the chosen codes to the report preparer and records the run
' on a display stack. The private helper reads those same cdt1/cdt2 fields, so its ranges only
' mean something once the entry has set them; for one party it counts invoices, detail lines,
' average lines per invoice and distinct products across sale, transfer-out or both tables. Both
' methods open their own ADODB connection and run under On Error Resume Next, so a failing step is
' skipped rather than raised.
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns "invoices:lines:average:distinct products" for party PartyCode, limited to products
    ''' whose company is in CompCode, a comma-separated list placed straight into an SQL IN clause.
    ''' FromTbl 1 reads sale/saledetail, 2 reads transferout/transferoutdetail, and any other value
    ''' combines both.
    ''' </summary>
    Private Function as_getDetails(ByVal constring As String, ByVal PartyCode As Double, ByVal CompCode As String, Optional ByVal FromTbl As Integer = 1) As String

        ' With errors resumed, a failed query leaves its total at the zero set below, so a result
        ' string is still produced.
        On Error Resume Next
        Dim cls1 As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)

        Dim sqlstr As String
        Dim sqlstr1 As String
        Dim asql As String

        Dim TotalInvCount As Long
        Dim TotalProductcount As Long
        Dim TotalAvgProd As Long
        Dim TotalSKU As Long

        Dim saleinvtot As New ADODB.Recordset

        TotalInvCount = 0
        TotalProductcount = 0
        TotalAvgProd = 0
        TotalSKU = 0


        ' The inner query lists each invoice number once, so an invoice with several matching
        ' lines counts once; dates use the #MM/dd/yyyy# literal form of Jet/Access SQL and come
        ' from the shared cdt1/cdt2 fields.
        sqlstr = "select count(invno) as TotInv From(SELECT DISTINCT saledetail.invno FROM  ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN " & _
        "product ON saledetail.pno1 = product.pno1) WHERE (product.company in (" & CompCode & ") ) AND (sale.pcode=" & PartyCode & " ) and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#)"
        sqlstr1 = "select count(invno) as TotInv From(SELECT DISTINCT transferoutdetail.invno FROM  ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN " & _
        "product ON transferoutdetail.pno1 = product.pno1) WHERE (product.company in (" & CompCode & ") ) AND (transferout.pcode=" & PartyCode & " ) and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#)"
        If FromTbl = 1 Then
            asql = sqlstr
        ElseIf FromTbl = 2 Then
            asql = sqlstr1
        Else
            ' UNION ALL of two single-row counts followed by SUM adds the sale and transfer-out
            ' invoice counts; e.g. 5 sale invoices and 3 transfers give 8.
            asql = " select sum(totInv) as totInv from (" & sqlstr & " union all " & sqlstr1 & ")"
        End If
        saleinvtot = Nothing
        saleinvtot = New ADODB.Recordset
        ' A static cursor makes RecordCount a real row count rather than -1.
        saleinvtot.Open(asql, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        If saleinvtot.RecordCount > 0 Then
            TotalInvCount = saleinvtot.Fields.Item("TotInv").Value
        End If

        If Not IsNothing(saleinvtot) Then
            If saleinvtot.State = 1 Then saleinvtot.Close()
            saleinvtot = Nothing
        End If

        sqlstr = ""
        sqlstr1 = ""
        ' Unlike the invoice query there is no DISTINCT here: every matching detail line counts,
        ' so a product appearing twice on one invoice counts twice.
        sqlstr = "SELECT COUNT(saledetail.pno1) AS TotProd  FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
                "WHERE (product.company in(" & CompCode & ")) AND (sale.pcode=" & PartyCode & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
        sqlstr1 = "SELECT COUNT(transferoutdetail.pno1) AS TotProd  FROM ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                "WHERE (product.company in(" & CompCode & ")) AND (transferout.pcode=" & PartyCode & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
        If FromTbl = 1 Then
            asql = sqlstr
        ElseIf FromTbl = 2 Then
            asql = sqlstr1
        Else
            asql = " select sum(totProd) as totProd from (" & sqlstr & " union all " & sqlstr1 & ")"
        End If
        saleinvtot = Nothing
        saleinvtot = New ADODB.Recordset
        saleinvtot.Open(asql, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        If saleinvtot.RecordCount > 0 Then
            TotalProductcount = saleinvtot.Fields.Item("totprod").Value
            saleinvtot.Close()
        End If

        ' The quotient is assigned to a Long and so is rounded: 11 lines over 4 invoices give
        ' 2.75, stored as 3.
        If TotalProductcount > 0 Then
            TotalAvgProd = TotalProductcount / TotalInvCount
        End If

        sqlstr = ""
        sqlstr1 = ""

        ' Distinct product numbers give the SKU count; in the combined case plain UNION (not UNION
        ' ALL) drops products found in both tables, so a product both sold and transferred counts
        ' once.
        sqlstr = "SELECT DISTINCT saledetail.pno1 FROM  ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
                "WHERE (product.company IN (" & CompCode & ")) AND (sale.pcode =" & PartyCode & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
        sqlstr1 = "SELECT DISTINCT transferoutdetail.pno1 FROM  ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                "WHERE (product.company IN (" & CompCode & ")) AND (transferout.pcode =" & PartyCode & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
        If FromTbl = 1 Then
            asql = sqlstr
        ElseIf FromTbl = 2 Then
            asql = sqlstr1
        Else
            asql = sqlstr & " union " & sqlstr1
        End If
        saleinvtot = Nothing
        saleinvtot = New ADODB.Recordset
        saleinvtot.Open(asql, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        ' With the static cursor, the row count is the number of distinct products.
        TotalSKU = saleinvtot.RecordCount

        If Not IsNothing(saleinvtot) Then
            If saleinvtot.State = 1 Then saleinvtot.Close()
            saleinvtot = Nothing
        End If

        Dim instring As String

        ' Fields are joined with ':' in the order invoices, lines, average, SKUs; e.g. "4:11:3:7".
        instring = TotalInvCount & ":" & TotalProductcount & ":" & TotalAvgProd & ":" & TotalSKU

        If cn1.State = 1 Then cn1.Close()

        as_getDetails = instring
    End Function
    ''' <summary>
    ''' Returns retval11 holding the incremented stack index under key "1" and the DispRecord array
    ''' under key "2"; early exits leave the return value unset, so Nothing comes back.
    ''' </summary>
    Public Function as_RootCoverageReport_291111_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        On Error Resume Next

        Dim cls1 As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)

        ' Grid and captions are reset before any selection, so an aborted run leaves an empty
        ' form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        Dim asql As String
        Dim hqcode, compcode As String
        Dim invtype As Integer

        Dim j As Integer
        Dim utdt1, utdt2 As String
        Dim dt1 As Date

        With myform
            .Label3.Text = ""
            .Text = "ROOT ACTIVITY RPT"
        End With

        ' cdt1/cdt2 are class-level and also read by as_getDetails, so they must be set before the
        ' report runs.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When report-wide dates are off, an unset range falls back to yearfrom/yearto from the
        ' company table.
        If UseReportDateUniv = False Then
            Dim yrRecordset As New ADODB.Recordset
            asql = "SELECT yearfrom, yearto,prefix From company"
            yrRecordset.Open(asql, cn1, 3)

            ' Comparing to "12:00:00 AM" matches the uninitialized Date value (1/1/0001 at
            ' midnight), which is how an unset range is recognized.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = yrRecordset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = yrRecordset.Fields("yearto").Value
                cdt1.AddDays(1)

                dt1 = yrRecordset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            yrRecordset.Close()
            ' A dialog return of 5 aborts the run: the connection is closed and nothing is
            ' returned.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn1.Close()
                Exit Function
            End If
        Else
            ' With report-wide dates, the dialog is shown only when the range is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn1.Close()
                    Exit Function
                End If
            End If
        End If

        ' These month-first text copies of the range are stored on the display stack and passed to
        ' the report preparer.
        utdt1 = Format(cdt1, "MM/dd/yyyy")
        utdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        Dim csrpoption As Integer
        csrpoption = 0


        Dim hqname1, hqcode1, hqruleid As String
        Dim compname1, compcode1, compruleid As String
        Dim cusname1, cuscode1, cusruleid, cuscheck As String

        Dim hqcheck, compcheck As String
        Dim hqch As Boolean
        Dim FrmCusLabel As String

        ' The HQ list adds a 'BLANK' entry with district number 0 ahead of the real districts;
        ' UNION also removes duplicate rows.
        hqname1 = "select districtname,districtno from (SELECT 'BLANK' AS districtname,0 as districtno from district union select districtname,districtno from district) order by districtname "
        hqcode1 = "HQtr NAME,CODE"
        hqruleid = "3600"
        hqcheck = "0"
        ' Company choices are the parties with accounttype 2.
        compname1 = "SELECT party.pname, party.pcode from party where accounttype=2 order by pname"
        compcode1 = "COMPANY NAME,CODE"
        compruleid = "3600"
        compcheck = "0"

        ' The third list offers two invoice types, SALE and TOUT in that order; rows 1 and 2 of
        ' the third grid are read back below.
        cusname1 = "|SL|SALE,TOUT"
        cuscode1 = ""
        cusruleid = "3600"
        cuscheck = "0"

        FrmCusLabel = "Select HQtr / Company / Invoice Type"
        ' The selection form's grids are read after this call, so it must complete before the
        ' loops below.
        Sk_ModCusparty.Sk_LoadCusparty(hqname1, 0, hqcode1, hqruleid, hqcheck, 1, cn1, 0, "", "", compname1, 0, compcode1, compruleid, compcheck, 1, cn1, cusname1, 1, cuscode1, cusruleid, cuscheck, 1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, FrmCusLabel, "", "", False)

        ' Rejecting the form ends the run without a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn1.Close()
            Exit Function
        Else


            ' A grid holding only its header row means there were no HQ entries to choose from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn1.Close()
                Exit Function
            End If
            hqcode = ""
            compcode = ""
            invtype = 1

            ' Column 1 holds the tick (1 when chosen) and column 3 the code; ticked codes are
            ' joined with commas, e.g. "4,7,9".
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1)) = 1 Then
                    If hqcode = "" Then
                        hqcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        hqcode = hqcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    csrpoption = 1
                End If
            Next

            ' Nothing ticked means all HQs, so every row's code is taken.
            If csrpoption = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If hqcode = "" Then
                        hqcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        hqcode = hqcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                Next
            End If

            ' Reset so that the company grid's own ticks decide its fallback.
            csrpoption = 0

            If hqcode = "" Then
                cn1.Close()
                Exit Function
            End If

            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 1)) = 1 Then
                    If compcode = "" Then
                        compcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        compcode = compcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                    csrpoption = 1
                    ' hqch records that companies were picked explicitly rather than defaulted to
                    ' all.
                    hqch = True
                End If
            Next

            If csrpoption = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If compcode = "" Then
                        compcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        compcode = compcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                Next
            End If

            If compcode = "" Then
                cn1.Close()
                Exit Function
            End If

            ' Sale only gives 1, transfer-out only gives 2, and both or neither give 3, matching
            ' the FromTbl values of as_getDetails.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
                invtype = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                invtype = 2
            Else
                invtype = 3
            End If

            SK_FrmCusparty.Close()

            ' DispStack is passed by value, so the new index reaches the caller only through
            ' retval11; DispRecord is an array reference, so the row written here is visible to
            ' the caller.
            DispStack = DispStack + 1
            ' The row stores the caption tag, form, connection string, dates in both forms, the
            ' chosen codes, the invoice type and the hqch flag.
            DispRecord(DispStack, 0) = "ROOT ACTIVITY RPT|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = utdt1
            DispRecord(DispStack, 6) = utdt2
            DispRecord(DispStack, 7) = compcode
            DispRecord(DispStack, 8) = hqcode
            DispRecord(DispStack, 9) = CStr(invtype)
            DispRecord(DispStack, 10) = CStr(hqch)


            ' The report preparer receives the comma lists, the invoice type and the hqch flag.
            AS_PrepairReport_291111(myform, constring, cdt1, cdt2, utdt1, utdt2, compcode, hqcode, invtype, hqch, LoginOperator)

            myform.Show()
            ' Only the local reference is cleared; the form shown above stays open.
            myform = Nothing

            ' retval11 is shared class state, cleared so that only this run's pair is returned.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            cn1.Close()

            as_RootCoverageReport_291111_Main = retval11
        End If

    End Function
End Class
