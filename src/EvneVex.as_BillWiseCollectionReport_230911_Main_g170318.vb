' Builds a bill-wise collection report from billadjustment rows. The main entry settles a date
' range, either from the passed dates, the company year or a date dialog. It then lists the
' salespersons, head quarters and collectors found in that range and shows them on a selection
' form. The ticked codes are joined into comma lists and three option flags are read. These values
' are pushed onto the caller's display stack, and the work is handed to the preparation routine.
' The smaller helpers build an ORDER BY clause, a document prefix, a document date and a gross
' amount for a given document type.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' Builds the ORDER BY text from three grouping flags, in the fixed order SalesMan, HeadQtr,
    ''' CollectedBy, and always ends with sdate,sno as tie-breakers. For example, gSM and gCB set
    ''' with gHQ clear gives " Order by  SalesMan , CollectedBy , sdate,sno".
    ''' </summary>
    Private Function AS_GetOrderText_230911(ByVal constring As String, ByVal gSM As Boolean, ByVal gHQ As Boolean, ByVal gCB As Boolean) As String
        ' With On Error Resume Next, a failed connection open does not stop the clause from being
        ' built and returned.
        On Error Resume Next
        Dim clserrorlog As New clsPmsErrorLog
        Dim as_cn As New ADODB.Connection
        as_cn.Open(constring)
        Dim k As String = ""
        If gSM = True Then
            If k = "" Then
                k = " SalesMan "
            Else
                k = k & ", SalesMan "
            End If
        End If
        If gHQ = True Then
            If k = "" Then
                k = " HeadQtr "
            Else
                k = k & ", HeadQtr "
            End If
        End If
        If gCB = True Then
            If k = "" Then
                k = " CollectedBy "
            Else
                k = k & ", CollectedBy "
            End If
        End If
        ' With no flag set, rows are ordered by date and serial number alone.
        If k <> "" Then
            k = " Order by " & k & ", sdate,sno"
        Else
            k = " Order by  sdate,sno"
        End If
        ' A State of 1 is adStateOpen, so Close is only called on a connection that actually
        ' opened.
        If as_cn.State = 1 Then
            as_cn.Close()

        End If
        Return (k)

    End Function
    ''' <summary>
    ''' Returns a prefix ending in "-" for a document type, compared without regard to case.
    ''' DISTRIBUTION reads SaleReportWord and TRANSFEROUT reads ToutReportWord from the parameter
    ''' table, so a stored word W yields "W-". If the table has no row, the defaults "SALE-" and
    ''' "TOUT-" stand, and any other type gives "OPENING-".
    ''' </summary>
    Private Function PrintWord_290911(ByVal constring As String, ByVal tp As String) As String
        On Error Resume Next
        Dim clserrorlog As New clsPmsErrorLog
        Dim as_cn As New ADODB.Connection
        as_cn.Open(constring)
        Dim ab As String = ""
        Dim s As String = ""
        Dim as_rs As New ADODB.Recordset
        If UCase(tp) = "DISTRIBUTION" Then
            s = "Select SaleReportWord from parameter"
            ab = "SALE-"
        ElseIf UCase(tp) = "TRANSFEROUT" Then
            s = "Select ToutReportWord from parameter"
            ab = "TOUT-"
        Else
            s = ""
            ab = "OPENING-"
        End If
        ' An empty query string means the opening case, which needs no lookup.
        If s <> "" Then
            as_rs = Nothing
            as_rs = New ADODB.Recordset
            ' A static cursor is used because it reports a real RecordCount, which the next test
            ' depends on.
            as_rs.Open(s, as_cn, ADODB.CursorTypeEnum.adOpenStatic)
            If as_rs.RecordCount > 0 Then
                ab = as_rs.Fields(0).Value & "-"
            End If
            If Not IsNothing(as_rs) Then
                If as_rs.State = 1 Then
                    as_rs.Close()
                End If
                as_rs = Nothing
            End If
        End If
        If as_cn.State = 1 Then
            as_cn.Close()

        End If
        Return (ab)
    End Function
    ''' <summary>
    ''' Looks up the date of one document by its number in the sale, transferout or openingbalance
    ''' table, chosen by type. The date is returned as day/month/two-digit-year text.
    ''' </summary>
    Private Function As_GetInvDate_290911(ByVal constring As String, ByVal tp As String, ByVal invno As String) As String
        On Error Resume Next
        Dim clserrorlog As New clsPmsErrorLog
        Dim as_cn As New ADODB.Connection
        as_cn.Open(constring)
        Dim as_Date As String
        Dim s As String = ""
        Dim as_rs As New ADODB.Recordset
        If UCase(tp) = "DISTRIBUTION" Then
            s = "select invdate from sale where invno=?"
        ElseIf UCase(tp) = "TRANSFEROUT" Then
            s = "select invdate from transferout where invno=?"
        ElseIf UCase(tp) = "OPENING" Then
            s = "select [DATE] from openingbalance where no1=?"
        End If
        Dim as_cmd As New ADODB.Command
        as_cmd.ActiveConnection = as_cn
        as_cmd.CommandText = s
        ' The single ? placeholder is filled positionally with invno, bound as a wide-character
        ' string of up to 255 characters rather than spliced into the SQL.
        as_cmd.Parameters.Append(as_cmd.CreateParameter("invno", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, invno))
        as_rs = Nothing
        as_rs = New ADODB.Recordset
        as_rs.Open(as_cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        If as_rs.RecordCount > 0 Then
            as_Date = Format(as_rs.Fields(0).Value, "dd/MM/yy")
        End If
        If Not IsNothing(as_rs) Then
            If as_rs.State = 1 Then
                as_rs.Close()
            End If
            as_rs = Nothing
        End If

        If as_cn.State = 1 Then
            as_cn.Close()

        End If
        Return (as_Date)
    End Function
    ''' <summary>
    ''' Same lookup pattern as the date helper, but it returns the gross of a sale or transfer, or
    ''' dramount for an opening entry. It stays 0 when no row matches.
    ''' </summary>
    Private Function As_GetGross_300911(ByVal constring As String, ByVal tp As String, ByVal invno As String) As Double
        On Error Resume Next
        Dim clserrorlog As New clsPmsErrorLog
        Dim as_cn As New ADODB.Connection
        as_cn.Open(constring)
        Dim as_gross As Double = 0
        Dim s As String = ""
        Dim as_rs As New ADODB.Recordset
        If UCase(tp) = "DISTRIBUTION" Then
            s = "select gross from sale where invno=?"
        ElseIf UCase(tp) = "TRANSFEROUT" Then
            s = "select gross from transferout where invno=?"
        ElseIf UCase(tp) = "OPENING" Then
            s = "select dramount from openingbalance where no1=?"
        End If
        Dim as_cmd As New ADODB.Command
        as_cmd.ActiveConnection = as_cn
        as_cmd.CommandText = s
        as_cmd.Parameters.Append(as_cmd.CreateParameter("invno", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, invno))
        as_rs = Nothing
        as_rs = New ADODB.Recordset
        as_rs.Open(as_cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        If as_rs.RecordCount > 0 Then
            as_gross = as_rs.Fields(0).Value
        End If
        If Not IsNothing(as_rs) Then
            If as_rs.State = 1 Then
                as_rs.Close()
            End If
            as_rs = Nothing
        End If

        If as_cn.State = 1 Then
            as_cn.Close()

        End If
        Return (as_gross)

    End Function
    ''' <summary>
    ''' Interactive entry point. DispStack and DispRecord act as a caller-owned stack of report
    ''' records. On success, the new stack top and records come back through retval11. Every earlier
    ''' exit returns Nothing.
    ''' </summary>
    Public Function as_BillWiseCollectionReport_230911_Main_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Errors are passed over line by line, so a failed step leaves its variables at their
        ' prior values instead of aborting.
        On Error Resume Next
        myform.Text = ""
        myform.Text = "Bill Wise Collection Report"
        Dim as_cn As New ADODB.Connection
        as_cn.Open(constring)
        Dim Edt5 As ADODB.Recordset

        Dim sqlqry1, stltital1 As String
        Dim stlsno1, stlsize1 As String

        Dim sqlqry2, stltital2 As String
        Dim stlsno2, stlsize2 As String

        Dim sqlqry3, stltital3 As String
        Dim stlsno3, stlsize3 As String

        Dim stlsno4, stlsize4 As String

        Dim sqlOrderby, SQLGroup As String


        Edt5 = New ADODB.Recordset

        ' Later lines read cdt1 and cdt2, not the parameters, so the passed range is copied into
        ' them first.
        cdt1 = cddt1
        cdt2 = cddt2
        ' Without the universal report date, missing dates fall back to the company's yearfrom and
        ' yearto. An unset Date equals CDate("12:00:00 AM"), midnight on the minimum date, so that
        ' comparison detects a date that was never given.
        If UseReportDateUniv = False Then
            Dim accset As New ADODB.Recordset
            Dim sqlqry As String
            sqlqry = "SELECT yearfrom, yearto,prefix From company"
            accset.Open(sqlqry, as_cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = accset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = accset.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = accset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            accset.Close()
            ' The date dialog is always shown on this path. A result of 5 closes the connection
            ' and ends the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then as_cn.Close() : Exit Function
        Else
            ' With the universal report date on, the dialog is shown only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then as_cn.Close() : Exit Function
            End If
        End If
        ' Month-first text is needed because these strings go inside #...# date literals in the
        ' SQL below.
        Dim cdt1str As String = Format(cdt1, "MM/dd/yyyy")
        Dim cdt2str As String = Format(cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are passed ByVal, so these assignments change only the local copies.
        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then
            Exit Function
        End If
        If IsDate(cdt2) = False Then
            Exit Function
        End If
        ' The right outer join keeps billadjustment rows in the range whose Salespersonno has no
        ' party. IIf shows those rows as BLANK with code 0, and DISTINCT reduces the result to one
        ' row per salesperson.
        sqlqry1 = "select distinct iif(IsNull(party.pname),'BLANK',party.pname) as pname, iif(IsNull(party.pcode),0,party.pcode) as pcode from party right outer join billadjustment on party.pcode=billadjustment.Salespersonno where billadjustment.sdate between #" & cdt1str & "# and #" & cdt2str & "#"
        stltital1 = "SALES PERSON,CODE"
        stlsno1 = "3600"
        stlsize1 = "0"


        ' Same pattern for head quarters, joining district on billadjustment.districtno.
        sqlqry2 = "select distinct iif(isnull(district.districtname),'BLANK',district.districtname) as districtname, iif(isnull(district.districtno),0,district.districtno) as districtno from district right outer join billadjustment on district.districtno=billadjustment.districtno where billadjustment.sdate between #" & cdt1str & "# and #" & cdt2str & "#"
        stltital2 = "HEAD QUARTER,CODE"
        stlsno2 = "3600"
        stlsize2 = "0"


        ' Collectors come from the same party table, but joined on Collectedby instead of
        ' Salespersonno.
        sqlqry3 = "select distinct iif(isnull(party.pname),'BLANK',party.pname) as pname, iif(isnull(party.pcode),0,party.pcode) as pcode from party right outer join billadjustment on party.pcode=billadjustment.Collectedby where billadjustment.sdate between #" & cdt1str & "# and #" & cdt2str & "#"
        stltital3 = "COLLECTED BY,CODE"
        stlsno3 = "3600"
        stlsize3 = "0"

        ' Three comma-separated captions fill the fourth, option list. Their order matches the
        ' three flag rows read back further down.
        sqlOrderby = "GROUP BY SALESMAN,GROUP BY HEADQUARTER,GROUP BY COLLECTED BY"
        SQLGroup = ""
        stlsno4 = "3600"
        stlsize4 = "0"

        ' All four lists share the open connection. After this call, the choices are read back
        ' from the grids of SK_FrmCusparty.
        Call Sk_LoadCusparty(sqlqry1, 0, stltital1, stlsno1, stlsize1, 1, as_cn, 0, "", "", sqlqry2, 0, stltital2, stlsno2, stlsize2, 1, as_cn, sqlqry3, 0, stltital3, stlsno3, stlsize3, 1, as_cn, sqlOrderby, 1, SQLGroup, stlsno4, stlsize4, 1, as_cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' Reject ends the report. A grid with only one row has nothing listed, so the report also
        ' ends.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            If as_cn.State = 1 Then
                as_cn.Close()
            End If
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                If as_cn.State = 1 Then
                    as_cn.Close()
                End If
                Exit Function
            End If
            Dim i As Integer
            Dim as_sales As String = ""
            Dim as_head As String = ""
            Dim as_col As String = ""
            Dim as_ortyp As Boolean = False
            Dim as_compfin As Boolean = False
            Dim as_group As Boolean = False
            Dim as_found As Integer = 0
            ' A row counts as ticked when column 1 holds 1, and its column 3 value is appended.
            ' For example, ticked rows holding 4 and 9 give "4,9".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                    If as_sales = "" Then
                        as_sales = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        as_sales = as_sales & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    as_found = 1
                End If
            Next
            ' If nothing is ticked, every listed row is taken, so an empty choice means all.
            If as_found = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If as_sales = "" Then
                        as_sales = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        as_sales = as_sales & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If

                Next
            End If
            as_found = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                    If as_head = "" Then
                        as_head = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        as_head = as_head & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    as_found = 1
                End If
            Next
            If as_found = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If as_head = "" Then
                        as_head = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        as_head = as_head & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                Next
            End If
            as_found = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1)) = 1 Then
                    If as_col = "" Then
                        as_col = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        as_col = as_col & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    as_found = 1
                End If
            Next
            If as_found = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If as_col = "" Then
                        as_col = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        as_col = as_col & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                Next
            End If
            ' CDbl fails on non-numeric text. Under On Error Resume Next that skips the If,
            ' leaving the flag False.
            If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1)) = 1 Then
                as_ortyp = True
            End If
            If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1)) = 1 Then
                as_compfin = True
            End If
            If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(3, 1)) = 1 Then
                as_group = True
            End If
            ' The form is closed only after all four grids are read. The connection is closed too,
            ' because the preparation call opens its own from constring.
            SK_FrmCusparty.Close()
            If as_cn.State = 1 Then
                as_cn.Close()

            End If
            ' The pushed record holds a title and every value given to the preparation call, in
            ' argument order.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Product Wise Report For Sales Man"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = as_sales
            DispRecord(DispStack, 4) = as_head
            DispRecord(DispStack, 5) = as_col
            DispRecord(DispStack, 6) = CStr(as_ortyp)
            DispRecord(DispStack, 7) = CStr(as_compfin)
            DispRecord(DispStack, 8) = CStr(as_group)
            DispRecord(DispStack, 9) = cdt1str
            DispRecord(DispStack, 10) = cdt2str
            ' Receives the date range as MM/dd/yyyy text and the selections as comma lists.
            as_PrepairBillWiseCollectionReport_230911_g170318(myform, constring, as_sales, as_head, as_col, as_ortyp, as_compfin, as_group, cdt1str, cdt2str, LoginOperator)
            myform.Show()
            ' The menu takes the new stack top back from key "1" and the records from key "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            ' Only this path returns a value; each earlier Exit Function returns Nothing.
            Return retval11
        End If

    End Function

End Class ' end of class
