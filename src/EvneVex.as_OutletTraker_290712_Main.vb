' Builds an outlet tracker report from a user's selections. It opens an ADODB connection and
' settles the date range, either from the arguments or from the company year and a date dialog. It
' then shows a three-grid selection form and turns the checked rows into comma-separated code
' lists and a report flag. It pushes the request onto the caller's display stack before running
' as_OutletTraker_290712. It returns retval11, which holds the new stack depth and the stack
' array, or Nothing when the user cancels or the input is incomplete.
Partial Public Class EvneVex
    '*****************************OUTLET TRAKER SALESMAN WISE**************************************************
    Public Function as_OutletTraker_290712_Main(ByVal myform As Object, ByVal constring As String, UseReportDateUniv As Object, ByVal cddt1 As Date, cddt2 As Date, _
    ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Errors do not stop execution, so the code checks Err.Number only where it clears Err
        ' first and tests right after the call.
        On Error Resume Next
        Dim rstcompany As ADODB.Recordset
        Dim cntcon, vsql, vsql1, vsql2 As String
        Dim ReportFlag As Integer

        Dim Dispname As String
        Dim SqlStr, strGrid1, strGrid2, strGrid3, vGrid1ColWidth, vGrid2ColWidth, vGrid3ColWidth, vWillContain_Head_Gr1, vWillContain_Head_Gr3, vTitle As String
        Dim strGrid1TxtMatrix(), FromDate, ToDate, strGrid2_Company As String
        Dim x As Integer
        Dim iRows
        Dim iCount

        Dim i As Object
        Dim RptCount As Integer
        Dim File As String
        Dim CompName As String
        Dim AsOnDate As String
        Dim CurrentYear As String

        Dim msg As Object

        Dim RetStr1, RetStr2 As String
        Dim Count1, Count2 As Integer
        Dim Grid1Count, Grid2Count As Integer
        Dim str1, str2 As String
        Dim J As Integer
        Dim Choice As String
        Dim Sku As String

        Dim AsOnDate_Year, AsOnDate_Month, AsOnDate_Day As String
        Dim StartYear As String

        Dim Sk_StartDate, Sk_EndDate As Date


        as_OutletTraker_290712_Main = Nothing

        Dim seterr As clsPmsErrorLog = New clsPmsErrorLog
        Dim skcn As ADODB.Connection = New ADODB.Connection



        ' Clearing Err first means the test below reflects only the Open call, and a failed open
        ' shows its message and returns Nothing.
        Err.Clear()
        skcn.Open(constring)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        End If

        ' The calling form is late-bound, so these members are resolved at run time; its grid and
        ' captions are emptied before any selection is made.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""


        Dim Criteria As String
        Dim Criteria1 As String
        Dim FkName As String
        Dim i2, j2 As Integer
        Dim strgrid2arr As String
        Dim strWillContain_Head As String
        Dim Headstr2 As String
        Dim Headstr1 As String
        Dim SqlstrDynamic As String
        Dim vheadstr2arr
        Dim vheadstr1arr As String
        Dim Headstr2New As String
        Dim Headstr2From As String
        Dim Grid2CodeValues As String
        Dim Grid2BarValues As String
        Dim count3 As Integer
        Dim FromDate1 As Date
        Dim ToDAte1 As Date

        Dim findpath As Integer
        Dim cdformat As String
        Dim Criteria2 As String

        Dim vtodate As Date
        Dim DistCode As String
        Dim formRef As Object = myform

        ' cdt1 and cdt2 carry the working date range for the rest of the function and into the
        ' report call.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim vfromdate As String
        Dim rstdate As ADODB.Recordset
        Dim vtotvalue As String

        Dim SqlStr_company As String

        ' When report dates are not shared, a missing or midnight-only date falls back to the
        ' yearfrom and yearto of the company table's first row.
        If UseReportDateUniv = False Then
            rstdate = New ADODB.Recordset
            vsql1 = "SELECT yearfrom, yearto,prefix From company"
            rstdate.Open(vsql1, skcn, ADODB.CursorTypeEnum.adOpenStatic)

            If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) = True Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rstdate("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstdate("yearto").Value
                cdt1.AddDays(1)

                vtodate = CDate(rstdate("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rstdate.Close()

            ' If the date dialog returns 5, the connection is closed and the function returns
            ' Nothing; any other result continues with cdt1 and cdt2.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                skcn.Close()
                Return Nothing
            End If
        Else
            ' With shared report dates, the dialog appears only when a date is missing or holds
            ' just the midnight default.
            If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) = True Or cdt2 = CDate("12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    skcn.Close()
                    Return Nothing
                End If
            End If
        End If

        ' These MM/dd/yyyy strings are stored on the display stack and passed to the report, while
        ' the SQL below formats the dates again inside # delimiters.
        vfromdate = Format(cdt1, "MM/dd/yyyy")
        vtotvalue = Format(cdt2, "MM/dd/yyyy")


        Sk_StartDate = cdt1
        Sk_EndDate = cdt2

        If Not IsDate(cdt1) Then
            Return Nothing
        End If
        If Not IsDate(cdt2) Then
            Return Nothing
        End If

        ' The first grid lists the two invoice-type rows, and the second lists districts with a
        ' name and a code column.
        vWillContain_Head_Gr1 = "|SL|Distribution,TransferOut"
        vGrid1ColWidth = "3600"
        SqlStr = "Select districtname,districtno From district Order By districtname"
        vGrid2ColWidth = "3600,3600"

        Criteria1 = "Route Name,Code"


        ' The company list holds only companies with sale or transfer-out lines in the range, and
        ' UNION drops a company that appears in both.
        SqlStr_company = "Select party.pname, party.pcode from ((sale inner join saledetail on sale.invno=saledetail.invno) inner join product on saledetail.pno1=product.pno1) inner join party on product.company=party.pcode where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# union Select party.pname, party.pcode from ((transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join product on transferoutdetail.pno1=product.pno1) inner join party on product.company=party.pcode where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
        vGrid3ColWidth = "3600,3600"

        Headstr2 = "Company Name,Code"

        vTitle = "Select Invoice Type / Outlet / Company Wise Report"

        ' This call fills and shows the selection form, and the code below reads the user's
        ' choices back from its grids.
        Call Sk_LoadCusparty(vWillContain_Head_Gr1, 1, "", vGrid1ColWidth, "1,1", 1, skcn, 0, "", "", SqlStr, 0, Criteria1, vGrid2ColWidth, "1", 1, skcn, SqlStr_company, 0, Headstr2, vGrid3ColWidth, "", 1, skcn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, vTitle, "", "", False)


        ' A checked reject box means the user cancelled, so the function ends with its Nothing
        ' result.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            skcn.Close()
            Exit Function
        Else
            ' A single row means the first grid has only its header, so there is no invoice-type
            ' choice to read.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Return Nothing
            End If
            ' Column 1 of rows 1 and 2 holds each invoice type's check value, so Choice reads like
            ' "1,0".
            strGrid1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)
            strGrid2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)

            Choice = strGrid1 & "," & strGrid2

            Count1 = 0
            ' Each row whose column 1 is 1 adds its column 3 code; for example, checked rows coded
            ' D01 and D03 give "D01,D03".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                    If str1 = "" Then
                        str1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        str1 = str1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If

                    Count1 = 1
                End If
            Next


            ' With nothing checked, every district code is used, so an empty selection means all
            ' districts.
            If Count1 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If str1 = "" Then
                        str1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        str1 = str1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If

                Next
            End If


            Count2 = 0
            ' Companies are collected the same way, from column 3 of the rows checked in the third
            ' grid.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1)) = 1 Then
                    If str2 = "" Then
                        str2 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        str2 = str2 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    Count2 = 1
                End If
            Next


            ' With no company checked, all listed companies are included.
            If Count2 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If str2 = "" Then
                        str2 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        str2 = str2 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                Next
            End If

            ' The list can be empty only when the grid has no data rows, and the form and
            ' connection are closed before returning Nothing.
            If str1 = "" Then
                SK_FrmCusparty.Close()
                skcn.Close()
                Exit Function
            End If

            If str2 = "" Then
                SK_FrmCusparty.Close()
                skcn.Close()
                Exit Function
            End If

            strgrid2arr = Choice

            ' "1,1" and "0,0" both give flag 3, "0,1" gives 2 and "1,0" gives 1; any other text
            ' leaves ReportFlag at 0.
            If strgrid2arr = "1,1" Or strgrid2arr = "0,0" Then
                ReportFlag = 3
            ElseIf strgrid2arr = "0,1" Then
                ReportFlag = 2
            ElseIf strgrid2arr = "1,0" Then
                ReportFlag = 1
            End If

            '-----------------BODY PART ENDS HERE ----------------------

            formRef = Nothing

            SK_FrmCusparty.Close()

            ' DispStack is a local copy, so the caller learns the new depth only from item "1" of
            ' the result, while writes to the DispRecord array reach the caller's array.
            DispStack = DispStack + 1
            ' Row layout is title with tag and 8, form, connection string, district codes, company
            ' codes, flag, both formatted dates and both raw dates.
            DispRecord(DispStack, 0) = "OUTLET CONVERTER SALESMAN WISE" & "|PMS|" & CStr(8)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = str1
            DispRecord(DispStack, 4) = str2
            DispRecord(DispStack, 5) = CStr(ReportFlag)
            DispRecord(DispStack, 6) = vfromdate
            DispRecord(DispStack, 7) = vtotvalue
            DispRecord(DispStack, 8) = CStr(cdt1)
            DispRecord(DispStack, 9) = CStr(cdt2)

            ' The report runs with the same values just saved, so replaying the stack row
            ' reproduces this run.
            as_OutletTraker_290712(myform, constring, str1, str2, ReportFlag, vfromdate, vtotvalue, cdt1, cdt2, LoginOperator, RptMenuPath, RptLegend, "")

            ' retval11 is cleared before reuse, so earlier keys "1" and "2" do not make Add fail
            ' on duplicates.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            ' The connection was used only for the date lookup and the selection lists, so it is
            ' closed before the result is returned.
            skcn.Close()

            Return retval11
        End If


    End Function


    '*****************************OUTLET TRAKER SALESMAN WISE**************************************************

End Class
