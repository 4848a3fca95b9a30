' Runs the interactive setup for a GP detail report. It settles the report period, then drives two
' selection dialogs on SK_FrmCusparty to pick groups, godowns, products and parties, and turns the
' ticked rows into comma lists. It passes those lists to MR_GPDetail and records the request on a
' display stack. Control runs straight through one function that shares a single ADODB connection,
' closed before every return. Each dialog is filled by Sk_LoadCusparty and must be read before
' SK_FrmCusparty.Close. Any cancel, empty grid, empty list or ticked cbCheckReject ends the
' function with Nothing.
Imports ADODB

Partial Public Class EvneVex
    Public Function MR_GPDetail_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object,
                                    ByVal cddt1 As Date, ByVal cddt2 As Date,
                                    ByVal DispStack As Object, ByVal DispRecord As Object,
                                    ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                                     Optional ByVal RptLegend As String = "",
                                      Optional ByVal letterformat As Integer = 0) As Object

        ' Every runtime error is skipped and the next statement runs. A query that fails to open
        ' therefore leaves its recordset closed and its lists empty instead of raising, and the
        ' empty-list checks further down end the function.
        On Error Resume Next
        Dim op1 As New clsPmsErrorLog
        Dim inventdb As Connection
        inventdb = New ADODB.Connection
        inventdb.Open(constring)
        ' Clears the caller's output grid, label and caption before any dialog is shown, so a
        ' cancelled run leaves them blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim lrs As New ADODB.Recordset
        Dim sqlstring, cmbrange, cmbrangefrom, cmbrangeto, rsrange As String
        Dim fromdate As Date
        Dim i As Integer

        ' cdt1 and cdt2 are not declared here; they carry the period through the dialogs and into
        ' the formatted SQL dates below.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When the shared report dates are not used, the company's financial year is read so that
        ' it can stand in for a missing period.
        If UseReportDateUniv = False Then

            Dim TESTrs As New Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            TESTrs.Open(sqlstring, inventdb, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'chk condition 
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                ' Comparing a Date with "12:00:00 AM" matches the default Date value, so an unset
                ' cddt1 or cddt2 is treated like an invalid one and replaced by the company's
                ' yearfrom and yearto.
                cdt1 = TESTrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = TESTrs.Fields("yearto").Value
                cdt1.AddDays(+1)
                fromdate = TESTrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            TESTrs.Close()
            ' On this branch the date dialog is always shown. A return value of 5 ends the
            ' function with Nothing after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then inventdb.Close() : Exit Function
        Else

            ' With shared report dates, the dialog is only needed when either date is unset or
            ' invalid.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then inventdb.Close() : Exit Function
            End If

        End If

        Dim cdttext1, cdttext2 As String

        ' Month-first text is required because these strings are placed between # delimiters in
        ' the Access-style SQL further down; for example, 5 March 2024 becomes 03/05/2024.
        cdttext1 = Format(cdt1, "MM/dd/yyyy")
        cdttext2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        lrs = Nothing

        lrs = New ADODB.Recordset
        ' Only the number of godowns matters here; with a static cursor RecordCount is exact, and
        ' zero godowns later switches off every godown filter.
        lrs.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", inventdb, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        Dim cntgodown As Object
        If lrs.RecordCount > 0 Then
            cntgodown = 0
            cntgodown = lrs.RecordCount
        Else
            cntgodown = 0
        End If
        If lrs.State = 1 Then lrs.Close()

        Dim sSearch, ss2, sAdd1 As Object
        Dim godownvalue As Object
        Dim ss1, s As String
        Dim ss3 As Object
        Dim sg3 As Integer

        ' First dialog: the distinct groups that actually have products, with the header text
        ' "Group,No." and companion strings passed alongside.
        sqlstring = "Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname"
        cmbrange = "Group,No."
        cmbrangefrom = "3000,800"
        cmbrangeto = "1,1"

        ss1 = "select GodownName,GodownNo from Godown ORDER BY GodownName"
        godownvalue = "Godown,No"
        ss2 = "3000,800"
        sAdd1 = "1,1"

        s = "Select Group "
        SK_FrmCusparty.Text1.MaxLength = 5

        ' The godown list is added as a second grid only when godowns exist; otherwise the same
        ' call passes empty strings in those positions.
        If Val(cntgodown) > 0 Then
            Sk_LoadCusparty(sqlstring, 0, cmbrange, cmbrangefrom, cmbrangeto, 1, inventdb, 0, "", "", ss1, 0, godownvalue, ss2, sAdd1, 1, inventdb, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Else
            Sk_LoadCusparty(sqlstring, 0, cmbrange, cmbrangefrom, cmbrangeto, 1, inventdb, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        End If

        Dim FromCases As Integer = 0

        Dim igroup As Object
        Dim i1 As Integer

        '**** group selection      
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' Rows = 1 means the grid holds only its header row, so there is nothing to choose
            ' from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                inventdb.Close()
                Exit Function
            End If
            igroup = ""
            sg3 = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Column 1 holds the tick flag. Column 3 is gathered unquoted into igroup and
                ' column 2 is gathered quoted into ss3, with apostrophes doubled for SQL. For
                ' example, ticking rows (Oils, 4) and (Rice's, 7) gives igroup "4,7" and ss3
                ' "'Oils','Rice''s'".
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then

                    If igroup = "" Then
                        igroup = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        igroup = igroup & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    If ss3 = "" Then
                        ss3 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        ss3 = ss3 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    FromCases = FromCases + 1

                    sg3 = sg3 + 1

                End If
            Next
            ' If nothing was ticked, every row is taken, so no selection means all groups.
            If sg3 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If igroup = "" Then
                        igroup = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        igroup = igroup & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    If ss3 = "" Then
                        ss3 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        ss3 = ss3 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    FromCases = FromCases + 1
                Next
            End If

            '**** range selection of godown
            Dim nm, tm As Object

            Dim cmbrangeft1, cmbrangett1 As Object

            ' The same tick-or-all rule builds the godown numbers in cmbrangeft1 and the quoted
            ' godown names in cmbrangett1. Without godowns both stay unset, and CStr turns them
            ' into empty strings when they are stored in DispRecord.
            If Val(cntgodown) > 0 Then

                cmbrangeft1 = ""
                cmbrangett1 = ""
                sg3 = 0
                For i1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 1) = 1 Then

                        If cmbrangeft1 = "" Then
                            cmbrangeft1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 3)
                        Else
                            cmbrangeft1 = cmbrangeft1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 3)
                        End If

                        If cmbrangett1 = "" Then
                            cmbrangett1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 2), "'", "''") & "'"
                        Else
                            cmbrangett1 = cmbrangett1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 2), "'", "''") & "'"
                        End If
                        FromCases = FromCases + 1
                        sg3 = sg3 + 1
                    End If
                Next
                If sg3 = 0 Then
                    For i1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1


                        If cmbrangeft1 = "" Then
                            cmbrangeft1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 3)
                        Else
                            cmbrangeft1 = cmbrangeft1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 3)
                        End If

                        If cmbrangett1 = "" Then
                            cmbrangett1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 2), "'", "''") & "'"
                        Else
                            cmbrangett1 = cmbrangett1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 2), "'", "''") & "'"
                        End If
                        FromCases = FromCases + 1


                    Next
                End If

            End If
            ' The dialog is closed only after both grids have been read, because its grids are the
            ' only source of the selections.
            SK_FrmCusparty.Close()

            If igroup = "" Then
                MsgBox("No Group Found!!, Exiting")
                inventdb.Close()
                Exit Function
            End If

            Dim morderdb As Object
            morderdb = ""

            If Val(cntgodown) > 0 Then

                ' The WHERE clause on the joined detail godown name drops products that have no
                ' sale or pack row in the chosen godowns. The union of the two queries therefore
                ' lists products of the chosen groups that have activity in those godowns.
                nm = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & ss3 & ") and saledetail.godownname in(" & cmbrangett1 & ")   "
                tm = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & ss3 & ") and packdetail.godownname in(" & cmbrangett1 & ")   "
                rsrange = "Select distinct pname,groupname,pno1,noofcase from (" & nm & " union all " & tm & ") order by pname"
                lrs = Nothing
                lrs = New ADODB.Recordset
                lrs.Open(rsrange, inventdb, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If lrs.State = 1 Then
                    If lrs.RecordCount > 0 Then
                        ' The product numbers are joined unquoted into morderdb, which is used
                        ' later as a numeric NOT IN list.
                        While lrs.EOF = False
                            If morderdb = "" Then
                                morderdb = CStr(lrs.Fields("pno1").Value)
                            Else
                                morderdb = morderdb & "," & CStr(lrs.Fields("pno1").Value)
                            End If
                            lrs.MoveNext()
                        End While
                    End If
                    lrs.Close()
                End If
            End If

            Dim fm, qm As Object
            Dim prodrange As Object

            If Val(cntgodown) > 0 Then

                nm = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & ss3 & ") and saledetail.godownname in(" & cmbrangett1 & ")   "
                tm = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & ss3 & ") and packdetail.godownname in(" & cmbrangett1 & ")   "
                fm = "Select distinct pname,groupname,pno1,noofcase from (" & nm & " union all " & tm & ") "

                ' qm adds the products of the chosen groups that are not in morderdb, so fm plus
                ' qm lists every product of those groups exactly once. The NOT IN clause is left
                ' out when morderdb is empty, which avoids an empty IN ().
                qm = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from product where product.groupname in(" & ss3 & ")" & IIf(morderdb = "", "", " and pno1 not in (" & morderdb & ")")
                prodrange = "Select distinct pname,groupname,pno1,noofcase from (" & fm & " union all " & qm & ") order by pname"
            Else
                ' Without godowns the product list is simply every product of the chosen groups.
                prodrange = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" & ss3 & ")  order by product.pname "

            End If

            Dim cmbrangep, cmbrangepfrom, cmbrangepto As Object
            cmbrangep = "Product,Group,Pno,NoofCase"
            cmbrangepfrom = "3000,2000,800,800"
            cmbrangepto = "1,1,1,1"

            ' Parties are reached from orders through quotation, sale and sale detail. Because the
            ' filter is on SALE.invdate, only parties with a sale invoice inside the period are
            ' listed.
            sqlstring = " select distinct party.pname,party.pcode from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)  left join sale on quotation.invno=sale.lrno) left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode where SALE.invdate between # " & cdttext1 & "# and # " & cdttext2 & "# order by party.pname"
            cmbrange = "PARTY,PCODE"
            cmbrangefrom = "2500,1200"
            cmbrangeto = "1,1"
            ss1 = "|SL|Transacted,All"

            godownvalue = "PARTY,PCODE"
            ss2 = "2500,1200"
            sAdd1 = "1,1"


            s = "Select PARTY "
            SK_FrmCusparty.Text1.MaxLength = 5

            ' Second dialog: grid 1 shows the products, grid 2 shows the parties, and a third set
            ' of options is sent with ss1.
            Sk_LoadCusparty(prodrange, 0, cmbrangep, cmbrangepfrom, cmbrangepto, 1, inventdb, 0, "", "Show Qty In Upper Limit", sqlstring, 0, cmbrange, cmbrangefrom, cmbrangeto, 1, inventdb, ss1, 1, godownvalue, ss2, sAdd1, 2, inventdb, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Else
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    inventdb.Close()
                    Exit Function
                Else
                    Dim cmbrangefrom11, cmbrangefrom12 As Object
                    cmbrangefrom11 = ""
                    cmbrangefrom12 = ""
                    sg3 = 0
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        ' Following the header order "Product,Group,Pno,NoofCase", column 4 gives
                        ' the product numbers, column 5 the NoofCase values and column 2 the
                        ' quoted product names. An unticked grid again means every product.
                        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                            If cmbrangefrom11 = "" Then
                                cmbrangefrom11 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                            Else
                                cmbrangefrom11 = cmbrangefrom11 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                            End If
                            If cmbrangefrom12 = "" Then
                                cmbrangefrom12 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                            Else
                                cmbrangefrom12 = cmbrangefrom12 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                            End If

                            If sSearch = "" Then
                                sSearch = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                            Else
                                sSearch = sSearch & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                            End If
                            FromCases = FromCases + 1
                            sg3 = sg3 + 1
                        End If
                    Next

                    If sg3 = 0 Then
                        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                            If cmbrangefrom11 = "" Then
                                cmbrangefrom11 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                            Else
                                cmbrangefrom11 = cmbrangefrom11 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                            End If
                            If cmbrangefrom12 = "" Then
                                cmbrangefrom12 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                            Else
                                cmbrangefrom12 = cmbrangefrom12 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                            End If


                            If sSearch = "" Then
                                sSearch = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                            Else
                                sSearch = sSearch & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                            End If
                            FromCases = FromCases + 1
                        Next

                    End If
                    ' An empty product-number list means no products could be offered for the
                    ' chosen groups.
                    If cmbrangefrom11 = "" Then

                        MsgBox("No Transaction Found!!, Exiting")
                        inventdb.Close()
                        Exit Function
                    Else

                        Dim PartyOfArea1 As String
                        PartyOfArea1 = ""
                        sg3 = 0

                        ' A party grid with only its header row ends the function. The all-rows
                        ' fallback below therefore only runs when at least one party exists.
                        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                            inventdb.Close()
                            Exit Function
                        Else

                            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                                ' Party codes from column 3 are joined unquoted into PartyOfArea1,
                                ' using the same tick-or-all rule.
                                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then

                                    If PartyOfArea1 = "" Then

                                        PartyOfArea1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)

                                    Else

                                        PartyOfArea1 = PartyOfArea1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)

                                    End If

                                    FromCases = FromCases + 1
                                    sg3 = sg3 + 1

                                End If

                            Next

                        End If
                        If sg3 = 0 Then

                            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                                If PartyOfArea1 = "" Then

                                    PartyOfArea1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)

                                Else

                                    PartyOfArea1 = PartyOfArea1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)

                                End If

                                FromCases = FromCases + 1

                            Next

                        End If


                        If PartyOfArea1 = "" Then
                            MsgBox("No Party Found!!, Exiting")
                            inventdb.Close()
                            Exit Function
                        Else

                            Dim premdpr As Integer


                            ' The first row of the third grid acts as a single on/off option,
                            ' stored as 1 or 0 in premdpr.
                            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                                premdpr = 1

                            Else
                                premdpr = 0


                            End If

                            Dim prmptalter As Boolean

                            prmptalter = False

                            If SK_FrmCusparty.Check1.Checked = True Then
                                prmptalter = True
                            Else
                                prmptalter = False
                            End If

                            ' Check1 and grid 3 have been read, so the dialog can now be closed.
                            SK_FrmCusparty.Close()

                            ' DispStack is passed ByVal, so the caller sees the incremented
                            ' position only through retval11. The DispRecord slot at that position
                            ' keeps the title, the form, the connection string, both date forms,
                            ' the parties, premdpr and both godown lists.
                            DispStack = DispStack + 1
                            DispRecord(DispStack, 0) = "GP DETAIL REPORT|PMS|" & 5

                            DispRecord(DispStack, 1) = myform
                            DispRecord(DispStack, 2) = constring
                            DispRecord(DispStack, 3) = cdttext1
                            DispRecord(DispStack, 4) = cdttext2
                            DispRecord(DispStack, 5) = CStr(cdt1)
                            DispRecord(DispStack, 6) = CStr(cdt2)


                            DispRecord(DispStack, 7) = PartyOfArea1
                            DispRecord(DispStack, 8) = CStr(premdpr)
                            DispRecord(DispStack, 9) = CStr(cmbrangeft1)
                            DispRecord(DispStack, 10) = CStr(cmbrangett1)

                            ' Every selection gathered above is passed positionally, so the
                            ' argument order must match MR_GPDetail's parameters.
                            Call MR_GPDetail(myform, constring, cdttext1, cdttext2, cdt1, cdt2, PartyOfArea1, premdpr, igroup, ss3, cmbrangefrom11, sSearch, cmbrangefrom12, prmptalter, cmbrangeft1, cmbrangett1, LoginOperator, RptMenuPath, RptLegend, letterformat)

                            ' retval11 is cleared and refilled on each successful run, so it
                            ' carries only the latest stack position and record.
                            retval11.Clear()
                            retval11.Add("1", DispStack)
                            retval11.Add("2", DispRecord)
                            inventdb.Close()
                            Return retval11
                        End If
                    End If
                End If
            End If
        End If
        ' Reached only when cbCheckReject was ticked in either dialog, so the function returns
        ' Nothing.
        inventdb.Close()
    End Function
End Class
