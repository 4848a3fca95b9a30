' Builds a month-by-month, all-company sales comparison report. It settles the date range from the
' parameters, the company year or a date dialog, then shows a selection form of company parties,
' months and invoice types. The ticked entries are joined into comma-separated lists and handed to
' one of two report routines. Any list with nothing ticked falls back to every row. Each run
' pushes a record of its inputs onto DispRecord at DispStack and returns both through retval11.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
    Inherits Object

    Function CompProductWiseSaleReportCompany_All_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim strwid As String

        Dim i As Object
        Dim str1 As String
        Dim str2 As String
        Dim month1 As String
        Dim yearfrom As Date
        Dim str1date As String
        Dim str2date As String
        Dim partystr As String
        Dim str As String
        Dim rptretrieve As ADODB.Recordset
        Dim adv As Integer
        Dim trowcount As Integer
        Dim desig As Integer
        Dim bystr As String
        Dim selmonth As String
        Dim invtypestr As String
        Dim invtitle As String
        Dim str3 As String
        Dim ff As Object

        ' Any statement that fails below, such as a bad connection string or a non-numeric grid
        ' cell, is passed over and execution continues with whatever values were already set.
        On Error Resume Next
        Dim Cn As New clsPmsErrorLog
        Dim rscheck As New ADODB.Connection
        rscheck.Open(constring)
        ' The target form's grid, label and caption are cleared first, so a cancelled run leaves
        ' an empty display rather than the previous report.
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        Form11.label3.text = ""
        Form11.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, a missing or midnight-only date is replaced by the
        ' yearfrom and yearto bounds from the company table.
        If UseReportDateUniv = False Then
            rptretrieve = New ADODB.Recordset
            partystr = "SELECT yearfrom, yearto,prefix From company"
            rptretrieve.Open(partystr, rscheck, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = CType(rptretrieve.Fields("yearfrom").Value, Date)
                cdt1.AddDays(-1)
                cdt2 = CType(rptretrieve.Fields("yearto").Value, Date)
                cdt1.AddDays(1)
                yearfrom = CType(rptretrieve.Fields("yearfrom").Value, Date)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rptretrieve.Close()
            ' In this branch the dialog is shown whether or not dates were supplied. A return of 5
            ' closes the connection and ends with no result.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                rscheck.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv True, the dialog appears only when a date is missing or reads
            ' as midnight.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    rscheck.Close()
                    Exit Function
                End If
            End If
        End If

        ' month1 and str2 carry the range as MM/dd/yyyy to the report routines, while str1date and
        ' str2date use dd/MM/yyyy for the month loop.
        month1 = Format(cdt1, "MM/dd/yyyy")
        str2 = Format(cdt2, "MM/dd/yyyy")
        Dim fname As String
        Dim cols As String

        cddt1 = cdt1
        cddt2 = cdt2

        ' Lists each distinct party referenced as a product's company. str gives the column widths
        ' 3000 and 1000, and str1 names the PNAME and PCODE columns shown in the form.
        partystr = "Select distinct party.pname,party.pcode From Product left join Party on Product.company=party.pcode Order By party.pname"
        str = "3000,1000" 'alignmemt left,left
        str1 = "SELECT PNAME,PCODE"
        strwid = "1,1"
        str1date = Format(cdt1, "dd/MM/yyyy")
        str2date = Format(cdt2, "dd/MM/yyyy")
        ' Builds bystr, one "MMM yy" label per month, stepping a month at a time from the start
        ' day. For example, 15 Jan to 10 Mar yields Jan and Feb only, because 15 Mar passes the
        ' end date.
        While CDate(str1date) <= CDate(str2date)
            If bystr = "" Then
                bystr = Format(CType(str1date, Date), "MMM yy")
            Else
                bystr = bystr & "," & Format(CType(str1date, Date), "MMM yy")
            End If
            str1date = DateAdd("m", 1, CDate(str1date))
        End While


        cols = "3000"
        fname = "1"
        invtitle = "Select Invoice Type Party Wise "
        ' The form's grids and check boxes are read only after this call returns, so it must come
        ' before every step below.
        Call Sk_ModCusparty.Sk_LoadCusparty(partystr, 0, str1, str, strwid, 1, rscheck, 0, "", "Company Party Wise Report", bystr, 1, "SELECT MONTH", cols, fname, 1, rscheck, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, invtitle, "", "Less Discount Wise Amount", ff)

        Dim str4 As String

        ' A ticked cbCheckReject means the user cancelled. A party grid holding only its header
        ' row means there was nothing to choose. Both cases end without a result.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            rscheck.Close()
            Exit Function
        End If

        trowcount = 0
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            rscheck.Close()
            Exit Function
        End If

        ' Column 1 holds 1 for a ticked row, and column 3 holds the value collected into selmonth.
        For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1)) = 1 Then
                If selmonth = "" Then
                    selmonth = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    selmonth = selmonth & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                desig = desig + 1
                trowcount = trowcount + 1
            End If
        Next
        ' With nothing ticked, every row is taken, so an empty selection means all.
        If trowcount = 0 Then
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If selmonth = "" Then
                    selmonth = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    selmonth = selmonth & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                desig = desig + 1

            Next
        End If

        trowcount = 0
        ' Invoice types from column 2 are wrapped in single quotes, so ticking A and B gives
        ' 'A','B'. The same all-when-none fallback follows.
        For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1)) = 1 Then
                If invtypestr = "" Then
                    invtypestr = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                Else
                    invtypestr = invtypestr & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                End If
                desig = desig + 1
                trowcount = trowcount + 1
            End If
        Next
        If trowcount = 0 Then
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If invtypestr = "" Then
                    invtypestr = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                Else
                    invtypestr = invtypestr & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                End If
                desig = desig + 1
            Next
        End If

        ' adv is 1 only when Check2 is ticked, and it is passed to both report routines.
        adv = 0
        If Sk_ModCusparty.SK_FrmCusparty.Check2.Checked = True Then
            adv = 1
        End If
        ' Check1 reuses the same form to pick parties with accounttype 1. Their column-3 values go
        ' into str3 unquoted. This pass has no fallback, so nothing ticked leaves str3 empty.
        If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then '***************For Mulcomparty'************************
            trowcount = 0
            str4 = "Select distinct party.pname,party.pcode From party where accounttype=1 Order By party.pname"
            strwid = "1"
            str = "3000,1000" 'alignmemt left,left
            str1 = "SELECT PNAME,PCODE"
            invtitle = "Select Invoice Type Party Wise "
            Call Sk_ModCusparty.Sk_LoadCusparty(str4, 0, str1, str, strwid, 1, rscheck, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, invtitle, "", "", False)
            ' These are the same cancel and empty-grid exits as after the first selection.
            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
                rscheck.Close()
                Exit Function
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                rscheck.Close()
                Exit Function
            End If

            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1)) = 1 Then
                    If str3 = "" Then
                        str3 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        str3 = str3 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    desig = desig + 1
                    trowcount = trowcount + 1
                End If
            Next
            ' DispStack is advanced before writing, so the record lands one past the incoming
            ' index. Slot 0 holds the title with the "|PMS|" tag and 5. Slots 1 to 9 hold the
            ' inputs, and this branch alone stores invtypestr in slot 9.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Comparison (All Company)" & "|PMS|" & CStr(5)
            DispRecord(DispStack, 1) = Form11
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = month1
            DispRecord(DispStack, 4) = str2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = str1date
            DispRecord(DispStack, 8) = selmonth
            DispRecord(DispStack, 9) = invtypestr

            ' The party list str3 and adv go to MRV_CompPartyWiseSaleReport along with the month
            ' and invoice-type selections.
            MRV_CompPartyWiseSaleReport(Form11, constring, month1, str2, cdt1, cdt2, str1date, selmonth, invtypestr, LoginOperator, RptMenuPath, RptLegend, str3, adv)
        Else
            ' This branch fills slots 0 to 8 only and passes invtypestr directly to the report
            ' call.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Comparison (All Company)" & "|PMS|" & CStr(5)
            DispRecord(DispStack, 1) = Form11
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = month1
            DispRecord(DispStack, 4) = str2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = str1date
            DispRecord(DispStack, 8) = selmonth
            Call CompProductWiseSaleReportCompany_All(Form11, constring, month1, str2, cdt1, cdt2, str1date, selmonth, LoginOperator, RptMenuPath, RptLegend, adv, invtypestr)

        End If
        ' The selection form is closed only after both branches have finished reading it.
        Sk_ModCusparty.SK_FrmCusparty.Close()
        ' DispStack is passed ByVal, so its advanced value reaches the caller only through
        ' retval11: key "1" holds the stack index and key "2" holds the record array.
        retval11.Clear()

        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        rscheck.Close()
        CompProductWiseSaleReportCompany_All_Main = retval11
        Exit Function

    End Function

End Class
