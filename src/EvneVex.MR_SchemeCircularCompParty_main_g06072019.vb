' Runs the company/party-wise scheme circular report. It settles a date range, taking it from the
' company year or a date dialog when none is given. It then offers four pick lists built from
' scheme and sales queries: companies, product groups, parties, and a Summary/Detail choice. The
' checked codes are joined into comma lists. It then pushes a display record onto the caller's
' DispRecord stack and runs either the summary or the detail report routine. The new stack depth
' and array go back through the retval11 collection.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    Function MR_SchemeCircularCompParty_main_g06072019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With On Error Resume Next, a failing step such as CDbl on a blank grid cell or a missing
        ' field does not stop the function; execution moves on to the next statement.
        On Error Resume Next
        Dim RepGrp, RepGrpkey, GrpCtlList, mainkey, ii, XKWidth As Object

        Dim cp As New ADODB.Connection

        ' This one connection is handed to all four selection queries, so it stays open until the
        ' grids have been read.
        cp.Open(constring)
        ' The caller's grid is emptied before any input is requested, so a cancelled run leaves it
        ' blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim frdate As Date
        Dim ToDate, sql1, FromDate, rf, ro, rk, XCaption, xtablecaption As String
        Dim tcnt1, cnt, cnt2, scount As Integer
        Dim sql3, sql2, xtableKey, xtablewidth, cppcode, cpccode, customerpcode As String
        Dim Flagsort As Boolean = False

        ToDate = ""
        FromDate = ""

        ' cdt1 and cdt2 are declared outside this function and carry the chosen range into the
        ' report calls.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim smpnscr As ADODB.Recordset
        If UseReportDateUniv = False Then
            Dim cprs As New ADODB.Recordset
            sql1 = "SELECT yearfrom, yearto,prefix From company"
            cprs.Open(sql1, cp, ADODB.CursorTypeEnum.adOpenStatic)
            ' An empty Date reads as midnight ("12:00:00 AM"), so a missing bound falls back to
            ' the company table's yearfrom/yearto, taken from its first row.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(cprs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(cprs.Fields("yearto").Value)
                cdt1.AddDays(1)
                frdate = CDate(cprs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cprs.Close()

            ' The date dialog is shown in this branch whatever dates were passed; a result of 5
            ' closes the connection and leaves.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cp.Close()
                Exit Function
            End If
        Else
            ' With the universal report date, the dialog appears only when a bound is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cp.Close()
                    Exit Function
                End If
            End If
        End If

        ' The first date goes into ToDate and the second into FromDate, so cdt1 = 1 April 2019
        ' gives ToDate "04/01/2019"; the queries treat ToDate as the lower bound and FromDate as
        ' the upper.
        ToDate = CStr(Format(cdt1, "MM/dd/yyyy"))
        FromDate = CStr(Format(cdt2, "MM/dd/yyyy"))

        cddt1 = cdt1
        cddt2 = cdt2

        '**COMPANY GRID**
        sql1 = "select distinct party.pname,party.pcode from (companyscheme left join companyschemedetail on companyscheme.sno=companyschemedetail.sno) left join party on companyscheme.pcode=party.pcode where  # " & ToDate & "# >= companyschemedetail.Fromdate and # " & FromDate & "# <=companyschemedetail.todate order by party.pname "

        ' The company list shows parties owning a scheme whose detail period covers the whole
        ' range (start >= scheme Fromdate and end <= scheme todate); the caption, key and width
        ' strings have one comma-separated entry per column.
        rf = "Company,Code"
        rk = "1,1"
        ro = "2800,800"
        '>>Second Grid
        '**GROUP GRID**
        sql2 = "Select distinct [group].groupname,[group].gno from (companyschemedetail  left join  Product on companyschemedetail.pno1=Product.pno1)left join [group] on Product.groupname=[group].groupname where # " & ToDate & "# >= companyschemedetail.Fromdate and # " & FromDate & "# <=companyschemedetail.todate order by [group].groupname"

        ' The group list shows the product groups of products named in scheme details for the same
        ' range.
        RepGrp = "Group,Code"
        RepGrpkey = "1,1"
        GrpCtlList = "1800,800"
        '>>3rd Grid
        '**PARTY GRID**

        sql3 = "Select distinct party.pname,party.pcode from (((sale left join saledetail on sale.invno=saledetail.invno) left join companyschemedetail on saledetail.pno1=companyschemedetail.pno1)left join companyscheme on companyschemedetail.sno=companyscheme.sno)left join party on sale.pcode=party.pcode where sale.invdate between # " & ToDate & "# and # " & FromDate & "# order by party.pname "


        ' The party list shows parties with sales invoices dated between the two bounds,
        ' inclusive.
        xtablecaption = "Party,Pcode:"
        xtableKey = "1,1"
        xtablewidth = "2800,800"


        ' A fourth list offers Summary or Detail; its choice is read back from MSHFlexGrid4.
        mainkey = "|SL|Summary,Detail"
        XCaption = "Select:"
        ii = "1"
        XKWidth = "1200"
        smpnscr = New ADODB.Recordset

        ' SK_LoadCusparty fills grids 1 to 4 of SK_FrmCusparty from the four queries, and the code
        ' below reads the user's ticks from those grids, so the form must stay open until they are
        ' read.
        Call SK_LoadCusparty(sql1, 0, rf, ro, rk, 1, cp, 0, "", "", sql2, 0, RepGrp, GrpCtlList, RepGrpkey, 1, cp, sql3, 0, xtablecaption, xtablewidth, xtableKey, 1, cp,
         mainkey, 1, XCaption, XKWidth, ii, 2, cp, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cp.Close()
            Exit Function
        End If

        scount = 0
        ' A row count of 1 is only the header row, meaning no company had a scheme in the range.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            MsgBox("No Scheme Defined!!, Exiting.")
            cp.Close()
            Exit Function
        End If
        ' Cell (1,1) of the choice grid equal to 1 selects the summary report; anything else gives
        ' the detail report.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            Flagsort = True
        Else
            Flagsort = False
        End If

        cnt2 = 0

        '*START COMPANY SELECTION

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        ' Column 1 holds the tick (1 = ticked) and column 3 the code, so ticked rows with codes 12
        ' and 15 yield "12,15".
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 1)) = 1 Then
                If cppcode = "" Then
                    cppcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 3)
                Else
                    cppcode = cppcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 3)
                End If
                tcnt1 = tcnt1 + 1
                cnt2 = cnt2 + 1
            End If
        Next
        ' When nothing is ticked, every row is taken, so an empty selection means all companies.
        If cnt2 = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cppcode = "" Then
                    cppcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 3)
                Else
                    cppcode = cppcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 3)
                End If
                tcnt1 = tcnt1 + 1
            Next
        End If
        '*END COMPANY SELECTION

        '*START Party SELECTION
        cnt2 = 0
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            cp.Close()
            Exit Function
        End If
        ' Parties follow the same tick-or-all rule, reading codes from column 3.
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 1)) = 1 Then
                If cpccode = "" Then
                    cpccode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 3)
                Else
                    cpccode = cpccode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 3)
                End If
                tcnt1 = tcnt1 + 1
                cnt2 = cnt2 + 1
            End If
        Next
        If cnt2 = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If cpccode = "" Then
                    cpccode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 3)
                Else
                    cpccode = cpccode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 3)
                End If
                tcnt1 = tcnt1 + 1
            Next
        End If

        cnt2 = 0
        customerpcode = ""
        ' Group codes come from column 2 and are each wrapped in single quotes, giving "'A','B'"
        ' for an SQL IN list; an empty grid leaves customerpcode as "".
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 1)) = 1 Then
                If customerpcode = "" Then
                    customerpcode = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                Else
                    customerpcode = customerpcode & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                End If
                tcnt1 = tcnt1 + 1
                cnt2 = cnt2 + 1
            End If
        Next
        If cnt2 = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If customerpcode = "" Then
                    customerpcode = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                Else
                    customerpcode = customerpcode & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                End If
                tcnt1 = tcnt1 + 1
            Next
        End If

        '*END Party SELECTION

        cp.Close()

        ' The selection form is closed only after all its grids have been read.
        SK_FrmCusparty.Close()

        ' Because unticked grids fall back to every row, an empty list here means the rows held no
        ' codes.
        If cppcode = "" Then
            MsgBox("No Company Found!!,Exiting")
            Exit Function
        End If
        If cpccode = "" Then
            MsgBox("No Party Found!!,Exiting")
            Exit Function
        End If
        If Flagsort = True Then
            ' The stack record holds: slot 0 the title with "|PMS|5", slot 1 the form, slot 2 the
            ' connection string, slots 3 and 4 the formatted dates, slots 5 and 6 the dates as
            ' text, slot 7 scount (0 here), slot 8 the company codes and slot 9 the group list.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Scheme Circular Company/Party wise Summary Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = ToDate
            DispRecord(DispStack, 4) = FromDate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = scount
            DispRecord(DispStack, 8) = cppcode
            DispRecord(DispStack, 9) = customerpcode
            MR_SchemeCircularCompParty_g06072019(myform, constring, ToDate, FromDate, cdt1, cdt2, scount, cppcode, cpccode, customerpcode, LoginOperator, RptMenuPath, RptLegend, letterformat)
        Else
            ' The detail branch fills the same layout; only the title and the report routine
            ' differ.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Scheme Circular Company/Party wise Detail Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = ToDate
            DispRecord(DispStack, 4) = FromDate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = scount
            DispRecord(DispStack, 8) = cppcode
            DispRecord(DispStack, 9) = customerpcode
            MR_SchemeCircularCompPartydetail(myform, constring, ToDate, FromDate, cdt1, cdt2, scount, cppcode, cpccode, customerpcode, LoginOperator, RptMenuPath, RptLegend, letterformat)
        End If
        ' DispStack is passed ByVal, so the caller receives the incremented depth and the updated
        ' array only through keys "1" and "2" of this reused collection.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
