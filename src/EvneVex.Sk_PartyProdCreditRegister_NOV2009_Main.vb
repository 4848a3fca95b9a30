' Runs a credit register report by party and company. It settles the date range from the
' arguments, the company year or the date dialog, then has SK_FrmCusparty collect credit types,
' parties, companies and return options. It turns the ticked grid rows into comma-separated lists
' and passes them to Sk_PartyProdCreditRegister_NOV2009. The same choices go into a new DispRecord
' row at index DispStack, and both are returned through retval11. The class fields cdt1, cdt2 and
' retval11 carry state between these steps, and Sk_LoadCusparty must fill the four grids before
' they are read.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns retval11 only when every selection step succeeds; each early Exit Function returns
    ''' Nothing after closing the connection.
    ''' </summary>
    Public Function Sk_PartyProdCreditRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With On Error Resume Next, a failing line (a bad connection string, an empty recordset)
        ' is skipped silently and the next line still runs.
        On Error Resume Next
        Dim j As Object
        Dim f As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        ' cdt1 and cdt2 are class fields, so the date dialog and the report call below see these
        ' same values.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim cmdsql, sqlbuf1, sqlbuf2, sqlbuf3, sqlbuf4, sqlbuf5, sqlbuf6, sqlbuf7, r, s, t As String
        Dim u As Date
        Dim rptfield, tstrval, strval, seleccnt As String
        Dim cnt, prtcnt, ind, tind As Integer
        Dim cuparty, strparty As String
        Dim rs As ADODB.Recordset
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            cmdsql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(cmdsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Under Option Strict Off, "12:00:00 AM" converts to the default Date value, so this
            ' test catches an unset date as well as a non-date.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                ' u is set from yearfrom only in this branch; in every other path it keeps the
                ' default Date value when it is stored and passed on.
                u = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 ends the report before anything else runs.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        ' r and s are read from cdt1 and cdt2 after the dialog, in MM/dd/yyyy order for the # date
        ' literals below; 5 March 2009 becomes "03/05/2009".
        r = Format(cdt1, "MM/dd/yyyy")
        s = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        cmdsql = "EXPIRY, BREAKAGE,|SL|PRICEDIFF,SALES RETURN"
        rptfield = "3000"
        seleccnt = "1"
        strval = "Select Type"
        ' The party list is parties with credits in the range, plus account type 1 parties with a
        ' sale or transfer-out in the range, sorted by name.
        sqlbuf3 = "Select Distinct Party.Pname As Party ,party.pcode From Credit " & _
        "INNER JOIN Party On Credit.Pcode = Party.Pcode where credit.creditdate between # " & r & "# and # " & s & "# " & _
        " union select distinct (party.pname), party.pcode from party left join sale on sale.pcode=party.pcode where party.accounttype=1 and sale.invdate between # " & r & "# and # " & s & "# union select distinct (party.pname), party.pcode from party left join transferout on transferout.pcode=party.pcode where party.accounttype=1 and transferout.invdate between # " & r & "# and # " & s & "# Order By Party"
        ' The company list is account type 2 companies whose products have credit details in the
        ' range. It also includes every company whose products appear in any sales-return or
        ' TOUT-return detail, with no date filter.
        sqlbuf2 = "select distinct(party.pname) as pname ,party.pcode as pcode from (((party right join product on product.company=party.pcode)right join creditdetail on creditdetail.pno1=product.pno1)left join credit on credit.creditno=creditdetail.creditno)where party.accounttype=2 and credit.creditdate between # " & r & "# and # " & s & "# UNION SELECT DISTINCT party.pname, party.pcode FROM (product INNER JOIN salesreturndetail ON product.pno1 = salesreturndetail.pno1) INNER JOIN party ON product.company = party.pcode UNION SELECT DISTINCT party.pname, party.pcode FROM (product INNER JOIN TOUTreturndetail ON product.pno1 = TOUTreturndetail.pno1) INNER JOIN party ON product.company = party.pcode order by pname"
        sqlbuf6 = "3500,1000"
        tstrval = "1,1"
        sqlbuf4 = "Select Party"
        sqlbuf5 = "Select Company"
        sqlbuf1 = "INCLUDEING SALE RETURN,INCLUDING TOUT RETURN"
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()
        strparty = "Select Invoice Type Party Company Report"
        ' Loads the four grids of SK_FrmCusparty: types into grid 1, parties (sqlbuf3) into grid
        ' 2, companies (sqlbuf2) into grid 3 and the two return options (sqlbuf1) into grid 4.
        Sk_LoadCusparty(cmdsql, 1, strval, rptfield, seleccnt, 1, cn, 0, "", "", sqlbuf3, 0, sqlbuf4, sqlbuf6, tstrval, 1, cn, sqlbuf2, 0, sqlbuf5, sqlbuf6, tstrval, 1, cn, sqlbuf1, 1, strval, rptfield, seleccnt, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, strparty, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        ' Rows = 1 means the grid holds only its header row, so there is nothing to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : cn.Close() : Exit Function
        Dim reportype As String
        reportype = ""
        ' Column 1 holds 1 for a ticked row. Rows 1 to 4 add 'E', 'B', 'P' and 'F' in that order,
        ' so ticking rows 2 and 4 gives "'B','F'", a list ready for an SQL IN clause.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then reportype = "'E'"
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then If reportype = "" Then reportype = "'B'" Else reportype = reportype & ",'B'"
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then If reportype = "" Then reportype = "'P'" Else reportype = reportype & ",'P'"
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then If reportype = "" Then reportype = "'F'" Else reportype = reportype & ",'F'"
        ' Ticking no type means all four types.
        If reportype = "" Then reportype = "'E','B','P','F'"
        sqlbuf7 = reportype
        ind = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
        ' Column 3 of each ticked party row is appended with commas. If no row is ticked, the loop
        ' below takes every row, so "none" means "all".
        For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1) = 1 Then
                If t = "" Then
                    t = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                Else
                    t = t & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                End If
                tind = tind + 1 : ind = ind + 1
            End If
        Next
        If ind = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If t = "" Then
                    t = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                Else
                    t = t & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                End If
                tind = tind + 1
            Next
        End If
        ind = 0
        ' Companies follow the same ticked-or-all rule as parties, taking column 3 of grid 3.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then cn.Close() : Exit Function
        For j = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 1) = 1 Then
                If cuparty = "" Then
                    cuparty = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 3)
                Else
                    cuparty = cuparty & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 3)
                End If
                tind = tind + 1 : ind = ind + 1
            End If
        Next
        If ind = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If cuparty = "" Then
                    cuparty = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 3)
                Else
                    cuparty = cuparty & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 3)
                End If
                tind = tind + 1
            Next
        End If
        If cuparty = "" Then cn.Close() : Exit Function
        ' Rows 1 and 2 of grid 4 become the flags 1 or 0 for including sale returns and TOUT
        ' returns.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then cnt = 1 Else cnt = 0
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then prtcnt = 1 Else prtcnt = 0
        If t = "" Then cn.Close() : Exit Function
        cddt1 = cdt1
        cddt2 = cdt2
        ' DispStack is incremented here and returned in retval11, so the caller reads the new
        ' index from the result.
        DispStack = DispStack + 1
        ' Column 0 holds a pipe-joined title string; the columns after it hold the report
        ' arguments so the same run can be rebuilt later.
        DispRecord(DispStack, 0) = "Short List Products Minimum Qty Wise" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 2) = r 'formatdate
        DispRecord(DispStack, 3) = s 'formatdate
        DispRecord(DispStack, 4) = CStr(cdt1)
        DispRecord(DispStack, 5) = CStr(cdt2)
        DispRecord(DispStack, 6) = t 'selected party
        DispRecord(DispStack, 7) = cuparty 'selected company
        DispRecord(DispStack, 8) = sqlbuf7 'selected type
        DispRecord(DispStack, 9) = CStr(cnt) 'include sale return
        DispRecord(DispStack, 10) = CStr(prtcnt) 'include tout return
        DispRecord(DispStack, 11) = CStr(u)
        ' Passes both the formatted strings r and s and the Date values cdt1 and cdt2, together
        ' with the selection lists and flags.
        Sk_PartyProdCreditRegister_NOV2009(myform, constring, r, s, cdt1, cdt2, t, cuparty, sqlbuf7, cnt, prtcnt, u, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is keyed "1" for the stack index and "2" for the DispRecord array.
        retval11.Add("1", (DispStack))
        retval11.Add("2", (DispRecord))
        cn.Close()
        Return retval11
    End Function

End Class
