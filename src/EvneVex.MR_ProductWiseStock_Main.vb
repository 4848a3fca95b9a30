' Builds the parameters for a product-wise day-wise stock report, stores them in a display-history
' slot and then runs the report. The function settles the date range first, either from the
' arguments or from the company's year bounds, and may confirm it through a date dialog. It then
' shows the shared SK_FrmCusparty picker twice: once for product groups, with godowns as a second
' list when any exist, and once for the products of those groups. Selections are gathered into
' comma lists of codes and quoted names and written into DispRecord. The same values go to
' MR_ProductWiseStock, and retval11 returns the new stack index with the record array.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Data.SqlClient
Partial Public Class EvneVex
    ''' <summary>
    ''' Returns the shared retval11 collection on success. Every early exit (dialog abort, picker
    ''' reject, empty picker, nothing found) returns without a value and leaves retval11 as it was.
    ''' </summary>
    Function MR_ProductWiseStock_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Under Resume Next a failing statement is skipped and the next one runs, so a failed open
        ' or query shows up later as empty results rather than an exception.
        On Error Resume Next
        Dim fc As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The caller's result grid is emptied before any dialog appears, so even an aborted run
        ' leaves it blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""
        myform.Text = ""
        Dim sql, ctxt1, cpcode, ctxt4, ctxt5, csprefix, cprefix, Head1, DefaultFilter, Checked, crecord As String
        Dim cstring, cstring1, cclause, clabel1, clabel2, cwidth, cwidth1, cwidth2 As String
        Dim cgroupcode, cgroupname, cgodowncode, cgodownname As String
        Dim cdrec1, cdrec2 As Date
        Dim crow, ccol, godownlistingcounter, clistingcounter, flage1, glistingcounter As Integer
        Dim rs As New ADODB.Recordset
        ' cdt1 and cdt2 are shared fields, seeded from the arguments here and later passed both as
        ' text and as Date values.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When report dates are not shared across reports, a missing date or a bare midnight value
        ' ("12:00:00 AM") is replaced by the company's yearfrom/yearto bounds before the dialog
        ' runs.
        If UseReportDateUniv = False Then
            Dim rs1 As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                cdrec1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' A dialog result of 5 ends the function after closing the connection; any other
            ' result continues with cdt1/cdt2 as they now stand.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' With shared report dates, the dialog is shown only when a date is missing or exactly
            ' midnight; otherwise the passed range is used unchanged.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        ' The range is kept as MM/dd/yyyy text; these strings go to the report and into DispRecord
        ' slots 3 and 4.
        ctxt4 = Format(cdt1, "MM/dd/yyyy")
        ctxt5 = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2
        rs = Nothing
        'retrieving godowns listing here
        rs = New ADODB.Recordset
        ' Only the godown count is needed; it decides whether the group picker shows a second list
        ' and whether product lists are narrowed by godown.
        rs.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then
            godownlistingcounter = 0
            godownlistingcounter = rs.RecordCount
        Else
            godownlistingcounter = 0
        End If
        If (rs.State = 1) Then
            rs.Close()
        End If


        ' Lists only groups that some product names. Because the join is a left join, a product
        ' group with no [group] row yields a row with null name and number.
        sql = "Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname"
        Head1 = "Group,No."
        cwidth = "3000,800"
        cwidth1 = "1,1"
        'this is second listing ie for godown listing/party listing
        cstring = "select GodownName,GodownNo from Godown ORDER BY GodownName"
        clabel1 = "Godown,No"
        clabel2 = "3000,800"
        cwidth2 = "1,1"
        crecord = "Select Group "

        SK_FrmCusparty.Text1.MaxLength = 5

        If Val(godownlistingcounter) > 0 Then
            ' Both calls use the same group listing; the only difference is whether the godown
            ' list is passed as the second listing.
            Sk_ModCusparty.Sk_LoadCusparty(sql, 0, Head1, cwidth, cwidth1, 1, cn, 0, "", "", cstring, 0, clabel1, clabel2, cwidth2, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Else
            Sk_ModCusparty.Sk_LoadCusparty(sql, 0, Head1, cwidth, cwidth1, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        End If
        ' A ticked reject box on the picker cancels the whole report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        ' A grid with only its header row has nothing to pick from, so the report stops.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        cgroupcode = ""
        flage1 = 0
        ' Column 1 holds 1 for a ticked row, column 3 the code and column 2 the name. Ticked rows
        ' with codes 3 and 7 and names Tea and O'Neil give cgroupcode "3,7" and cgroupname
        ' "'Tea','O''Neil'", with quotes doubled for SQL.
        For clistingcounter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 1) = 1 Then
                If cgroupcode = "" Then
                    cgroupcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 3)
                Else
                    cgroupcode = cgroupcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 3)
                End If
                If cgroupname = "" Then
                    cgroupname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 2), "'", "''") & "'"
                Else
                    cgroupname = cgroupname & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 2), "'", "''") & "'"
                End If
                crow = crow + 1
                flage1 = flage1 + 1
            End If
        Next clistingcounter

        ' When nothing is ticked, every listed group is taken, so an untouched picker means all
        ' groups.
        If flage1 = 0 Then
            For clistingcounter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cgroupcode = "" Then
                    cgroupcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 3)
                Else
                    cgroupcode = cgroupcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 3)
                End If
                If cgroupname = "" Then
                    cgroupname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 2), "'", "''") & "'"
                Else
                    cgroupname = cgroupname & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 2), "'", "''") & "'"
                End If
                crow = crow + 1
            Next clistingcounter
        End If

        ' Godown selection follows the same rules as groups, read from the picker's second grid,
        ' including the take-all fallback.
        If Val(godownlistingcounter) > 0 Then
            cgodowncode = ""
            cgodownname = ""
            flage1 = 0
            For glistingcounter = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(glistingcounter, 1) = 1 Then
                    If cgodowncode = "" Then
                        cgodowncode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(glistingcounter, 3)
                    Else
                        cgodowncode = cgodowncode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(glistingcounter, 3)
                    End If
                    If cgodownname = "" Then
                        cgodownname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(glistingcounter, 2), "'", "''") & "'"
                    Else
                        cgodownname = cgodownname & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(glistingcounter, 2), "'", "''") & "'"
                    End If
                    crow = crow + 1
                    flage1 = flage1 + 1
                End If
            Next glistingcounter

            If flage1 = 0 Then
                For glistingcounter = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If cgodowncode = "" Then
                        cgodowncode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(glistingcounter, 3)
                    Else
                        cgodowncode = cgodowncode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(glistingcounter, 3)
                    End If
                    If cgodownname = "" Then
                        cgodownname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(glistingcounter, 2), "'", "''") & "'"
                    Else
                        cgodownname = cgodownname & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(glistingcounter, 2), "'", "''") & "'"
                    End If
                    crow = crow + 1
                Next glistingcounter

            End If
        End If
        ' The picker form is reused for the product step, so it is closed before being loaded
        ' again.
        SK_FrmCusparty.Close()

        ' An empty code list means the picker returned no usable rows.
        If cgroupcode = "" Then
            MsgBox("No Group Found!!, Exiting")
            cn.Close()
            Exit Function
        End If

        Dim s1 As String
        s1 = ""

        ' s1 collects the product numbers that have sale or pack detail rows in the chosen godowns
        ' within the chosen groups.
        If Val(godownlistingcounter) > 0 Then
            Dim csub1 As String
            Dim csub2 As String
            Dim csubsql As String
            Dim csubrs As New ADODB.Recordset

            ' The WHERE filter on the joined detail table keeps only products with a detail row in
            ' one of the chosen godowns.
            csub1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & cgroupname & ") and saledetail.godownname in(" & cgodownname & ")   "
            csub2 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & cgroupname & ") and packdetail.godownname in(" & cgodownname & ")   "

            ' The outer DISTINCT removes products found in both sale and pack details.
            csubsql = "Select distinct pname,groupname,pno1,noofcase from (" & csub1 & " union all " & csub2 & ") order by pname"


            csubrs = Nothing
            csubrs = New ADODB.Recordset
            csubrs.Open(csubsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If csubrs.State = 1 Then
                If (csubrs.RecordCount) > 0 Then
                    Do While Not (csubrs.EOF)
                        If s1 = "" Then
                            s1 = csubrs.Fields("pno1").Value
                        Else
                            s1 = s1 & "," & csubrs.Fields("pno1").Value
                        End If
                        csubrs.MoveNext()
                    Loop
                End If
            End If


        End If

        Dim glstring, glstring1, glstring2, glstring3 As String
        ' With godowns, the product list is the godown-linked products plus the other products of
        ' the chosen groups (those not in s1), de-duplicated and ordered by name.
        If Val(godownlistingcounter) > 0 Then
            glstring1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & cgroupname & ") and saledetail.godownname in(" & cgodownname & ")   "
            glstring2 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & cgroupname & ") and packdetail.godownname in(" & cgodownname & ")   "

            glstring3 = "Select distinct pname,groupname,pno1,noofcase from (" & glstring1 & " union all " & glstring2 & ") "
            ' The NOT IN clause is added only when s1 has entries, which avoids an empty "not in
            ' ()" list.
            glstring = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from product where product.groupname in(" & cgroupname & ")" & IIf(s1 = "", "", " and pno1 not in (" & s1 & ")")
            glstring = "Select distinct pname,groupname,pno1,noofcase from (" & glstring3 & " union all " & glstring & ") order by pname"

        Else
            ' Without godowns, every product of the chosen groups is offered.
            glstring = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" & cgroupname & ")  order by product.pname "
        End If

        Head1 = "Product,Group,Pno"
        cwidth = "3000,2000,800"
        cwidth1 = "1,1,1"

        ' Second list for the product picker. Its first row is read later to set glist.
        cstring = "|SL|Transacted,All"
        clabel1 = "PARTY,PCODE"
        clabel2 = "2500,1200"
        cwidth2 = "1,1"
        crecord = "Select PARTY "

        SK_FrmCusparty.Text1.MaxLength = 5
        ' The product picker also shows a check box labelled "Show Qty In Upper Limit", which is
        ' read back as Check1.
        Sk_ModCusparty.Sk_LoadCusparty(glstring, 0, Head1, cwidth, cwidth1, 1, cn, 0, "", "Show Qty In Upper Limit", cstring, 1, clabel1, clabel2, cwidth2, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        Dim pnocode As String
        cpcode = ""
        pnocode = ""
        flage1 = 0
        ' Ticked product rows give three parallel comma lists: column 4 into cpcode, column 5 into
        ' pnocode, and the quoted, quote-escaped column 2 into cstring1.
        For clistingcounter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 1) = 1 Then
                If cpcode = "" Then
                    cpcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 4)
                Else
                    cpcode = cpcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 4)
                End If
                If pnocode = "" Then
                    pnocode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 5)
                Else
                    pnocode = pnocode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 5)
                End If
                If cstring1 = "" Then
                    cstring1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 2), "'", "''") & "'"
                Else
                    cstring1 = cstring1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 2), "'", "''") & "'"
                End If
                crow = crow + 1
                flage1 = flage1 + 1
            End If
        Next clistingcounter

        ' As with groups, no ticks means every listed product is used.
        If flage1 = 0 Then
            For clistingcounter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cpcode = "" Then
                    cpcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 4)
                Else
                    cpcode = cpcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 4)
                End If
                If pnocode = "" Then
                    pnocode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 5)
                Else
                    pnocode = pnocode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 5)
                End If
                If cstring1 = "" Then
                    cstring1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 2), "'", "''") & "'"
                Else
                    cstring1 = cstring1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(clistingcounter, 2), "'", "''") & "'"
                End If
                crow = crow + 1
            Next clistingcounter
        End If


        ' An empty cpcode means no product rows were available to report on.
        If cpcode = "" Then
            MsgBox("No Transaction Found!!, Exiting")
            cn.Close()
            Exit Function
        End If

        Dim glist As Integer

        ' glist is 1 only when the first row of the picker's second list is ticked, otherwise 0.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            glist = 1
        Else
            glist = 0
        End If

        Dim chkGround As Boolean

        chkGround = False

        ' chkGround reflects the picker's Check1 box and is passed through unchanged to the report
        ' and to slot 14.
        If SK_FrmCusparty.Check1.Checked = True Then
            chkGround = True
        Else
            chkGround = False
        End If
        ' The picker must be read (grids and Check1) before this close, since all later steps use
        ' only the copied values.
        SK_FrmCusparty.Close()

        ' DispStack is passed ByVal, so the caller sees the new index only through the returned
        ' collection under key "1".
        DispStack = DispStack + 1
        ' Slot 0 joins the title, "PMS" and 5 with "|"; slots 1 to 16 hold the form, connection
        ' string and every selection, in the same order as the report call's arguments.
        DispRecord(DispStack, 0) = "PRODUCT WISE DAY WISE STOCK REPORT" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring

        DispRecord(DispStack, 3) = ctxt4
        DispRecord(DispStack, 4) = ctxt5
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cpcode
        DispRecord(DispStack, 8) = CStr(glist)
        DispRecord(DispStack, 9) = cgroupcode
        DispRecord(DispStack, 10) = cgroupname
        DispRecord(DispStack, 11) = cpcode
        DispRecord(DispStack, 12) = cstring1
        DispRecord(DispStack, 13) = pnocode
        DispRecord(DispStack, 14) = chkGround
        DispRecord(DispStack, 15) = cgodowncode
        DispRecord(DispStack, 16) = cgodownname

        ' The report receives exactly the values just stored in DispRecord, so replaying a stored
        ' slot gives the same report.
        Call MR_ProductWiseStock(myform, constring, ctxt4, ctxt5, cdt1, cdt2, glist, cgroupcode, cgroupname, cpcode, cstring1, pnocode, chkGround, cgodowncode, cgodownname, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is shared and cleared on each successful run, so callers must read keys "1" and
        ' "2" before calling again.
        retval11.Clear()
        retval11.Add(Key:="1", Value:=DispStack)
        retval11.Add(Key:="2", Value:=DispRecord)

        ' The connection opened at the start is closed on this path and on every early exit.
        cn.Close()
        Return retval11
    End Function

End Class
