' Two report entry points gather the report date range and the user's selections, then start a
' report and record it on a display stack. Each one checks the dates and falls back to the
' company's year bounds or a date dialog. It then builds the lookup queries for the date range and
' passes them to Sk_Modcusparty.Sk_LoadCusparty. Afterwards it reads the checked rows from the
' grids of SK_FrmCusparty and joins them into comma lists. Last, it pushes a descriptor row onto
' DispRecord, calls the matching summary or detail routine, and returns the updated stack and
' array through the shared retval11.
Imports System.Collections.Specialized

Partial Public Class EvneVex


#Region "Order Importance"

#End Region

    ''' <summary>
    ''' Scheme circular entry point, party by company. Selections are read from SK_FrmCusparty after
    ''' it is loaded. Grid4 picks summary or detail, Grid3 gives company names, Grid1 gives party
    ''' names and Grid2 gives party codes. The dates and lists are then handed to the summary or
    ''' detail routine.
    ''' </summary>
    Function MR_SchemeCircularPartyComp_main_g06072019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error skips to the next statement. A failed query or a missing grid cell
        ' leaves variables at their defaults instead of stopping the function, so the empty-list
        ' checks near the end act as the real guard.
        On Error Resume Next
        Dim chk2 As String
        Dim cn As New ADODB.Connection

        cn.Open(constring)
        ' The caller's form grid is emptied before the chosen report fills it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim fromdate1 As Date, str1 As String, str3 As String, str33 As String, str4 As String
        Dim i As Integer, j As Integer, l As Integer, c As Integer, str5 As String, str6 As String
        Dim ChkDateYN As Object, q As Integer, cmpnamestr As String, chk23 As String
        Dim chk1 As String, chk4 As String, partynamestr As String, prodnamestr As String
        Dim cmpcode As String, fromdate As String, todate As String

        Dim chk5 As String, prodcodestr As String, partycodestr As String
        Dim prodcriteria As Integer, prodcriteria1 As Integer
        Dim partycriteria As Integer, partycriteria1 As Integer
        Dim cmpcriteria As Integer, cmpcriteria1 As Integer, reporttype As Boolean
        Dim chk3 As String, str40 As String, groupqrystr As String
        Dim chk33 As Object, chk44 As Object

        str1 = ""
        str33 = ""

        ' cdt1 and cdt2 are fields shared across the partial class, so the dates chosen here are
        ' also visible to the report routines called later.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            str3 = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(str3, cn, 3)

            ' If either date is missing or holds only the midnight time value, the company's
            ' yearfrom and yearto bounds are used as the range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                fromdate1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs.Close()

            ' In this branch the date dialog is shown every time. A return value of 5 closes the
            ' connection and ends the function before any selection form opens.
            ChkDateYN = SK_ModGlobal.Sk_CallDateDialog(constring, 0)
            If ChkDateYN = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal report date in use, the dialog appears only when the supplied
            ' dates are unusable.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                ChkDateYN = SK_ModGlobal.Sk_CallDateDialog(constring, 0)
                If ChkDateYN = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If


        ' Dates are written month first, because the queries below wrap them in # delimiters as
        ' Jet/Access date literals.
        str1 = Format(cdt1, "MM/dd/yyyy")
        str33 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' This company query keeps only schemes whose Fromdate to todate window covers the whole
        ' report range, since the start date must be on or after Fromdate and the end date on or
        ' before todate.
        str3 = "select distinct party.pname,party.pcode from (companyscheme left join companyschemedetail on companyscheme.sno=companyschemedetail.sno) " & _
            "left join party on companyscheme.pcode=party.pcode where  # " & str1 & "# >= companyschemedetail.Fromdate and # " & str33 & "# <=companyschemedetail.todate order by party.pname "

        str4 = "Company,Code"
        str6 = "1,1"
        str5 = "2800,800"

        ' The group query uses the same coverage test, reached through the scheme detail products
        ' and their group names.
        groupqrystr = "Select distinct [group].groupname,[group].gno from (companyschemedetail " & _
                " left join  Product on companyschemedetail.pno1=Product.pno1)" & _
                "left join [group] on Product.groupname=[group].groupname where # " & str1 & "# >= companyschemedetail.Fromdate and # " & str33 & "# <=companyschemedetail.todate order by [group].groupname"

        chk1 = "Group,Code"
        chk4 = "1,1"
        chk23 = "1800,800"


        ' Unlike the scheme queries, the party list is driven by sales invoices dated inside the
        ' range, joined out to any matching scheme detail.
        str40 = "Select distinct party.pname,party.pcode from (((sale left join saledetail on sale.invno=saledetail.invno) left join companyschemedetail on saledetail.pno1=companyschemedetail.pno1)left join companyscheme on companyschemedetail.sno=companyscheme.sno)" & _
                 "left join party on sale.pcode=party.pcode where sale.invdate between # " & str1 & "# and # " & str33 & "# order by party.pname "

        chk5 = "Party,Pcode:"
        prodcodestr = "1,1"
        partycodestr = "2800,800"

        ' The options string lists Summary first, so a check in the first option row selects the
        ' summary report below.
        chk2 = "|SL|Summary,Detail"
        chk3 = "Select:"
        chk33 = "1"
        chk44 = "1200"

        Dim rs1 As New ADODB.Recordset
        ' Each query is passed with its caption string, its column widths and a flag string, and
        ' the option list comes last. The results are read back from the form's grids rather than
        ' returned by the call.
        Sk_Modcusparty.Sk_LoadCusparty(str40, 0, chk5, partycodestr, prodcodestr, 1, cn, 0, "", "", groupqrystr, 0, chk1, chk23, chk4, 1, cn, str3, 0, str4, str5, str6, 1, cn, chk2, 1, chk3, chk44, chk33, 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ' A check in the reject box means the user cancelled, so the connection and form are
        ' closed with no report.
        If Sk_Modcusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Sk_Modcusparty.SK_FrmCusparty.Close()
            Exit Function
        End If

        Dim mode As Integer = 0

        ' A party grid that holds only its header row has nothing to select, so the function stops
        ' here.
        If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then cn.Close() : Sk_Modcusparty.SK_FrmCusparty.Close() : Exit Function
        If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            ' 2nd row is checked
            reporttype = True

        Else
            reporttype = False
            '2nd row is default.
        End If

        j = 0
        If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid3.rows = 1 Then cn.Close() : Sk_Modcusparty.SK_FrmCusparty.Close() : Exit Function
        ' Only checked rows are collected. For example, with rows A, B and C where A and C are
        ' checked, cmpnamestr becomes "A,C".
        For i = 1 To Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid3.rows - 1
            If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                If cmpnamestr = "" Then
                    cmpnamestr = Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    cmpnamestr = cmpnamestr & "," & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
                c = c + 1
                j = j + 1
            End If
        Next

        ' When nothing is checked, every row is taken, so the same grid gives "A,B,C". No
        ' selection therefore means all companies.
        If j = 0 Then
            For i = 1 To Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid3.rows - 1
                If cmpnamestr = "" Then
                    cmpnamestr = Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    cmpnamestr = cmpnamestr & "," & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
                c = c + 1
            Next
        End If

        j = 0
        If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then Exit Function
        ' Party names follow the same pattern: checked rows first, or all rows when none are
        ' checked.
        For i = 1 To Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.rows - 1
            If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If partynamestr = "" Then
                    partynamestr = Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    partynamestr = partynamestr & "," & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                c = c + 1
                j = j + 1
            End If
        Next

        If j = 0 Then
            For i = 1 To Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If partynamestr = "" Then
                    partynamestr = Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    partynamestr = partynamestr & "," & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                c = c + 1
            Next
        End If
        j = 0
        partycodestr = ""
        ' Party codes come from column 2 and are each wrapped in single quotes, so two checked
        ' codes P1 and P3 give "'P1','P3'", ready for use in query text.
        For i = 1 To Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
            If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If partycodestr = "" Then
                    partycodestr = "'" & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                Else
                    partycodestr = partycodestr & "," & "'" & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                End If
                c = c + 1
                j = j + 1
            End If
        Next

        If j = 0 Then
            For i = 1 To Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If partycodestr = "" Then
                    partycodestr = "'" & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                Else
                    partycodestr = partycodestr & "," & "'" & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                End If
                c = c + 1
            Next
        End If

        ' Everything needed has been copied out of the form, so both the connection and the form
        ' can be released before the report runs.
        cn.Close()
        Sk_Modcusparty.SK_FrmCusparty.Close()


        ' Without any party or company names there is nothing to report, so the user is told and
        ' no stack entry is made.
        If partynamestr = "" Then
            MsgBox("No Party Found!!,Exiting")
            Exit Function
        End If
        If cmpnamestr = "" Then
            MsgBox("No Company Found!!,Exiting")
            Exit Function
        End If

        If reporttype = True Then

            ' The new stack slot holds the report title, form, connection string, formatted dates,
            ' the dates as text, mode, company list and quoted party codes. The party names are
            ' not stored in it.
            DispStack = DispStack + 1

            DispRecord(DispStack, 0) = "Scheme Circular Party Wise Company Wise Summary  Report |PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = str1
            DispRecord(DispStack, 4) = str33
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = mode
            DispRecord(DispStack, 8) = cmpnamestr
            DispRecord(DispStack, 9) = partycodestr
            MR_SchemeCircularPartyComp_g06072019(myform, constring, str1, str33, cdt1, cdt2, mode, cmpnamestr, partynamestr, partycodestr, LoginOperator, RptMenuPath, RptLegend, letterformat)

        Else
            ' The detail branch fills the same ten slots as the summary branch, with only the
            ' title differing.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Scheme Circular Party Wise Company Wise Detail  Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = str1
            DispRecord(DispStack, 4) = str33
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = mode
            DispRecord(DispStack, 8) = cmpnamestr
            DispRecord(DispStack, 9) = partycodestr

            MR_SchemeCircularPartyCompdetail_g06072019(myform, constring, str1, str33, cdt1, cdt2, mode,
                cmpnamestr, partynamestr, partycodestr, LoginOperator, RptMenuPath,
                                                                     RptLegend, letterformat)
        End If

        ' The updated stack counter and record array are returned under keys "1" and "2", because
        ' the ByVal parameters do not carry them back to the caller.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

    End Function

    ''' <summary>
    ''' Loyalty entry point. The string dates are converted, a type choice and party list are
    ''' gathered through the shared selection form, and the invoice-wise or LR-wise loyalty routine
    ''' is called. A stack entry is recorded in the same way as the scheme report.
    ''' </summary>
    Function LoyaltyDetailSummary_main_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, _
                                       ByVal cddt1 As String, ByVal cddt2 As String, _
                                       ByVal DispStack As Object, ByVal DispRecord(,) As Object,
                                        LoginOperator As String,
                                        Optional ByVal RptLegend As String = "", Optional ByVal RptMenuPath As String = "",
                                        Optional ByVal Letterformat As Integer = 0)
        On Error Resume Next

        Dim cn As New ADODB.Connection

        cn.Open(constring)

        ' CDate converts the string parameters to dates. The validation below still tests the
        ' converted values for the unset midnight value.
        cdt1 = CDate(cddt1)
        cdt2 = CDate(cddt2)

        '******************Datavalidation*************

        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim str3 As String, fromdate1 As Date

            ' Same fallback as the scheme report: the company year bounds apply when either date
            ' is unusable.
            str3 = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(str3, cn, 3)


            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then

                cdt1 = rs.Fields("yearfrom").Value

                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)

                fromdate1 = rs.Fields("yearfrom").Value

                cdt1.AddDays(-1)
            Else
                cdt1 = CDate(cddt1)
                cdt2 = CDate(cddt2)
            End If

            rs.Close()

            Sk_ModGlobal.Sk_CallDateDialog(constring, 0)
        Else

            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                Sk_ModGlobal.Sk_CallDateDialog(constring, 0)
            End If
        End If


        ' Month-first text is used again, for the # date literals in the party query.
        Dim str1 As String = Format(cdt1, "MM/dd/yyyy")
        Dim str2 As String = Format(cdt2, "MM/dd/yyyy")

        ' The string parameters are refreshed from the final dates, so stack slots 3 and 5 end up
        ' holding the same text.
        cddt1 = CStr(cdt1)
        cddt2 = CStr(cdt2)
        '******************customer party criteria *************
        Dim chk3 As String
        Dim chk33, chk44, chk As String
        Dim cusparty10, cusparty11 As String, cusparty12 As String
        Dim cusparty15 As String, cusparty151 As String, cusparty16 As String, cusparty17 As String
        Dim partytype, prodtype, cmptype As Integer
        Dim partynamestr As String, partycodestr As String
        Dim j, k As Integer, cnt, i As Integer
        Dim intv As Integer

        ' Detail is listed first here, so the first option row maps to the detail routine and the
        ' second to the summary routine.
        chk3 = "|SL|Detail,Summary"
        chk = "Select Type"
        chk33 = "2000"
        chk44 = "2"

        '**************Party Selection Query Logic***************

        cusparty10 = "SELECT party.PNAME ,party.PCODE FROM party LEFT JOIN sale ON sale.pcode=party.pcode where " & _
                        "SALE.invdate between # " & str1 & "# and # " & str2 & " #  UNION  SELECT party.PNAME AS PNAME,party.PCODE AS PCODE FROM party LEFT JOIN " & _
                        "transferout ON transferout.pcode=party.pcode where TRANSFEROUT.invdate between # " & str1 & "# and # " & str2 & " # AND party.accounttype=1 " & _
                        "ORDER BY pname"
        cusparty11 = "Party Name, Sno"
        cusparty15 = "2000, 2000"
        cusparty16 = "1,1"

        cusparty12 = "|SL|INVOICE WISE"
        Dim cusparty8, cusparty13, cusparty14 As String
        cusparty8 = "SELECT"
        cusparty13 = "2000"
        cusparty14 = "1"

        ' The type options come first in this call, then the party query, then the single INVOICE
        ' WISE option. So Grid1 holds the type, Grid2 the parties and Grid3 that option.
        Sk_Modcusparty.Sk_LoadCusparty(chk3, 2, chk, chk33, chk44, 2, cn, 0, "", "", cusparty10, 0, cusparty11, cusparty15, cusparty16, 1, cn, cusparty12, 1, cusparty8, cusparty13, cusparty14, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        '******************User Input End ************

        Dim groupcodestr As String

        If Sk_Modcusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        Dim cusparty18 As Integer
        Dim cusparty19 As String
        Dim cusparty20 As String
        Dim cusparty21 As Integer

        ' A Row of -1 on the type grid ends the function before any selection is read.
        If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.Row = -1 Then cn.Close() : Exit Function

        ' Row 1 (Detail) sets cusparty18 to 1 and row 2 (Summary) sets it to 2. If neither is
        ' checked it stays 0, and neither report routine runs below.
        If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then 'InvoiceWise_Button selected
            cusparty18 = 1
        ElseIf Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then 'LR No wise
            cusparty18 = 2
        End If

        If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.rows = 1 Then cn.Close() : Exit Function

        ' Column 3 feeds the name list cusparty20 and column 2 feeds cusparty19. cusparty21 counts
        ' the checked rows so the all-rows fallback can follow.
        For i = 1 To Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
            If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If cusparty20 = "" Then
                    cusparty20 = Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    cusparty20 = cusparty20 & "," & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If

                If cusparty19 = "" Then
                    cusparty19 = Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                Else
                    cusparty19 = cusparty19 & "," & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                End If

                cnt = cnt + 1
                cusparty21 = cusparty21 + 1
            End If
        Next

        ' No checked party means every listed party is used. For example, three rows give three
        ' comma-separated entries in each list.
        If cusparty21 = 0 Then
            For i = 1 To Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If cusparty20 = "" Then
                    cusparty20 = Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    cusparty20 = cusparty20 & "," & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If

                If cusparty19 = "" Then
                    cusparty19 = Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                Else
                    cusparty19 = cusparty19 & "," & Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                End If

                cnt = cnt + 1
            Next
        End If

        ' cusparty21 is reused here. After the count it becomes a 0 or 1 flag taken from the
        ' INVOICE WISE option row and is passed to the report routine.
        cusparty21 = 0
        If Sk_Modcusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            cusparty21 = 1
        Else
            cusparty21 = 0
        End If


        If Sk_Modcusparty.SK_FrmCusparty.Check1.Checked = True Then
            intv = 1
        Else
            intv = 0
        End If

        ' An empty party list means the query found no activity in the range. In that case no
        ' stack entry is made and nothing is returned.
        If cusparty20 = "" Then
            MsgBox("No Data In Selected Period")
            cn.Close()
            Exit Function
        Else
            cn.Close()
            Sk_Modcusparty.SK_FrmCusparty.Close()
            ' The loyalty stack entry fills only slots 0 to 6, with no mode or selection lists.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "LoyaltyProgram, LoyaltyDetailSummary|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cddt1
            DispRecord(DispStack, 4) = cddt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)

        End If

        ' The report routine receives the party list and the flag, and the dates in both text and
        ' date form.
        If cusparty18 = 2 Then
            LoyaltyDetailSummary_Original(myform, constring, str1, str2, cdt1, cdt2, cusparty20, cusparty21, LoginOperator)
        Else
            If cusparty18 = 1 Then
                LoyaltyDetailDetail_Original(myform, constring, str1, str2, cdt1, cdt2, cusparty20, cusparty21, LoginOperator)
            End If
        End If

        ' As in the scheme entry point, the updated stack counter and record array are returned
        ' through retval11 under keys "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

    End Function




End Class
