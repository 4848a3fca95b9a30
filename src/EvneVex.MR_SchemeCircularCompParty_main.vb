' Produces a scheme circular report filtered by company and party. It first settles a date range,
' taken from the company's year bounds or from the shared date dialog. It then shows the shared
' selection form, where the user picks companies, groups and parties, and turns the ticked rows
' into comma-separated lists. The request is pushed onto the display stack and handed to
' MR_SchemeCircularCompPartydetail. cdt1, cdt2 and retval11 are not declared here, so the chosen
' range and the returned collection are held outside this method.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    Function MR_SchemeCircularCompParty_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Every runtime error below is skipped and execution continues at the next statement, so a
        ' failed query or grid read leaves its variable at the default instead of stopping the
        ' method.
        On Error Resume Next
        Dim objerr As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The caller's grid is emptied before the detail report fills it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        Dim prionamt As Date
        Dim sdt1, sql, sdt2 As String
        Dim track As Integer
        Dim i As Integer
        Dim track111 As Integer
        Dim pri As Integer
        Dim company As String
        Dim party As String
        Dim partycode As String
        Dim scheme As Boolean = False

        sdt1 = ""
        sdt2 = ""

        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim cmp1 As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            cmp1.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date that is not a date, or that equals "12:00:00 AM", counts as unset, and the
            ' company table's yearfrom and yearto are used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = cmp1("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = cmp1("yearto").Value
                cdt1.AddDays(1)
                prionamt = cmp1("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cmp1.Close()

            ' In this branch the date dialog is always shown, and a result of 5 closes the
            ' connection and exits, returning Nothing.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With universal report dates, the dialog is shown only when a date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' These strings go inside # delimiters in the party query below, so they must be
        ' month-first whatever the machine's locale is.
        sdt1 = Format(cdt1, "MM/dd/yyyy")
        sdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim ctump As New ADODB.Recordset

        ' The selection form is filled with three lists: companies that have products, product
        ' groups, and parties with sales between sdt1 and sdt2.
        Call Sk_ModCusparty.Sk_LoadCusparty("select distinct party.pname,party.pcode from product left join party on product.company=party.pcode where party.pname<>'' ", 0, "Company,Code", "2800,800", "1,1", 1, cn, 0, "", "", "Select distinct product.groupname,[group].gno from product left join [group] on product.groupname=[group].groupname ", 0, "Group,Code", "1800,800", "1,1", 1, cn, "Select distinct party.pname,party.pcode from (sale left join saledetail on sale.invno=saledetail.invno) left join party on sale.pcode=party.pcode where sale.invdate between # " & sdt1 & "# and # " & sdt2 & "# and party.pname<>'' ", 0, "Party,Pcode:", "2800,800", "1,1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Ticking reject on the selection form abandons the report without output.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        Else
            pri = 0

            ' A grid holding only its header row has no selectable companies.
            If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                MsgBox("No Scheme Defined!!, Exiting.")
                cn.Close()
                Exit Function
            End If

            scheme = 0
            track111 = 0
            If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                Exit Function
            End If
            ' Rows whose column 1 reads 1 are ticked. Their column 3 values are joined with
            ' commas, so ticked rows 2 and 4 give value2,value4.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If company = "" Then
                        company = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        company = company + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    track = track + 1
                    track111 = track111 + 1
                End If
            Next
            ' When nothing was ticked, every row is taken, so an empty selection means all
            ' companies.
            If track111 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                    If company = "" Then
                        company = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        company = company + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    track = track + 1
                Next
            End If

            track111 = 0
            ' The party grid is checked for data rows the same way before it is read.
            If SK_FrmCusparty.MSHFlexGrid3.rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' The same ticked-or-all rule builds the party list from this grid.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                    If party = "" Then
                        party = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        party = party + "," + SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    track = track + 1
                    track111 = track111 + 1
                End If
            Next
            If track111 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.rows - 1
                    If party = "" Then
                        party = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        party = party + "," + SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    track = track + 1
                Next
            End If
            track111 = 0
            partycode = ""
            ' Party codes come from column 2, and each is wrapped in single quotes, so codes A and
            ' B give 'A','B'.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If partycode = "" Then
                        partycode = "'" + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) + "'"
                    Else
                        partycode = partycode + "," + "'" + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) + "'"
                    End If
                    track = track + 1
                    track111 = track111 + 1
                End If
            Next
            If track111 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                    If partycode = "" Then
                        partycode = "'" + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) + "'"
                    Else
                        partycode = partycode + "," + "'" + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) + "'"
                    End If
                    track = track + 1
                Next
            End If
            cn.Close()
            ' All three grids are read before the form is closed, because closing it ends access
            ' to them.
            SK_FrmCusparty.Close()


            ' The lists can still be empty after the fallback only when the grid cells themselves
            ' were blank.
            If company = "" Then
                MsgBox("No Company Found!!,Exiting")
                Exit Function
            End If

            If party = "" Then
                MsgBox("No Party Found!!,Exiting")
                Exit Function
            End If

            ' A new entry is pushed onto the display stack. Its row holds the report title, form,
            ' connection string, both date formats, pri, company and partycode; the plain party
            ' list is not stored.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Scheme Circular Company/Party wise Detail Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = sdt1
            DispRecord(DispStack, 4) = sdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = pri
            DispRecord(DispStack, 8) = company
            DispRecord(DispStack, 9) = partycode

            ' The detail report receives both the party names and the quoted codes, together with
            ' the formatted and raw dates.
            MR_SchemeCircularCompPartydetail(myform, constring, sdt1, sdt2, cdt1, cdt2, pri, company, party, partycode, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' DispStack is passed ByVal, so its new depth reaches the caller only through this
            ' collection, under key 1, with the record array under key 2.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function

End Class
