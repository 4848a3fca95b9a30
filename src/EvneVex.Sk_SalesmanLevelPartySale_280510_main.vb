' Gathers the filters for a salesman, level and party wise sale report, then passes them to
' Sk_SalesmanLevelPartySale_280510. A date range is settled first, from the passed dates, the
' company financial year or a date dialog. Two Sk_LoadCusparty dialogs then run through
' SK_FrmCusparty: one for sale levels, and one for salesmen, HQtrs and bill series. The checked
' codes in each grid become a quoted, comma-separated list, and every row is taken when nothing is
' checked. The chosen filters are pushed as a new DispRecord entry, and the stack depth and the
' array are returned in retval11.
Imports VB = Microsoft.VisualBasic
Imports ADODB

Imports System.Data.SqlClient

Imports System
Imports System.Drawing
Imports System.Collections
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Net.Mail


Partial Public Class EvneVex


#Region " Class Level Declarations "

    ''' <summary>
    ''' The connection string must open a working ADODB connection, and DispRecord needs room for
    ''' row DispStack + 1 with columns 0 to 11. DispStack is ByVal, so the caller sees its new value
    ''' only through the returned retval11. DispRecord is an array, so the row written here also
    ''' shows in the caller's array. When a dialog is rejected or a grid has no data rows, the
    ''' function ends without setting a return value.
    ''' </summary>
    Function Sk_SalesmanLevelPartySale_280510_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, _
                                        ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                     ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' Any runtime error is skipped and execution goes on with the next statement. A failed
        ' query or grid read therefore leaves its variable at its previous value instead of
        ' stopping the report.
        On Error Resume Next

        Dim errlog As clsPmsErrorLog = New clsPmsErrorLog

        Dim cn As ADODB.Connection = New ADODB.Connection
        cn.Open(constring)


        Dim i As Object

        ' Clears the calling form's grid, label and caption before the dialogs run.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0 'AS WE LOAD SALES_MAN GRID AT LAST
        myform.Label3.Text = ""
        myform.text = "" 'TO SELECT ONLY ONE FILE FOR ONE SEE SEVERAL VALUES


        ' cdt1 and cdt2 hold the working range for the rest of the function. They start as the
        ' passed dates and may be replaced below.
        cdt1 = cddt1
        cdt2 = cddt2


        Dim saa As String

        Dim SeriesNameFld As String
        Dim NumFld As String
        Dim LevelFld As String
        Dim LevelNoFld As String
        Dim WWFld As String

        Dim billtypefld As String

        Dim IntoFld1 As String

        Dim LedgerTStr As String


        Dim NoofPar As Integer
        Dim partystr As String
        Dim partystr1 As String
        Dim partystr2 As String
        Dim partystr3 As String
        Dim ExtrStr As String

        Dim rptheader As String

        Dim spdf As Date

        Dim fromdate As String
        Dim endtodate As String

        Dim Call_PartyType As Integer


        If UseReportDateUniv = False Then
            Dim dts1 As ADODB.Recordset
            dts1 = New ADODB.Recordset
            partystr = "SELECT yearfrom, yearto,prefix From company"
            dts1.Open(partystr, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A Date compared with "12:00:00 AM" matches the default, unset Date value. If either
            ' date is unset, the range falls back to the company's yearfrom and yearto. The passed
            ' values are kept only when both dates are real.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = dts1.Fields("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = dts1.Fields("yearto").Value
                cdt1.AddDays(1)

                spdf = dts1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            dts1.Close()

            ' On this path Sk_CallDateDialog is always shown. A result of 5 closes the connection
            ' and ends the function.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the dialog is shown only when one of the dates is unset;
            ' otherwise the passed range is used as is.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The MM/dd/yyyy text goes into DispRecord and the report call, while cdt1 and cdt2 keep
        ' the Date values.
        fromdate = Format(cdt1, "MM/dd/yyyy")

        endtodate = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2


        ' First dialog, for sale type levels. The pipe-delimited partystr and the ProdLevel4 query
        ' are passed to Sk_LoadCusparty, and the choices are read back afterwards from
        ' SK_FrmCusparty's grids.
        partystr = "|SL|SALE,TRANSFEROUT"


        LevelNoFld = "1"
        WWFld = "3000"
        LevelFld = "SELECT SALE TYPE"

        'EXTRSTR2 IS FOR STORING INFORMATION ABOUT LEVEL WITH SERIES
        ExtrStr = "Select Sname,sno From ProdLevel4 Order By Sname"

        SeriesNameFld = "LEBEL,LEBEL NO"
        NumFld = "3000,1000"

        rptheader = "Select Invoice Type Level Wise Report"

        Call Sk_LoadCusparty(partystr, 1, LevelFld, WWFld, LevelNoFld, 1, cn, 0, "", "", ExtrStr, 0, SeriesNameFld, NumFld, LevelNoFld, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptheader, "", "", False)

        ' When this dialog is rejected, only the connection is closed. The Else branch is skipped,
        ' so no report runs and no value is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
        Else
            ' Rows 1 and 2 of column 1 in MSHFlexGrid1 are check flags. Both set or both clear
            ' gives 3, only row 1 gives 1, and only row 2 gives 2. For example, flags 1 and 0 give
            ' 1, and flags 0 and 0 give 3. And binds tighter than Or, so the first test reads as
            ' (both 1) Or (both 0).
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                Call_PartyType = 3 '"ALL"
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                Call_PartyType = 1 '"Cash"
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                Call_PartyType = 2 '"Credit"
            End If


            Dim jj As Integer


            '--- CHECK SELECTION OF BILLS  


            jj = 0
            ' A grid with only its header row offers no choices, so the report is abandoned.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function

            Else

                ' Column 1 holds the check flag and column 2 the code. Checked codes are joined in
                ' quotes with embedded apostrophes doubled, so codes A and O'K become 'A','O''K'.
                ' jj counts the checked rows for the fallback below.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                        If saa = "" Then
                            saa = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            saa = saa & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        End If
                        NoofPar = NoofPar + 1
                        jj = jj + 1
                    End If
                Next i


                ' Nothing checked means no filter, so every row's code is taken instead.
                If jj = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                        If saa = "" Then
                            saa = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            saa = saa & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        End If
                        NoofPar = NoofPar + 1

                    Next i
                End If

            End If

            ' Second dialog. Salesmen come from Party rows with accounttype 30, HQtrs from
            ' district and series from BillSeries, each loaded into its own grid of
            ' SK_FrmCusparty.
            partystr = "Select pname,pcode From Party Where accounttype = (30) Order By pname"

            LevelNoFld = "1"

            WWFld = "3000,1000"
            LevelFld = "SALESMAN,CODE"

            ExtrStr = "Select districtname,districtno From district Order By districtname"
            SeriesNameFld = "HQtr NAME, NO"
            NumFld = "3000,1000"

            LedgerTStr = "Select seriesname,billtype From BillSeries Order By Seriesname"

            billtypefld = "SERIES NAME,BILL TYPE"
            IntoFld1 = "3000,1000"

            rptheader = "Select Invoice Type SalesMan HQtr Series Wise Report "

            Call Sk_LoadCusparty(partystr, 0, LevelFld, WWFld, LevelNoFld, 1, cn, 0, "", "", ExtrStr, 0, _
                                                      SeriesNameFld, NumFld, LevelNoFld, 1, cn, LedgerTStr, 0, billtypefld, IntoFld1, LevelNoFld, 1, cn, "", 0, _
                                                      "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptheader, "", "", False)

            ' Unlike the first dialog, a rejection here closes the connection and exits at once.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            End If


            jj = 0

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            Else

                ' MSHFlexGrid1 now lists salesmen, so this builds partystr1 from column 2 with the
                ' same checked-or-all rule.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                        If partystr1 = "" Then
                            partystr1 = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                        Else
                            partystr1 = partystr1 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                        End If
                        NoofPar = NoofPar + 1
                        jj = jj + 1
                    End If
                Next i

                If jj = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If partystr1 = "" Then
                            partystr1 = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                        Else
                            partystr1 = partystr1 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                        End If
                        NoofPar = NoofPar + 1
                    Next i
                End If
            End If


            '--- CHECK SELECTION OF BILLS


            jj = 0
            ' MSHFlexGrid2 now lists HQtrs and gives partystr2 by the same rule; a header-only
            ' grid ends the function.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function

            Else

                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                        If partystr2 = "" Then
                            partystr2 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                        Else
                            partystr2 = partystr2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                        End If
                        NoofPar = NoofPar + 1
                        jj = jj + 1
                    End If
                Next i


                If jj = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                        If partystr2 = "" Then
                            partystr2 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                        Else
                            partystr2 = partystr2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                        End If

                        NoofPar = NoofPar + 1

                    Next i
                End If

            End If


            jj = 0
            ' MSHFlexGrid3 lists bill series and gives partystr3. A header-only grid again ends
            ' the function before anything is recorded.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                cn.Close()
                Exit Function

            Else

                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                    If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 1) = 1 Then
                        If partystr3 = "" Then
                            partystr3 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                        Else
                            partystr3 = partystr3 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                        End If
                        NoofPar = NoofPar + 1
                        jj = jj + 1
                    End If
                Next i


                If jj = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                        If partystr3 = "" Then
                            partystr3 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                        Else
                            partystr3 = partystr3 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                        End If

                        NoofPar = NoofPar + 1

                    Next i
                End If

            End If


            ' The dialog is closed only after all three grids have been read, because every list
            ' comes from its grids.
            SK_FrmCusparty.Close()


            ' The new entry goes one row above the caller's stack top. Column 0 names the report,
            ' and columns 3 to 11 hold the same dates, party type and lists passed to the report
            ' call below.
            DispStack = DispStack + 1

            DispRecord(DispStack, 0) = "SALESMAN/LEVEL/PARTY WISE SALE REPORT |PMS|" & 5  ' reportname
            DispRecord(DispStack, 1) = myform       'calling form
            DispRecord(DispStack, 2) = constring    'constring
            DispRecord(DispStack, 3) = fromdate
            DispRecord(DispStack, 4) = endtodate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(Call_PartyType)
            DispRecord(DispStack, 8) = saa 'Level
            DispRecord(DispStack, 9) = partystr1 'Salesman
            DispRecord(DispStack, 10) = partystr2   'HQtr
            DispRecord(DispStack, 11) = partystr3 'series
            ' The report itself is produced by Sk_SalesmanLevelPartySale_280510 from the dates,
            ' the party type and the four code lists: level, salesman, HQtr and series.
            Sk_SalesmanLevelPartySale_280510(myform, constring, fromdate, endtodate, _
                                        cdt1, cdt2, Call_PartyType, saa, _
                                       partystr1, partystr2, partystr3, _
                                       LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            ' retval11 is cleared before reuse, so it holds only key "1" with the new stack depth
            ' and key "2" with DispRecord.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()

            Return retval11

        End If

    End Function


#End Region

End Class
