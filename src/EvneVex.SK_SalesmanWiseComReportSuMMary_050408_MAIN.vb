' Collects the options for a salesman-wise commission summary report and hands them to one of two
' report routines. It opens the company database from the connection string and settles the report
' date range from the caller's dates, the company year bounds or a date dialog. It reads the
' salesperson display setting and uses it to build the SQL and captions for a selection dialog.
' Once the dialog closes, the checked rows of its grids become a group list, a sub-name list and
' flags. These settings are pushed as a new row on the caller's display stack before the chosen
' routine runs, and the stack count and array go back together in retval11. Each early exit
' returns Nothing.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' DispStack and DispRecord arrive ByVal. Writes into DispRecord's cells still reach the
    ''' caller's array because an array is a reference, but the incremented DispStack does not,
    ''' which is why both are handed back in retval11.
    ''' </summary>
    Public Function SK_SalesmanWiseComReportSuMMary_050408_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        '11.5.0.7,RPT,COMMISSION REPORT SUMMARY,051213,TABLE TAG CHANGES FOR NO ACCNO ADD IS NOT TAKING PROPER DATA
        On Error Resume Next

        Dim x As Integer, x1 As Object
        Dim x2 As Date
        'OPEN COMPANY DATABASE
        Dim errlog As New clsPmsErrorLog()
        Dim objconn As ADODB.Connection
        objconn = New ADODB.Connection

        objconn.Open(constring)

        ' The form is late-bound, which Option Strict Off permits. Its grid, label and caption are
        ' blanked first, so a form left by an earlier report shows nothing if the user backs out
        ' below.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.Text = ""
        Dim rno, m, m1 As Integer
        Dim a, b, rptday, c As Integer
        Dim ks_i As Integer
        Dim cntofselect As Integer
        Dim sno As Integer
        Dim noofday, lenpname As Integer
        Dim rect, a1, a11 As ADODB.Recordset
        Dim totamt, sdisc, gtotamt, crtotamt, gcrtotamt, totfc, gtotfc, gbal, tcancelrec As Double
        Dim gtotdisallowtraceamt As Double

        Dim yearfrom As Date
        Dim pccal As Integer
        Dim nii, jj, kk, vkk As Integer
        Dim filtercname, company As String

        Dim selecttype As Integer, iii, pprr, iiix As String
        Dim BDOSPRICE, gsampleadjust As Double
        Dim mads, mads1, ttary As Date
        Dim x3, fo1, fo2, fo3, x1x, dat4 As String
        Dim flagforspace As Integer
        Dim adda As Double
        Dim giftexceeds As Boolean
        Dim xsamplered As Double
        Dim itmdis As Double
        Dim nblnflag As Integer
        Dim cmiflag As Integer
        Dim bdt, adt As Date
        Dim aaa As Integer
        Dim PNo As Integer, lcustname As Double
        Dim aaaa As String
        Dim vn As Integer
        Dim optcheck As Boolean
        Dim xenddisc As Double
        Dim salespno As String
        Dim salespname As String
        Dim xdictamt As Double
        Dim rs3 As ADODB.Recordset
        Dim xretamt As Double
        Dim loopdec As Integer
        Dim picno As String

        Dim cddt11, cddt22 As Date
        Dim OPCASE As Integer
        Dim cnt, cntt As Integer

        Dim flagg As Integer
        Dim pzzz As Short
        Dim code As String
        Dim pcode As String
        Dim bcode As String
        Dim gcode As String
        Dim invdate As String
        Dim fdate, tdate As String
        Dim fstr As String
        Dim tstr As String
        Dim dalert As Integer
        Dim repchk As Integer
        Dim picon As Integer
        Dim sumwork As Integer
        Dim returnamt As Double
        Dim xretcomamt As Double
        Dim xrey As ADODB.Recordset
        Dim tmpmsd As String, chqr As ADODB.Recordset
        Dim r As Integer
        Dim ffr, ttr As Object

        Dim cutomerwiseSkip As Integer
        Dim comfromgroup As String
        Dim comsubgroup As Object
        Dim unamt As Decimal
        Dim lentlet As Boolean
        Dim yy, nofdays As Integer
        Dim grececil As Double
        Dim temmm As Boolean
        Dim disalww As Short
        Dim vlet As Integer
        Dim pdb As Integer
        Dim chchh As Integer
        Dim notationFile As String
        Dim mulval As String
        Dim Type As Integer


        Dim ka As String
        Dim DtZeroFlg As Integer
        Dim xcollectflag As Double
        Dim gxcollectflag As Double

        Dim xoth As Double
        Dim pdccode, cpdccode As String
        Dim pdcrs As ADODB.Recordset
        Dim ssrec As ADODB.Recordset
        Dim xssamt, gxssamt, xstamt, gxstamt, xotheramt, gxotheramt As Double
        Dim gbbrec As ADODB.Recordset
        Dim ogbal As Double
        Dim tmpono As String
        Dim rcnt As Integer
        Dim filepath, errmessage As String
        Dim y As Integer
        Dim psbname As String
        Dim compsbname As String
        Dim jrcrd As Integer
        Dim chln As Integer
        Dim skip As Boolean
        Dim cashdue As Double
        Dim gcashdue As Double
        Dim xtotcash As Double


        Dim midnamedisallow() As String
        Dim xtotqty As Double
        Dim gtotqty As Double

        Dim lnd As Integer
        Dim BILLAMT, PAIDAMT As Double
        Dim recdfg As ADODB.Recordset
        Dim rsso As ADODB.Recordset
        Dim lodcrta As Double
        Dim lodcrsa As Double
        Dim rcno As String
        Dim ctmp As Integer
        Dim lpno As Integer
        Dim rq As String
        Dim sqttt As Integer
        Dim cusrec As ADODB.Recordset

        Dim xsalesamount, gsalesamount As Double
        Dim xsalesretamount, gsalesretamount As Double
        Dim xcolamount, xocolamount, gxcolamount, gxocolamount As Double
        Dim xdicallamt, xgindicallamt, gxdicallamt, gxgindicallamt As Double
        Dim xjourndc, gxjourndc As Double


        Dim xdummy As String = ""
        Dim xtype As String = ""
        Dim xcaption As String = ""
        Dim xspmaxlen As String = ""
        Dim xspminlen As String = ""
        Dim xspzerolen As String = ""
        Dim xspincluderec As String = ""
        Dim xpartytable As String = ""
        Dim xwherefield As String = ""
        Dim xwherevaluemaxlen As String = ""
        Dim xwherevalueminlen As String = ""
        Dim xwherevaluezerolen As String = ""
        Dim xcaption1 As String = ""
        Dim xspmaxlen1 As String = ""
        Dim xspminlen1 As String = ""
        Dim xwherefield1 As String = ""
        Dim xpartytable1 As String = ""
        Dim xwherevaluemaxlen1 As String = ""
        Dim xwherevalueminlen1 As String = ""
        Dim xwheretable As String

        Dim xsalesretvatamt, gsalesretvatamt As Double

        rno = 0
        'ENTER MAIN ROUTINE FROM HERE
        cdt1 = cddt1
        ' cdt1 and cdt2 take the caller's dates first, so the validity tests that follow judge
        ' what the caller passed.
        cdt2 = cddt2
        Dim lbox As Integer
        Dim cddflag As Integer
        Dim pDtName As String
        Dim cVDate As String
        Dim pdtzero As Integer
        Dim Skip_date1 As Boolean
        Dim pdtcode As Integer
        Dim PLENT As Integer
        Dim OPitem As Integer
        Dim chno As String
        Dim userm As String
        Dim xdictper As Double
        Dim sdatef, sdatet As String
        Dim dt1, dt2 As Date
        Dim op1 As Integer
        Dim op11 As Integer
        Dim op2 As Integer
        Dim RPTCAPTION As String
        Dim TblHead() As String

        Dim ReportDatesRemark As String

        Dim lseriestyp As Integer
        Dim lnooftree As Integer
        Dim rserv As ADODB.Recordset
        Dim SalesPersonFlag As Integer
        Dim tgtandcol As Boolean
        Dim LoadType As Integer
        Dim monthbackupadd As Integer
        Dim repcol As Integer
        Dim sbname As String
        Dim subdo As Integer
        Dim tflag As Integer
        Dim xsubname As String
        Dim lno As Integer
        Dim selcode As String
        Dim selcode1 As String
        Dim selcode2 As String
        Dim selcode3 As String
        Dim numir As Integer
        Dim picno1 As String
        Dim delflag As Integer
        Dim colgAc As ADODB.Recordset
        Dim coldeduction As Double
        Dim gcoldeduction As Double


        Dim rs As ADODB.Recordset
        Dim rs1 As ADODB.Recordset
        Dim typestr As String
        Dim paramratio As Integer
        Dim isratio As Integer
        Dim ctll As Integer


        Dim snoList() As String
        Dim rsSNo As ADODB.Recordset
        Dim strFromDate As String, strToDate As String

        Dim lavl As String
        Dim countrec As ADODB.Recordset
        Dim countrecee As ADODB.Recordset
        Dim countreczz As ADODB.Recordset
        Dim picvalue As Integer

        Dim rstemp As String
        ' Unless the caller asks for its own dates to be used as they stand, the company year row
        ' is loaded and the date dialog is always shown.
        If UseReportDateUniv = False Then
            Dim rsundate As New ADODB.Recordset
            rstemp = "SELECT yearfrom, yearto,prefix From company"
            rsundate.Open(rstemp, objconn, CursorTypeEnum.adOpenStatic)

            ' A Date that was never set holds midnight of its minimum value, and with Option
            ' Strict Off it compares equal to the string "12:00:00 AM". Such a value counts as no
            ' date, just as a non-date does.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                ' With no usable range from the caller, the company's yearfrom and yearto fields
                ' become the default range.
                cdt1 = rsundate.Fields("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = rsundate.Fields("yearto").Value
                cdt1.AddDays(1)

                cddt1 = rsundate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsundate.Close()
            ' In this branch the date dialog always runs. A return of 5 closes the connection and
            ' leaves with Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                objconn.Close()
                Exit Function
            End If
        Else
            ' When the caller's dates are meant to be used as they stand, the dialog appears only
            ' if either one is unset or invalid.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    objconn.Close()
                    Exit Function
                End If
            End If
        End If

        ' These month-first strings go inside the #...# date literals of every query below, so the
        ' SQL reads the day and month the same way whatever the machine's locale is.
        sdatef = Format(cdt1, "MM/dd/yyyy")
        sdatet = Format(cdt2, "MM/dd/yyyy")


        ' The ByVal date parameters are overwritten with the settled range. This affects only this
        ' method's copies, not the caller's.
        cddt1 = cdt1
        cddt2 = cdt2

        Dim rsp As ADODB.Recordset
        rsp = New ADODB.Recordset
        rstemp = "SELECT parameter.* FROM parameter"
        rsp = Nothing
        rsp = New ADODB.Recordset
        ' A static cursor makes RecordCount known, and MoveFirst is called only when there is at
        ' least one row.
        rsp.Open(rstemp, objconn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsp.RecordCount > 0 Then
            rsp.MoveFirst()
        End If
        Dim spshow As Integer
        ' Only the first parameter row is used. Its salespersonshow value decides where the
        ' salesperson is read from in the name query below.
        spshow = rsp.Fields("salespersonshow").Value
        rsp.Close()


        ' These strings configure the first selection list of the dialog: its type text, caption
        ' and the maximum and minimum widths.
        xtype = "|SL|SALE, TRANSFEROUT"
        xcaption = "SELECT TYPE"
        xspmaxlen = "3000"
        xspminlen = "1"

        ' With spshow = 2, salespersons come from the sale and transfer-out detail lines, joined
        ' back to their headers so the invoice date can be filtered. Any other value reads them
        ' from the header rows. Both forms add the money, journal and mjournal entries by mdate.
        ' UNION with DISTINCT lists each name once, in name order.
        If spshow = 2 Then
            xspincluderec = "Select Distinct Party.Pname As Name From (Saledetail Inner join Party On Saledetail.Salespersonno = Party.Pcode) inner join sale on sale.invno=saledetail.invno Where Sale.Invdate Between #" & sdatef & "# And #" & sdatet & "# UNION Select Distinct Party.Pname As Name From (Transferoutdetail Inner join Party On Transferoutdetail.Salespersonno = Party.Pcode) inner join transferout on transferout.invno=transferoutdetail.invno Where Transferout.Invdate Between #" & sdatef & "# And #" & sdatet & "# union SELECT DISTINCT Party.Pname AS Name FROM [money] LEFT JOIN party ON party.pcode=money.salespersonno Where mdate Between #" & sdatef & "# And #" & sdatet & "# UNION SELECT DISTINCT Party.Pname AS Name FROM journal LEFT JOIN party ON party.pcode=journal.salespersonno Where mdate Between #" & sdatef & "# And #" & sdatet & "# UNION SELECT DISTINCT Party.Pname AS Name FROM mjournal LEFT JOIN party ON party.pcode=mjournal.salespersonno Where mdate Between #" & sdatef & "# And #" & sdatet & "# Order By Name"
        Else
            xspincluderec = "Select Distinct Party.Pname As Name From (Sale Inner join Party On Sale.Salespersonno = Party.Pcode) Where Sale.Invdate Between #" & sdatef & "# And #" & sdatet & "# UNION Select Distinct Party.Pname As Name From (Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode) Where Transferout.Invdate Between #" & sdatef & "# And #" & sdatet & "# union SELECT DISTINCT Party.Pname AS Name FROM [money] LEFT JOIN party ON party.pcode=money.salespersonno Where mdate Between #" & sdatef & "# And #" & sdatet & "# UNION SELECT DISTINCT Party.Pname AS Name FROM journal LEFT JOIN party ON party.pcode=journal.salespersonno Where mdate Between #" & sdatef & "# And #" & sdatet & "# UNION SELECT DISTINCT Party.Pname AS Name FROM mjournal LEFT JOIN party ON party.pcode=mjournal.salespersonno Where mdate Between #" & sdatef & "# And #" & sdatet & "#  Order By Name"
        End If


        ' These values set the caption, widths and field text for the collection/journal option
        ' list.
        xpartytable = "SELECT PARTY"
        xwherevaluemaxlen = "4000"
        xwherevalueminlen = "1"
        xwherefield = "ON COLLECTION, INCLUDE JOURNAL"


        xcaption1 = "SELECT TYPE"
        xspmaxlen1 = "4000"
        xspminlen1 = "1"

        ' Only groups that appear in CoMMission.AcGroup are offered. The comma-separated caption
        ' "SELECT GROUP,GROUP NO" pairs with the widths "3000,1000" and the minimums "1,1", one
        ' value per column.
        xwherefield1 = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        xpartytable1 = "SELECT GROUP,GROUP NO"
        xwherevaluemaxlen1 = "3000,1000"
        xwherevalueminlen1 = "1,1"


        ' Every answer the rest of the method uses is read from SK_FrmCusparty's controls, so this
        ' call must come before any of those reads.
        Sk_LoadCusparty(xtype, 1, xcaption, xspmaxlen, xspminlen, 1, objconn, 0, xdummy, "INCLUDE SALES RETURN", xspincluderec, 0, xwheretable, xwherevaluemaxlen, xwherevalueminlen, 1, objconn, xwherefield1, 0, xpartytable1, xwherevaluemaxlen1, xwherevalueminlen1, 1, objconn, xwherefield, 1, xcaption1, xspmaxlen1, xspminlen1, 1, objconn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' If the reject box is checked, only the connection is closed and the function ends
        ' without a value, so the caller gets Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            objconn.Close()
        Else
            'check option selected or not
            'these is check for all / with return / without return two options
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                selecttype = 3 'these is for all
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                selecttype = 1 'these is for with return
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                selecttype = 2 'these is for without return
            End If


            cntofselect = 0

            ' A grid with only its header row offers nothing to select, so the method closes the
            ' connection and exits with Nothing.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                objconn.Close()
                Exit Function
            End If

            ' The column 2 text of each checked row is quoted and joined with commas. Two checked
            ' rows holding A and B give 'A','B'.
            For x = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 1) = 1 Then
                    If comfromgroup = "" Then
                        comfromgroup = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 2) & "'"
                    Else
                        comfromgroup = comfromgroup & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 2) & "'"
                    End If
                    y = y + 1

                    cntofselect = cntofselect + 1 'added 04/10/2014

                End If
            Next


            ' When no row is checked, every row's column 2 value goes into the list. An empty
            ' selection therefore means all groups, never none.
            If cntofselect = 0 Then
                For x = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If comfromgroup = "" Then
                        comfromgroup = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 2) & "'"
                    Else
                        comfromgroup = comfromgroup & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 2) & "'"
                    End If

                    y = y + 1

                Next
            End If

            cntofselect = 0

            ' As with the group grid, a header-only grid ends the method with Nothing.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                objconn.Close()
                Exit Function
            End If


            ' Column 3 values are joined with commas but not quoted, unlike the group list. A and
            ' B give A,B.
            For x = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 1) = 1 Then

                    If compsbname = "" Then
                        compsbname = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 3)
                    Else
                        compsbname = compsbname & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 3)

                    End If
                    y = y + 1

                    cntofselect = cntofselect + 1 'added 04/10/2014
                End If
            Next


            ' When nothing is checked here, all rows are included, the same as for the groups.
            If cntofselect = 0 Then
                For x = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                    If compsbname = "" Then
                        compsbname = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 3)
                    Else
                        compsbname = compsbname & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 3)

                    End If
                    y = y + 1

                Next
            End If

            ' choice by checkbox option
            Dim chk1 As Integer
            Dim chk2 As Integer
            Dim chkqry As Integer

            ' The two rows of MSHFlexGrid4 become 0/1 flags. The row 1 flag chooses which report
            ' routine runs below, and the row 2 flag is passed only to the first routine.
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                chk1 = 1
            Else
                chk1 = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                chk2 = 1
            Else
                chk2 = 0
            End If
            If (SK_FrmCusparty.Check1.Checked = True) Then
                chkqry = 1
            Else
                chkqry = 0
            End If

            ' The dialog is closed only after all of its grids and its check box have been read,
            ' because nothing is read from it afterwards.
            SK_FrmCusparty.Close()
            Dim notation As String = ""

            ' The text from the level dialog is carried into the report routine and saved on the
            ' display stack.
            notation = notation & NK_CHECK_LEVEL_DIALOG(constring)

            ' The connection is closed before the report runs, since both routines get the
            ' connection string rather than this connection.
            objconn.Close()
            ' A checked first row of MSHFlexGrid4 sends the request to the NK_ routine, and any
            ' other value sends it to the SK_ routine.
            If chk1 = 1 Then

                DispStack = DispStack + 1
                ' Slot 0 holds the report title and tags joined by "|". Slots 1 to 13 hold the
                ' same arguments in both branches, so the entry can be replayed later.
                DispRecord(DispStack, 0) = "COMMISSION REPORT SUMMARY" & "|" & "PMS" & "|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = sdatef
                DispRecord(DispStack, 4) = sdatet
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(selecttype)
                DispRecord(DispStack, 8) = comfromgroup
                DispRecord(DispStack, 9) = CStr(comsubgroup)
                DispRecord(DispStack, 10) = CStr(spshow)
                DispRecord(DispStack, 11) = notation
                DispRecord(DispStack, 12) = CStr(chkqry)
                DispRecord(DispStack, 13) = compsbname
                ' Slot 14 is filled only in this branch, so a replay of this entry can pass chk2
                ' back to the NK_ routine.
                DispRecord(DispStack, 14) = CStr(chk2)
                NK_SalesmanWiseComReportSummary_210115(myform, constring, sdatef, sdatet, cdt1, cdt2, selecttype, comfromgroup, comsubgroup, spshow, notation, chkqry, compsbname, chk2, LoginOperator, RptMenuPath, RptLegend)
            Else
                ' This branch fills slots 0 to 13 only. It passes LetterFormat to the SK_ routine
                ' where the other branch passes chk2.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "COMMISSION REPORT SUMMARY" & "|" & "PMS" & "|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = sdatef
                DispRecord(DispStack, 4) = sdatet
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(selecttype)
                DispRecord(DispStack, 8) = comfromgroup
                DispRecord(DispStack, 9) = CStr(comsubgroup)
                DispRecord(DispStack, 10) = CStr(spshow)
                DispRecord(DispStack, 11) = notation
                DispRecord(DispStack, 12) = CStr(chkqry)
                DispRecord(DispStack, 13) = compsbname
                SK_SalesmanWiseComReportSuMMary_050408(myform, constring, sdatef, sdatet, cdt1, cdt2, selecttype, comfromgroup, comsubgroup, spshow, notation, chkqry, compsbname, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            End If
            ' retval11 is cleared first so nothing from an earlier call remains. It then carries
            ' "1" with the new stack count and "2" with the filled array, which gives the caller
            ' the count it could not get through the ByVal DispStack.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            objconn.Close()
            Return retval11

        End If

    End Function

End Class
