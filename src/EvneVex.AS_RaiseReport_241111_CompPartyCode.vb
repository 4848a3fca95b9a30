' Fills the form's five-column grid with one row per party that bought the chosen companies'
' products in the date range, showing bill count, product count, products per bill and unique
' products. A first query lists distinct company and party pairs from sales, transfers out or
' both, chosen by DataFrom. When isGroup is set, parties are listed under yellow company heading
' rows; otherwise each party appears once. Each party row then makes its own as_getDetails call,
' and the colon-separated result is split into the four value columns. A progress window opened on
' the first record can cancel the run midway. At the end the title and range go to the user log
' and the connection is closed.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' CompCode and PartyCode are spliced unchanged into SQL IN lists, so each must already be the
    ''' body of such a list, for example 12,15. The date range is applied through cdt1 and cdt2.
    ''' </summary>
    Public Sub AS_RaiseReport_241111(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal CompCode As String, ByVal PartyCode As String, ByVal isGroup As Boolean, ByVal DataFrom As Integer, ByVal loginoperator As String)

        ' A failing statement is skipped and execution goes on with the next one. A failed query
        ' or grid call therefore does not stop the later logging and cleanup steps.
        On Error Resume Next

        Dim er As clsPmsErrorLog = New clsPmsErrorLog
        '************************************************************************************************
        '*   This function is used to provide the view of the requested Report.                                 *
        '*   Input parameter is MYFORM = current form
        '************************************************************************************************

        Dim LocCnn As New ADODB.Connection
        ' This one connection serves the party query here, and it stays open until the end of the
        ' method or until the run is cancelled.
        LocCnn.Open(constring)

        Dim bName As String, csinsi As Integer
        Dim Row1 As Integer, j As Integer
        Dim ProgMsg As String, Msg1 As String
        Dim scriptid As Integer, noscript As Integer
        Dim cnt1 As Double

        Dim foundCnt As Integer, i As Integer
        Dim loc_Sql As String, loc_Sql1 As String, loc_Sql2 As String, loc_Sql3 As String
        Dim loc_Sql4 As String, campcode As String
        Dim tcnt3 As Double, campno As Integer, DeptCode As Double
        Dim tcnt As Double, csinhq As Integer
        Dim tmpcstat As String
        Dim tmpcyr As String, cMon As Integer
        Dim tmpcmon As String
        Dim TempAns1 As String, TempAns2 As String, TempAns3 As String


        Dim records As Object

        Dim myds As ADODB.Recordset
        myds = New ADODB.Recordset

        Dim csinno As Integer, cscrpnm As String
        Dim Rpt_Type As String, rptno As Integer, tmpname As String
        Dim tmpstr As String, tmppcode As String, tmpstr1 As String

        Dim csno As Double, u As Integer

        Dim rNo As Long
        Dim BrandLoopEnd As Integer, Tmp1Brand As String
        Dim Tmp2Brand As String
        Dim Tmp3Brand As String, Tmp4Brand As String
        Dim gridRows As Long
        Dim ArrValue() As String
        Dim tmploc_Sql As String
        Dim Title As String
        Dim Partyname As String
        Dim CompName As String
        Dim tmpstr2 As String
        Dim tmpvalue As String

        tmpstr = ""

        ' csinsi has not been assigned yet, so it is 0 here and the form is shown.
        If csinsi = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        Title = "Billing Trend Company / Party Wise" 'Report Name From Cross Tab

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' tmpstr is still empty at this point, so the label holds only the title and the dd/MM/yy
        ' date range.
        myform.Label3.Text = Title & tmpstr & " From : " & Format(cdt1, "dd/MM/yy") & " to " & Format(cdt2, "dd/MM/yy")
        myform.Text = Title

        With myform
            With .MSHFlexGrid1
                'Set column
                .set_Cols(5)

                'Set number of rows
                .Rows = 0
                ' Setting Rows to 0 first clears any earlier report, and then row 0 becomes the
                ' header row.
                .Rows = .Rows + 1
                'Set header
                .set_TextMatrix(.Rows - 1, 0, IIf(rptno = 1, "COMPANY NAME", "PARTY NAME"))
                .set_ColWidth(0, 3000)
                .set_ColAlignment(0, 1)
                .set_ColAlignmentFixed(0, 1)

                .set_TextMatrix(.Rows - 1, 1, "TOT BILL")
                .set_ColWidth(1, 1100)
                ' In the grid's alignment settings, 7 is right-center, used for the numeric
                ' columns, and 1 is left-center, used for the name column.
                .set_ColAlignment(1, 7)
                .set_ColAlignmentFixed(1, 7)
                .set_TextMatrix(.Rows - 1, 2, "TOT PRODUCT ")
                .set_ColWidth(2, 1500)
                .set_ColAlignment(2, 7)
                .set_ColAlignmentFixed(2, 7)

                .set_TextMatrix(.Rows - 1, 3, "PRODUCT AVG/BILL")
                .set_ColWidth(3, 2100)
                .set_ColAlignment(3, 7)
                .set_ColAlignmentFixed(3, 7)

                .set_TextMatrix(.Rows - 1, 4, "UNIQUE PRODUCT")
                .set_ColWidth(4, 1800)
                .set_ColAlignment(4, 7)
                .set_ColAlignmentFixed(4, 7)


                If isGroup = True Then
                    ' This blank row sits between the header and the first company heading.
                    .Rows = .Rows + 1
                End If

                Dim loc_Desc As String
                loc_Desc = ""
                If isGroup = True Then
                    loc_Desc = " order by brandname,pname,hqtr"
                Else
                    loc_Desc = " order by pname,hWQtr"
                End If

                loc_Sql3 = ""
                If isGroup = True Then
                    ' The dates are written as #MM/dd/yyyy# literals, so the invdate filter does
                    ' not depend on the machine's date format, and BETWEEN includes both end days.
                    loc_Sql3 = "SELECT DISTINCT CompanyTbl.pname AS CompanyName, PartyTable.pname AS PartyName, CompanyTbl.pcode AS CompCode, PartyTable.pcode AS PartyCode " & _
                               "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN party CompanyTbl ON product.company = CompanyTbl.pcode) INNER JOIN party PartyTable ON sale.pcode = PartyTable.pcode) " & _
                               "WHERE (product.company IN (" & CompCode & ")) AND (sale.pcode IN (" & PartyCode & ")) and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"

                    loc_Sql4 = "SELECT DISTINCT CompanyTbl.pname AS CompanyName, PartyTable.pname AS PartyName, CompanyTbl.pcode AS CompCode, PartyTable.pcode AS PartyCode " & _
                               "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) INNER JOIN party CompanyTbl ON product.company = CompanyTbl.pcode) INNER JOIN party PartyTable ON transferout.pcode = PartyTable.pcode) " & _
                               "WHERE (product.company IN (" & CompCode & ")) AND (transferout.pcode IN (" & PartyCode & ")) and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
                Else
                    ' The outer DISTINCT keeps only party name and code. Pairs (company A, party
                    ' P1) and (company B, P1) therefore collapse into a single P1 row.
                    loc_Sql3 = "select distinct Partyname,PartyCode from (SELECT DISTINCT CompanyTbl.pname AS CompanyName, PartyTable.pname AS PartyName, CompanyTbl.pcode AS CompCode, PartyTable.pcode AS PartyCode " & _
                               "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN party CompanyTbl ON product.company = CompanyTbl.pcode) INNER JOIN party PartyTable ON sale.pcode = PartyTable.pcode) " & _
                               "WHERE (product.company IN (" & CompCode & ")) AND (sale.pcode IN (" & PartyCode & ")) and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#)"
                    loc_Sql4 = "select distinct Partyname,PartyCode from (SELECT DISTINCT CompanyTbl.pname AS CompanyName, PartyTable.pname AS PartyName, CompanyTbl.pcode AS CompCode, PartyTable.pcode AS PartyCode " & _
                               "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) INNER JOIN party CompanyTbl ON product.company = CompanyTbl.pcode) INNER JOIN party PartyTable ON transferout.pcode = PartyTable.pcode) " & _
                               "WHERE (product.company IN (" & CompCode & ")) AND (transferout.pcode IN (" & PartyCode & ")) and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#) "

                End If
                ' DataFrom 1 reads sales, 2 reads transfers out, and any other value reads both.
                If DataFrom = 1 Then
                    If isGroup = True Then
                        loc_Sql = "Select CompanyName,PartyName,CompCode,PartyCode From (" & loc_Sql3 & ")" & " order by companyName,partyName"
                    Else
                        loc_Sql = "Select PartyName,PartyCode From (" & loc_Sql3 & ")" & " order by partyName"
                    End If

                ElseIf DataFrom = 2 Then
                    If isGroup = True Then
                        loc_Sql = "Select CompanyName,PartyName,CompCode,PartyCode From (" & loc_Sql4 & ")" & " order by companyName,partyName"
                    Else
                        loc_Sql = "Select PartyName,PartyCode From (" & loc_Sql4 & ")" & " order by partyName"
                    End If

                Else
                    If isGroup = True Then
                        ' UNION, not UNION ALL, drops a pair found in both sources, so each
                        ' company and party pair is listed once.
                        loc_Sql = "Select CompanyName,PartyName,CompCode,PartyCode From (" & loc_Sql3 & " union " & loc_Sql4 & ")" & " order by companyName,partyName"
                    Else
                        loc_Sql = "Select PartyName,PartyCode From (" & loc_Sql3 & " union " & loc_Sql4 & ")" & " order by partyName"
                    End If
                End If
                myds = Nothing
                myds = New ADODB.Recordset
                ' A static cursor is needed so that RecordCount and AbsolutePosition return real
                ' counts instead of -1.
                myds.Open(loc_Sql, LocCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                Dim cmpcd As Long
                Dim cmpnm As String = ""


                If DataFrom = 1 Then
                    tmpstr = "SALE"
                ElseIf DataFrom = 2 Then
                    tmpstr = "TRANSFEROUT"
                Else
                    tmpstr = "SALE/TRANSFEROUT"
                End If
                If myds.RecordCount > 0 Then
                    records = myds.RecordCount
                    Do While Not myds.EOF = True
                        i = i + 1
                        csinno = myds.AbsolutePosition
                        j = csinno
                        ProgMsg = "Billing Trend Company / Party Wise" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        ' AbsolutePosition 1 means the first record, which opens the progress
                        ' window. Every later record asks pmsProcessStatus whether the user
                        ' cancelled.
                        If Val(j) = 1 Then
                            csinsi = pmsSetProcess("Please Wait !!! Preparing Report.....", ProgMsg)
                        Else
                            If pmsProcessStatus(csinsi) Then
                                myds.Close()
                                myds = Nothing
                                LocCnn.Close()
                                ' A cancel ends the sub at once and leaves the rows added so far
                                ' in the grid.
                                Exit Sub
                            End If
                        End If

                        Msg1 = "Gathering Information....."

                        If isGroup = True Then
                            ' When CompCode is null, cmpcd keeps the previous row's code, and that
                            ' code is then passed to as_getDetails.
                            If Not IsDBNull(myds.Fields("CompCode").Value) Then
                                cmpcd = myds.Fields("CompCode").Value
                            End If
                            ' A heading is written whenever the company name changes. This depends
                            ' on the ORDER BY putting companyName first; otherwise a company would
                            ' get a new heading each time it reappeared.
                            If cmpnm = "" Or cmpnm <> myds.Fields("CompanyName").Value Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, myds.Fields("CompanyName").Value)
                                cmpnm = myds.Fields("CompanyName").Value

                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = System.Drawing.Color.Yellow
                                .CellFontBold = True

                            End If
                        End If

                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, myds.Fields("partyname").Value)
                        If Not IsDBNull(myds.Fields("Partycode").Value) Then
                            ' In grouped mode the lookup gets the single company of this heading,
                            ' and ungrouped it gets the whole CompCode list, so an ungrouped row
                            ' covers all the chosen companies together.
                            tmpstr1 = as_getDetails(constring, myds.Fields("Partycode").Value, IIf(isGroup = True, cmpcd, CompCode), DataFrom)
                        End If
                        ' The result is read as four colon-separated values in header order. For
                        ' example, "12:30:2.5:8" gives 12 bills, 30 products, 2.5 products per
                        ' bill and 8 unique products.
                        ArrValue = VB.Split(tmpstr1, ":")
                        .set_TextMatrix(.Rows - 1, 1, ArrValue(0))
                        .set_TextMatrix(.Rows - 1, 2, ArrValue(1))
                        .set_TextMatrix(.Rows - 1, 3, ArrValue(2))
                        .set_TextMatrix(.Rows - 1, 4, ArrValue(3))


                        myds.MoveNext()
                    Loop
                End If
                ' A blank row is added at the end. FixedRows = 1 keeps row 0 as the fixed header
                ' while scrolling.
                .Rows = .Rows + 1
                .FixedRows = 1
                .Col = 1
                .set_ColAlignmentFixed(0, 1)

            End With

            ' The recordset may already have been released, so it is closed only if it is still
            ' open.
            If Not IsNothing(myds) = True Then
                If myds.State = ADODB.ObjectStateEnum.adStateOpen Then
                    myds.Close()
                End If
                myds = Nothing
            End If

            ' The form caption and only the first 200 characters of the label are logged.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, loginoperator)

            ' This closes the progress window opened by pmsSetProcess. If no record was read,
            ' csinsi is still 0.
            Call pmsCloseProcess(csinsi)

        End With

        LocCnn.Close()

        myds = Nothing
        GC.Collect()

    End Sub
End Class
