' Builds a sale report filtered by head quarter, party and product group, and hands the chosen
' filters to a detail routine. The main sub opens an ADODB connection and settles the report
' period, either from the company year or from a date dialog. It then fills a selection form with
' the districts, parties and groups that had sales or transfer-outs in that period. Ticked rows in
' each grid become delimited filter strings, and a fourth grid picks sale, transfer-out or both.
' These values are pushed onto the caller's display stack before the detail routine runs and the
' form is shown.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex


    ''' <summary>
    ''' Turns a "rate+margin" batch string into "discount:margin" text (Chr(58) is the colon). For
    ''' example, amt 1000 and batch "10+5" give a discount of 100.00, a net of 900 and a margin of
    ''' 45, so the result is "100.00:45.00". A batch of "10" has no margin part and gives
    ''' "100.00:0.00". An empty batch ignores amt and returns only the formatted DISCOUNT and a
    ''' colon, so 12.5 gives "12.50:".
    ''' </summary>
    Private Function AS_GetValueForBatchToPrint_191111(ByVal amt As Double, ByVal batch As String, ByVal DISCOUNT As Double) As String
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        If batch <> "" Then
            Dim rate, Margin, Margin1, discamt1, neratepurpose As Double
            Dim strline1() As String
            strline1 = Split(batch, "+")
            rate = Val(strline1(0))
            ' Without a "+" there is no second element, so the margin defaults to zero.
            If strline1.Length > 1 Then
                Margin = Val(strline1(1))
            Else
                Margin = 0.0
            End If
            ' The discount is rounded to two decimals here, before it is subtracted, so the margin
            ' is computed on the rounded net amount.
            discamt1 = Format(Val(amt) * (Val(rate / 100#)), "#0.00")
            neratepurpose = Val(amt) - Val(discamt1)
            Margin1 = Val(neratepurpose) * (Val(Margin / 100#))
            AS_GetValueForBatchToPrint_191111 = Format(Val(discamt1), "#0.00") & Chr(58) & Format(Val(Margin1), "#0.00")
        Else
            AS_GetValueForBatchToPrint_191111 = Format(Val(DISCOUNT), "#0.00") & Chr(58)

        End If
    End Function


    ''' <summary>
    ''' Entry point for the report. The selected head quarters, parties and groups, together with
    ''' the sale/transfer-out choice, are gathered from the selection form and passed to the detail
    ''' routine.
    ''' </summary>
    Public Sub as_SaleReportHqtr_ProductGroupWise_191111_Main_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next


        Dim ms_SQL As String

        'Connection for database
        Dim cn_Rptdb As New ADODB.Connection
        cn_Rptdb.Open(constring)  'Open Datbase connection
        ' Clears the target grid so no rows or columns from a previous run remain before the
        ' detail routine fills it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim i As Integer
        myform.Label3.Text = ""
        myform.Text = "Sale Report - Hqtr Wise/Group Wise"

        ' The working period starts from the passed dates and may be replaced below by
        ' company-year or dialog values.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then 'date taken from main form UseReportDateUniv = false
            Dim xs_rs As New ADODB.Recordset
            'condition to retrieve date from company file for the first time
            ms_SQL = "SELECT yearfrom, yearto,prefix From company"
            xs_rs.Open(ms_SQL, cn_Rptdb, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Under Option Strict Off the string "12:00:00 AM" converts to the default Date value,
            ' so an unset date counts as missing here, just like a non-date.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                ' Missing dates fall back to the company's yearfrom/yearto, and yearfrom is also
                ' stored in Module1.h_cdt1.
                cdt1 = xs_rs("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = xs_rs("yearto").Value
                cdt1.AddDays(1)
                Module1.h_cdt1 = xs_rs("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            xs_rs.Close()


            'store date in variable 
            If Sk_CallDateDialog(constring, 0) = 5 Then cn_Rptdb.Close() : Exit Sub


        Else '-Use universal report date date taken from main form UseReportDateUniv = true

            ' With universal report dates the dialog is shown only when a date is missing. A
            ' dialog result of 5 closes the connection and leaves without a report.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn_Rptdb.Close() : Exit Sub
            End If


        End If
        Dim st1, st2 As String
        ' The MM/dd/yyyy text is embedded between # delimiters as date literals in the queries
        ' below.
        st1 = Format(cdt1, "MM/dd/yyyy")
        st2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Sub
        If Not IsDate(cdt2) Then Exit Sub

        Dim mshq, mspdt, mQty As String

        ' Lists the districts of parties with accounttype 1 that have a sale or a transfer-out in
        ' the period. A party without a district still appears, as 'BLANK' with number 0, because
        ' of the RIGHT JOIN and the IIf null checks. UNION merges duplicates across the two
        ' tables.
        mshq = "SELECT DISTINCT IIf(isnull(district.districtname),'BLANK',district.districtname) AS districtname, IIf(isnull(district.districtno) ,0,district.districtno) AS districtno  FROM sale INNER JOIN (district RIGHT JOIN party ON district.districtno = party.partydistrict) ON sale.pcode = party.pcode  Where (((party.accounttype) = 1)) and sale.invdate between #" & st1 & "# and #" & st2 & "# union " & _
               "SELECT DISTINCT IIf(isnull(district.districtname),'BLANK',district.districtname) AS districtname, IIf(isnull(district.districtno) ,0,district.districtno) AS districtno  FROM transferout INNER JOIN (district RIGHT JOIN party ON district.districtno = party.partydistrict) ON transferout.pcode = party.pcode  Where (((party.accounttype) = 1)) and transferout.invdate between #" & st1 & "# and #" & st2 & "# "

        ' Party list drawn from both sales and transfer-outs in the period, with no accounttype
        ' filter.
        mspdt = "SELECT distinct party.pname, party.pcode, party.partydistrict FROM sale INNER JOIN party ON sale.pcode = party.pcode where sale.invdate between #" & st1 & "# and  #" & st2 & "# ORDER BY party.pname " & _
                "  union SELECT distinct party.pname, party.pcode, party.partydistrict FROM transferout INNER JOIN party ON transferout.pcode = party.pcode where transferout.invdate between #" & st1 & "# and  #" & st2 & "#  ORDER BY party.pname "

        mQty = "select groupname from [group] order by [groupname]"

        ' Fills the selection form with head quarter, party and group grids plus a fixed SALE/TOUT
        ' choice grid.
        Call Sk_LoadCusparty(mshq, 0, "HEAD QUARTER,CODE", "3600", "0", 1, cn_Rptdb, 0, "", "", mspdt, 0, "PARTY NAME,CODE", "3600", "0", 1, cn_Rptdb, mQty, 0, "GROUP", "3600", "0", 1, cn_Rptdb, "|SL|SALE,TOUT", 1, "", "3600", "0", 1, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        Dim mmstr1, mmstr2, mmstr3 As String
        Dim qq As Integer
        ' If the selection was rejected, the form and connection are closed and nothing is
        ' reported.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            If cn_Rptdb.State = 1 Then
                cn_Rptdb.Close()
            End If
        Else
            Dim z2 As Integer
            ' Filters are built only when the first grid has rows beyond its header; otherwise the
            ' sub exits.
            If (SK_FrmCusparty.MSHFlexGrid1.Rows <> 1) Then
                z2 = 0
                mmstr1 = ""
                mmstr2 = ""
                mmstr3 = ""
                qq = 1

                ' Column 1 holds the tick flag and column 3 the code. Ticked codes are
                ' comma-joined, so codes 4 and 7 give "4,7".
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                        If mmstr1 = "" Then
                            mmstr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        Else
                            mmstr1 = mmstr1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        End If
                        z2 = 1
                    End If
                Next


                ' When nothing is ticked, every row is taken, so an empty selection means all head
                ' quarters.
                If z2 = 0 Then

                    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If mmstr1 = "" Then
                            mmstr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        Else
                            mmstr1 = mmstr1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        End If
                    Next
                End If

                z2 = 0
                ' Parties follow the same rule: ticked codes from column 3, or every code when
                ' none is ticked.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                        If mmstr2 = "" Then
                            mmstr2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                        Else
                            mmstr2 = mmstr2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                        End If
                        z2 = 1
                    End If
                Next


                If z2 = 0 Then

                    For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If mmstr2 = "" Then
                            mmstr2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                        Else
                            mmstr2 = mmstr2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                        End If
                    Next
                End If

                'group

                z2 = 0
                ' Groups use names from column 2, joined with "|PMS|" instead of commas. As above,
                ' no tick means all groups.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1)) = 1 Then
                        If mmstr3 = "" Then
                            mmstr3 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                        Else
                            mmstr3 = mmstr3 & "|PMS|" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                        End If
                        z2 = 1
                    End If
                Next

                If z2 = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                        If mmstr3 = "" Then
                            mmstr3 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                        Else
                            mmstr3 = mmstr3 & "|PMS|" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                        End If
                    Next
                End If


                ' qq is 1 when only the first choice row (SALE in the option list) is ticked and 2
                ' when only the second (TOUT) is ticked. Both, or neither, give 3.
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 0 Then
                    qq = 1

                Else
                    If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
                        qq = 2
                    Else
                        qq = 3
                    End If
                End If


            Else
                Exit Sub
            End If
            SK_FrmCusparty.Close()
            If cn_Rptdb.State = 1 Then
                cn_Rptdb.Close()
            End If

            ' Pushes a new display-stack entry holding the title, form, connection string, dates
            ' and filters, which are the same values passed to the detail routine below.
            DispStack = DispStack + 1

            DispRecord(DispStack, 0) = "Product Wise Report For Sales Man"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = st1
            DispRecord(DispStack, 6) = st2
            DispRecord(DispStack, 7) = mmstr1
            DispRecord(DispStack, 8) = mmstr2
            DispRecord(DispStack, 9) = mmstr3
            DispRecord(DispStack, 10) = CStr(qq)


            ' The detail routine receives the resolved period and filter strings and fills myform
            ' before it is shown.
            as_SaleReportHqtr_ProductGroupWise_1_191111_g170318(myform, constring, cdt1, cdt2, st1, st2, mmstr1, mmstr2, mmstr3, qq, LoginOperator)
            myform.Show()
            Exit Sub
        End If

    End Sub
End Class
