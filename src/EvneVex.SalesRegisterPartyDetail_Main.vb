' Gathers the options for a party-wise sales register and hands them to SalesRegisterPartyDetail,
' which builds the report on myform. It settles the date range from the arguments, the company's
' financial year or a date dialog. It then shows SK_FrmCusparty twice, first for invoice type,
' party, value and bill series and then for tax plan, and reads each pick back from its grids as
' flags and as comma- or OR-joined lists. The same values are pushed as a new row of DispRecord so
' the report can be replayed, and DispStack and DispRecord are returned in retval11. An early exit
' returns Nothing instead.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
    Function SalesRegisterPartyDetail_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, a failing statement, such as CDbl on a blank grid cell or a
        ' missing field, is skipped and execution goes on with the next one, so no error reaches
        ' the caller.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim s As Date
        Dim billseriessize As String
        Dim title1, clause1, fld1, wd1, cliaue2, tblst1, clause2 As String
        Dim groupby1 As String
        Dim value1, Head1, Head2 As String
        Dim abcd As Integer, ac As Object, gh As Object
        Dim cn As New ADODB.Connection

        'Open the connection
        cn.Open(constring)
        ' The target grid, label and caption are cleared first, so a cancelled run leaves the form
        ' blank rather than showing the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim rs1 As New ADODB.Recordset
        Dim cb1, sql3 As String
        cb1 = "select * from parameter"
        rs1.Open(cb1, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' billseriessize comes from the first parameter row only and is passed through unchanged
        ' to the report and to column 10 of the display record.
        billseriessize = rs1.Fields("billseriessize").Value
        rs1.Close()
        Dim rscheck As ADODB.Recordset

        cdt1 = cddt1
        cdt2 = cddt2
        ' When the universal report date is not in use, the company year fills in an unset range
        ' and the date dialog is always shown; otherwise the dialog appears only when either date
        ' is unset.
        If UseReportDateUniv = False Then
            rscheck = New ADODB.Recordset
            sql3 = "SELECT yearfrom, yearto,prefix From company"
            rscheck.Open(sql3, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date that was never set compares equal to "12:00:00 AM", because that string
            ' converts to midnight of the minimum date, so this test catches empty arguments as
            ' well as non-dates.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscheck.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscheck.Fields("yearto").Value
                cdt1.AddDays(1)
                ' s keeps the year start and is filled only on this path; on every other path it
                ' keeps the Date default when it is stored and passed on.
                s = rscheck.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscheck.Close()

            Dim myretval As Object
            myretval = Sk_CallDateDialog(constring, 0)
            ' A dialog result of 5 means the user cancelled, so the connection is closed and
            ' nothing is returned.
            If myretval = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Dim myretval1 As Object
                myretval1 = Sk_CallDateDialog(constring, 0)
                If myretval1 = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim mycdt11, mycdt21 As String
        ' The dates are formatted month first because they are embedded between # date delimiters
        ' in the SQL below.
        mycdt11 = Format(cdt1, "MM/dd/yyyy")
        mycdt21 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        clause1 = "|SL|Distribution, Transferout"
        title1 = "Select type"
        wd1 = "2000"
        fld1 = "1"
        ' Offers only parties with account type 1 that have a sale or a transferout in the range;
        ' UNION drops the duplicate when a party appears in both.
        tblst1 = "SELECT party.PNAME AS PNAME,party.PCODE AS PCODE FROM party LEFT JOIN sale ON sale.pcode=party.pcode where SALE.invdate between # " & mycdt11 & "# and # " & mycdt21 & " # and party.accounttype=1 UNION SELECT party.PNAME AS PNAME,party.PCODE AS PCODE FROM party LEFT JOIN transferout ON transferout.pcode=party.pcode where TRANSFEROUT.invdate between # " & mycdt11 & "# and # " & mycdt21 & " # AND party.accounttype=1 ORDER BY pname"
        clause2 = "Party Name,Pcode"
        cliaue2 = "5500,2000"
        value1 = "|SL|sale Val, Net Sale,On Amt"
        Dim rs2 As New ADODB.Recordset
        Dim billmojid, Head11, Head11s As String
        billmojid = "SELECT seriesname FROM billseries"
        If rs2.State = 1 Then rs2.Close()
        rs2.Open(billmojid, cn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim myj, i4 As Integer
        Dim series1() As String
        myj = rs2.RecordCount
        ReDim series1(myj)
        Head2 = "Select Bill Series Type"
        Head11s = "select Invoice Type/Party/Bill Series"

        ' First selection dialog; its results are read afterwards from SK_FrmCusparty's grids,
        ' where column 1 holds 1 for a ticked row.
        Call Sk_LoadCusparty(clause1, 1, title1, wd1, fld1, 1, cn, 0, "", "", tblst1, 0, clause2, cliaue2, groupby1, 1, cn, value1, 1, title1, wd1, fld1, 2, cn, billmojid, 0, Head2, wd1, fld1, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, Head11s, "", "", False)
        Dim y4 As Object
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            MsgBox("User has aborted report preparation!", MsgBoxStyle.Information, "Report Cancel")
            cn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function

        Else
            Dim taxcash As Integer
            Dim taxcash1 As Integer
            ' Rows 1 and 2 of the first grid are the two invoice types. Both ticked or both
            ' unticked gives taxcash 1, only the first gives 2 and only the second gives 3; for
            ' example, flags 1 and 0 trace to 2.
            If (CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 And CDbl((SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1))) = 1) Or (CDbl((SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1))) = 0 And CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 0) Then
                taxcash = 1
            Else
                If (CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1) = True Then
                    taxcash = 2
                Else
                    If (CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1) = True Then
                        taxcash = 3
                    End If
                End If
            End If
            'Party Detail Flex No.4

            If CDbl((SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1))) = 1 Then
                taxcash1 = 1
            Else
                If CDbl((SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1))) = 1 = True Then
                    taxcash1 = 2
                Else
                    If (CDbl(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1))) = 1 = True Then
                        taxcash1 = 3
                    End If
                End If
            End If
            '
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' Party names from column 3 of ticked rows are joined with commas, and abcd counts the
            ' ticks so that, when none is ticked, the loop below takes every party instead.
            For y4 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If CDbl((SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(y4, 1))) = 1 Then
                    If Head1 = "" Then

                        Head1 = (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(y4, 3))
                    Else
                        Head1 = Head1 & "," & (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(y4, 3))
                    End If
                    i4 = i4 + 1
                    abcd = abcd + 1
                End If
            Next
            If abcd = 0 Then
                For y4 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If Head1 = "" Then

                        Head1 = (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(y4, 3))

                    Else
                        Head1 = Head1 & "," & (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(y4, 3))
                    End If
                    i4 = i4 + 1
                Next
            End If
            sql3 = "SELECT * From Parameter"
            If rs1.State = 1 Then rs1.Close()
            rs1.Open(sql3, cn, ADODB.CursorTypeEnum.adOpenStatic)
            Dim company1 As Integer = rs1.RecordCount
            abcd = 0
            Dim Headinv As String = ""
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' Each bill series prefix in column 2 becomes a LIKE test, so ticking prefixes A and B
            ' yields "invno like 'A%' or invno like 'B%'"; with no tick, every series is included.
            For gh = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If CDbl((SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(gh, 1))) = 1 Then
                    If Headinv = "" Then
                        Headinv = "invno like '" & (SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(gh, 2)) & "%'"
                    Else
                        Headinv = Headinv & " or invno like '" & (SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(gh, 2)) & "%'"
                    End If
                    abcd = abcd + 1
                End If
            Next
            If abcd = 0 Then
                For gh = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If Headinv = "" Then
                        Headinv = "invno like '" & (SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(gh, 2)) & "%'"
                    Else
                        Headinv = Headinv & " or invno like '" & (SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(gh, 2)) & "%'"
                    End If
                    abcd = abcd + 1
                Next
            End If

            ' An empty party list means no party was offered or chosen, so no report is run.
            If Head1 = "" Then
                cn.Close()
                Exit Function
            End If

            ' The first dialog is closed only after all its grids are read, since the second call
            ' reuses the same form and grids.
            SK_FrmCusparty.Close()
            Dim ac03 As String
            ' Tax plans are the parties with account type 20.
            ac03 = "SELECT party.pname,party.pcode FROM party  WHERE party.accounttype=20 ORDER BY party.pname"
            Head11s = "Select Tax Plan"
            'Party Detail Flex No.3
            Call Sk_LoadCusparty(ac03, 0, "SELECT TAX,CODE", "3000,1000", "1,1", 1, cn, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Head11s, "", "", False)
            'Party Detail Flex No.3
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            abcd = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
            ' Head11 follows the same rule as Head1: the ticked tax plans from column 3, or all of
            ' them when none is ticked.
            For ac = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl((SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ac, 1))) = 1 Then
                    If Head11 = "" Then

                        Head11 = (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ac, 3))
                    Else
                        Head11 = Head11 & "," & (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ac, 3))
                    End If
                    i4 = i4 + 1
                    abcd = abcd + 1
                End If
            Next
            If abcd = 0 Then
                For ac = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Head11 = "" Then

                        Head11 = (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ac, 3))

                    Else
                        Head11 = Head11 & "," & (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ac, 3))
                    End If
                    i4 = i4 + 1
                Next
            End If
            'end party flex no.3

            DispStack = DispStack + 1
            ' The new row at DispStack stores a key, the form, the connection string and every
            ' argument of the report call, so the same report can be rebuilt later from this row.
            ' Because DispStack is passed by value, its new count reaches the caller only through
            ' the returned collection, while DispRecord's array object is shared with the caller.
            DispRecord(DispStack, 0) = "Sales Register Party Detail|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = mycdt11
            DispRecord(DispStack, 4) = mycdt21
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = Head1
            DispRecord(DispStack, 8) = CStr(taxcash)
            DispRecord(DispStack, 9) = CStr(taxcash1)
            DispRecord(DispStack, 10) = billseriessize
            DispRecord(DispStack, 11) = Headinv
            DispRecord(DispStack, 12) = s
            DispRecord(DispStack, 13) = Head11
            ' The report itself is built by SalesRegisterPartyDetail from the values gathered
            ' above.
            Call SalesRegisterPartyDetail(myform, constring, mycdt11, mycdt21, cdt1, cdt2, Head1, taxcash, taxcash1, billseriessize, Headinv, s, Head11, LoginOperator, RptMenuPath, RptLegend, letterformat)
        End If
        cn.Close()
        ' retval11 carries the updated stack count under key "1" and the display array under key
        ' "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
End Class
