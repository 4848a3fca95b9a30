' Builds a currency collection report by asking the user for a date range, then invoice types,
' then parties, and passing those choices to AS_CurrencyTransaction_151011. Each picker step runs
' through Sk_LoadCusparty and reads its ticks back from SK_FrmCusparty, so the pickers must run in
' this order. The dates live in the shared cdt1/cdt2 and are used by both the date dialog and the
' SQL. The report's arguments are pushed onto the caller's DispStack/DispRecord, and both are
' returned in retval11.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex


    Function as_CurrencyTransactionReport_151011_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "") As Object
        ' Any runtime error moves on to the next statement, so a failed query or grid read does
        ' not stop the selection flow.
        On Error Resume Next
        Dim clsPmsErrorLogObj As New clsPmsErrorLog

        Dim CnObj As New ADODB.Connection
        Dim RsObj As ADODB.Recordset

        CnObj.Open(constring)
        ' The target form's grid and captions are cleared before any picker runs, so a cancelled
        ' run leaves the form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim cmdStr As String
        Dim fromdate As String
        Dim todate As String
        Dim localfDate As Date

        '18 oct
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, the company table supplies a default range that the
        ' date dialog starts from; otherwise the given dates are used as they stand.
        If UseReportDateUniv = False Then
            RsObj = New ADODB.Recordset
            cmdStr = "SELECT yearfrom, yearto,prefix From company"
            RsObj.Open(cmdStr, CnObj, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date equal to CDate("12:00:00 AM") is the default Date value, so it counts as
            ' unset; if either end is unset or not a date, both ends fall back to the company
            ' yearfrom/yearto.
            If IsDate(cdt1) = False Or (cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False Or (cdt2 = CDate("12:00:00 AM"))) Then
                cdt1 = CDate(RsObj.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(RsObj.Fields("yearto").Value)
                cdt1.AddDays(1)
                localfDate = CDate(RsObj.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RsObj.Close()
            ' A return of 5 from the date dialog ends the function with no result; any other value
            ' continues with whatever cdt1/cdt2 now hold.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or (cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False Or (cdt2 = CDate("12:00:00 AM"))) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If
        End If

        ' The MM/dd/yyyy text is kept separately because it is stored in DispRecord and passed on
        ' to the report.
        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim csql As String
        Dim rssql As String
        Dim rsSql1 As String
        Dim rssql2 As String
        Dim rssql3 As String
        Dim rssql4 As String
        Dim cTypeSql As String
        Dim cLoadSql As String
        Dim TFrmcap As String
        Dim TFldName As String
        Dim TColWidth As String
        Dim TFldType As String
        Dim cKey As String
        Dim clength As String
        Dim InvType As String
        Dim frmCaption As String
        Dim i
        Dim cGroup As String
        Dim cParty As String
        Dim grpctr As Integer
        Dim CheckTypeLine As Boolean
        Dim CheckTypePagewise As Boolean

        InvType = ""
        cTypeSql = ""
        ' Each distinct invtype in rscollectiondetail appears twice, giving the picker both a
        ' caption column and a value column.
        cTypeSql = "Select distinct invtype,invtype from rscollectiondetail order by invtype"
        cLoadSql = cTypeSql
        TFrmcap = "INVOICE TYPE,NO"
        TColWidth = "3600,1000"
        TFldName = "GROUP BY TYPE, GROUP BY PARTY"
        clength = "3600"
        frmCaption = "Select Invoice Type / Group Wise Report"
        Sk_LoadCusparty(cLoadSql, 0, TFrmcap, TColWidth, "1,1", 1, CnObj, 0, "", "", TFldName, 1, "3600", clength, "1", 1, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, frmCaption, "", "", False)

        ' A checked cbCheckReject skips the whole Else block, so the function ends without showing
        ' the form and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            cGroup = ""
            grpctr = 0
            ' A grid with only its header row has no types to choose from, so the report is
            ' abandoned.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If

            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Column 1 holds the tick (1 = selected) and column 3 holds the type code; ticking
                ' the SALE and TIN rows gives cGroup = "SALE:TIN".
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If cGroup = "" Then
                        cGroup = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        cGroup = cGroup & ":" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    grpctr = 1
                End If
            Next
            ' If nothing is ticked, every listed type is used, so an empty selection means all
            ' types rather than none.
            If grpctr = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If cGroup = "" Then
                        cGroup = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        cGroup = cGroup & ":" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                Next
            End If

            ' Rows 1 and 2 of MSHFlexGrid2 are the two options set up by TFldName, in that order:
            ' group by type and group by party.
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                CheckTypeLine = True
            Else
                CheckTypeLine = False
            End If

            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                CheckTypePagewise = True
            Else
                CheckTypePagewise = False
            End If
            ' The picker is closed here so that the next Sk_LoadCusparty call loads a fresh party
            ' list into SK_FrmCusparty.
            SK_FrmCusparty.Close()

            csql = ""
            rssql = ""
            rsSql1 = ""
            rssql2 = ""
            rssql3 = ""
            rssql4 = ""
            ' Each of the five queries joins one document table to RsCollectionDetail on its
            ' number column. It keeps only rows inside the chosen range, written as #MM/dd/yyyy#
            ' literals, and only the matching invtype code.
            rssql = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (sale INNER JOIN RsCollectionDetail ON sale.invno = RsCollectionDetail.Invno) LEFT JOIN party ON sale.pcode = party.pcode where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND rscollectiondetail.invtype='SALE'"
            rsSql1 = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (transferin INNER JOIN RsCollectionDetail ON transferin.sno = RsCollectionDetail.Invno) LEFT JOIN party ON transferin.pcode = party.pcode where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND rscollectiondetail.invtype='TIN'"
            rssql2 = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (pack INNER JOIN RsCollectionDetail ON pack.invno = RsCollectionDetail.Invno) LEFT JOIN party ON pack.pcode = party.pcode where pack.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND rscollectiondetail.invtype='PACK'"
            rssql3 = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (transferout INNER JOIN RsCollectionDetail ON transferout.invno = RsCollectionDetail.Invno) LEFT JOIN party ON transferout.pcode = party.pcode where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND rscollectiondetail.invtype='TOUT'"
            rssql4 = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (purchase INNER JOIN RsCollectionDetail ON purchase.sno = RsCollectionDetail.Invno) LEFT JOIN party ON purchase.pcode = party.pcode where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND rscollectiondetail.invtype='PUR'"

            ' UNION ALL keeps duplicates across branches, so a party used in both sales and
            ' purchases can appear twice in the picker even though each branch is DISTINCT.
            csql = rssql & " union all " & rsSql1 & " union all " & rssql2 & " union all " & rssql3 & " union all " & rssql4

            cLoadSql = csql
            TFrmcap = "PARTY NAME,PCODE,ADDRESS 1,CITY,PHONE,REF BY"
            clength = "3600,1000,2000,2000,1500,1000"
            cKey = "0,0,0,0,0,0"


            frmCaption = "Select Party Wise Report"
            Sk_LoadCusparty(cLoadSql, 0, TFrmcap, TColWidth, TFldType, 1, CnObj, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, frmCaption, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Exit Function
            End If

            cParty = ""
            grpctr = 0
            ' As with types, a header-only grid means no party dealt in the range, so nothing is
            ' reported.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Parties are joined with commas rather than the colons used for types; ticked
                ' codes A and B give cParty = "A,B".
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If cParty = "" Then
                        cParty = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        cParty = cParty & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    grpctr = 1
                End If
            Next
            ' No ticks again means all listed parties are included.
            If grpctr = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If cParty = "" Then
                        cParty = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        cParty = cParty & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                Next
            End If
            ' An empty party list after the fallback also ends the function with no result.
            If cParty = "" Then
                Exit Function
            End If
            SK_FrmCusparty.Close()

            ' A State of 1 means the connection is open; it is closed before the report call,
            ' which receives only the connection string.
            If CnObj.State = 1 Then
                CnObj.Close()
            End If
            ' DispStack is incremented before writing, so the new record goes to row DispStack.
            ' DispRecord needs a row at that index and at least nine columns.
            DispStack = DispStack + 1
            ' The record keeps the title, form, connection string, both selections, the text dates
            ' and the Date values, which is enough to call the report again with the same
            ' arguments.
            DispRecord(DispStack, 0) = "Currency Collection Report|PMS|" & 7
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cGroup
            DispRecord(DispStack, 4) = cParty
            DispRecord(DispStack, 5) = fromdate
            DispRecord(DispStack, 6) = todate
            DispRecord(DispStack, 7) = CStr(cdt1)
            DispRecord(DispStack, 8) = CStr(cdt2)

            ' The report is filled with the final cdt1/cdt2 Date values and their MM/dd/yyyy text,
            ' plus the colon-joined types and comma-joined parties.
            AS_CurrencyTransaction_151011(myform, constring, cGroup, cParty, fromdate, todate, cdt1, cdt2, LoginOperator, RptMenuPath, RptLegend)

            myform.Show()

            ' Because DispStack and DispRecord are passed ByVal, the updated stack count and array
            ' reach the caller only through the keys "1" and "2" of retval11.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11
        End If

    End Function
End Class
