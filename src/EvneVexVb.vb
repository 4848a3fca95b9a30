' Gathers the filters for an LC register report and then runs it. The date range comes either from
' the caller or from the company year, and a date dialog can cancel the run. SK_FrmCusparty is
' then loaded twice: first to pick product groups and godowns, then to pick products, parties and
' options. Each pass reads tick marks from the form's grids into comma lists, and quoted lists are
' built for SQL IN clauses. The results are pushed onto DispRecord, passed to MR_LCRegister and
' returned through retval11, and conn10 is closed on every exit path.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex


    ''' <summary>
    ''' Returns retval11 on success. Every early exit leaves the return value unassigned, so the
    ''' caller gets Nothing. DispStack and DispRecord are late-bound objects, which Option Strict
    ''' Off allows.
    ''' </summary>
    Function MR_LCRegister_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Any runtime error from here on, such as a failed query or a missing grid cell, is
        ' skipped and execution moves on to the next statement.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim conn10 As New ADODB.Connection

        conn10.Open(constring)


        ' myform is late-bound, so these members are resolved only at run time against whatever
        ' form the caller passes.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim l_readqry As String
        Dim tx21 As String
        Dim tx31 As String
        Dim tx41 As String
        Dim tx51 As String
        Dim tx61
        Dim tx11
        Dim retmodule1
        Dim l_rs As New ADODB.Recordset

        Dim ch1qry As String
        Dim ch2qry As String

        cdt1 = cddt1
        cdt2 = cddt2

        Dim yearfrom As Date

        ' When the caller does not request universal report dates, the company row can supply the
        ' range and the date dialog is always shown.
        If UseReportDateUniv = False Then

            Dim rcompany As New ADODB.Recordset
            Dim ccqry As String


            ccqry = "SELECT yearfrom, yearto,prefix From company"
            rcompany.Open(ccqry, conn10, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Under Option Strict Off, the string "12:00:00 AM" converts to the default Date
            ' value, so this test catches a date that was never set. In that case the company's
            ' yearfrom and yearto replace the range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rcompany!yearfrom
                cdt1.AddDays(-1)
                cdt2 = rcompany!yearto
                cdt1.AddDays(1)
                yearfrom = rcompany!yearfrom
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rcompany.Close()

            ' A dialog result of 5 ends the run after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn10.Close()
                Exit Function
            End If

        Else
            ' With universal dates, the dialog appears only when a passed date is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn10.Close()
                    Exit Function
                End If
            End If
        End If

        Dim sdate1 As String
        Dim sdate2 As String



        ' The formatting happens after any dialog call, so sdate1 and sdate2 reflect the final
        ' cdt1 and cdt2. MM/dd/yyyy matches the month-first reading of the # date literals in the
        ' party query below.
        sdate1 = Format(cdt1, "MM/dd/yyyy")
        sdate2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim RSGODOWn As ADODB.Recordset
        Dim gddcount
        RSGODOWn = Nothing
        RSGODOWn = New ADODB.Recordset
        ' Only the godown count is kept. A count above zero turns on the godown grid and the
        ' godown filtering further down.
        RSGODOWn.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", conn10, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If RSGODOWn.RecordCount > 0 Then
            gddcount = 0
            gddcount = RSGODOWn.RecordCount
        Else
            gddcount = 0
        End If
        If RSGODOWn.State = 1 Then RSGODOWn.Close()

        ' This is the first picker pass. Grid 1 lists distinct product groups (name, number), and
        ' grid 2 lists godowns when any exist. The tx strings give the column captions, widths and
        ' flags for each grid.
        l_readqry = "Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname"
        tx21 = "Group,No."
        tx31 = "3000,800"
        tx41 = "1,1"
        tx51 = "select GodownName,GodownNo from Godown ORDER BY GodownName"
        tx11 = "Godown,No"
        tx61 = "3000,800"
        retmodule1 = "1,1"
        ch1qry = "Select Group "
        SK_FrmCusparty.Text1.MaxLength = 5

        If Val(gddcount) > 0 Then
            Sk_LoadCusparty(l_readqry, 0, tx21, tx31, tx41, 1, conn10, 0, "", "", tx51, 0, tx11, tx61, retmodule1, 1, conn10, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Else
            Sk_LoadCusparty(l_readqry, 0, tx21, tx31, tx41, 1, conn10, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        End If

        ' Rejecting the form or getting an empty group grid (header row only) stops the report.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            conn10.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
            conn10.Close()
            Exit Function
        End If

        Dim grpnam
        Dim Prnstr
        Dim prncnt As Integer

        grpnam = ""
        Dim ctr As Integer
        ctr = 0
        Dim rowctr As Integer
        ' Column 1 holds 1 for a ticked row. Column 3 (the group number) goes into grpnam, and
        ' column 2 (the group name) goes into Prnstr for SQL.
        For rowctr = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 1) = 1 Then

                If grpnam = "" Then
                    grpnam = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 3)
                Else
                    grpnam = grpnam & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 3)
                End If

                If Prnstr = "" Then
                    ' Single quotes are doubled so the name survives inside a SQL literal. For
                    ' example, the group Men's Wear becomes 'Men''s Wear'.
                    Prnstr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 2), "'", "''") & "'"
                Else

                    Prnstr = Prnstr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 2), "'", "''") & "'"
                End If
                prncnt = prncnt + 1

                ctr = ctr + 1
            End If
        Next
        ' If no row is ticked, every listed group is taken, so "none ticked" behaves like "all".
        If ctr = 0 Then
            For rowctr = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1

                If grpnam = "" Then
                    grpnam = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 3)
                Else
                    grpnam = grpnam & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 3)
                End If

                If Prnstr = "" Then
                    Prnstr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 2), "'", "''") & "'"
                Else

                    Prnstr = Prnstr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 2), "'", "''") & "'"
                End If
                prncnt = prncnt + 1

            Next

        End If

        Dim Pgodown
        Dim Pgodownstr

        ' The same tick-or-all rule is applied to the godown grid. Pgodown collects column 3 and
        ' Pgodownstr collects quoted column 2 names. Both stay empty when there are no godowns.
        If Val(gddcount) > 0 Then


            Pgodown = ""
            Pgodownstr = ""
            ctr = 0
            For rowctr = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 1) = 1 Then
                    If Pgodown = "" Then
                        Pgodown = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 3)
                    Else
                        Pgodown = Pgodown & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 3)
                    End If


                    If Pgodownstr = "" Then
                        Pgodownstr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 2), "'", "''") & "'"
                    Else

                        Pgodownstr = Pgodownstr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 2), "'", "''") & "'"
                    End If
                    prncnt = prncnt + 1

                    ctr = ctr + 1


                End If
            Next

            If ctr = 0 Then
                For rowctr = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                    If Pgodown = "" Then
                        Pgodown = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 3)
                    Else
                        Pgodown = Pgodown & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 3)
                    End If


                    If Pgodownstr = "" Then
                        Pgodownstr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 2), "'", "''") & "'"
                    Else

                        Pgodownstr = Pgodownstr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 2), "'", "''") & "'"
                    End If
                    prncnt = prncnt + 1

                Next

            End If

        End If




        SK_FrmCusparty.Close()
        ' This is reached when the chosen rows give nothing in column 3.
        If grpnam = "" Then
            MsgBox("No Group Found!!, Exiting")
            conn10.Close()
            Exit Function
        End If
        Dim selstr
        Dim selstr1
        Dim selstr2
        Dim selstr3
        Dim selstr4
        Dim l_prodqry
        Dim ptx21
        Dim ptx31
        Dim ptx41

        selstr = ""
        If Val(gddcount) > 0 Then

            ' The product list for the chosen groups is built from products with saledetail or
            ' packdetail lines in the chosen godowns. The WHERE filter on the detail table's
            ' godownname drops products that have no detail rows.
            selstr1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & Prnstr & ") and saledetail.godownname in(" & Pgodownstr & ")   "
            selstr2 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & Prnstr & ") and packdetail.godownname in(" & Pgodownstr & ")   "
            l_readqry = "Select distinct pname,groupname,pno1,noofcase from (" & selstr1 & " union all " & selstr2 & ") order by pname"
            RSGODOWn = Nothing
            RSGODOWn = New ADODB.Recordset
            RSGODOWn.Open(l_readqry, conn10, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If RSGODOWn.State = 1 Then
                If RSGODOWn.RecordCount > 0 Then

                    ' The pno1 values are joined without quotes, so the NOT IN clause below relies
                    ' on pno1 being numeric.
                    Do While Not RSGODOWn.EOF
                        If selstr = "" Then
                            selstr = CStr(RSGODOWn.Fields("pno1").Value)
                        Else
                            selstr = selstr & "," & CStr(RSGODOWn.Fields("pno1").Value)
                        End If
                        RSGODOWn.MoveNext()
                    Loop
                End If
            End If
            If RSGODOWn.State = 1 Then RSGODOWn.Close()
        End If
        If Val(gddcount) > 0 Then
            selstr1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & Prnstr & ") and saledetail.godownname in(" & Pgodownstr & ")   "
            selstr2 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & Prnstr & ") and packdetail.godownname in(" & Pgodownstr & ")   "
            selstr3 = "Select distinct pname,groupname,pno1,noofcase from (" & selstr1 & " union all " & selstr2 & ") "
            ' selstr4 adds the group's products that were not found through godown detail. For
            ' example, if group A has products 1, 2 and 3, and the details hit 1 and 2, then
            ' selstr is "1,2", selstr4 yields 3, and the union lists 1, 2 and 3. When selstr is
            ' empty, IIf drops the NOT IN clause completely.
            selstr4 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from product where product.groupname in(" & Prnstr & ")" & IIf(selstr = "", "", " and pno1 not in (" & selstr & ")")
            l_prodqry = "Select distinct pname,groupname,pno1,noofcase from (" & selstr3 & " union all " & selstr4 & ") order by pname"
        Else
            ' Without godowns, the products are simply those in the chosen groups.
            l_prodqry = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" & Prnstr & ")  order by product.pname "
        End If

        ptx21 = "Product,Group,Pno,NoofCase"
        ptx31 = "3000,2000,800,800"
        ptx41 = "1,1,1,1"


        ' The parties are those with sales invoiced in the date range, reached through order,
        ' quotation and sale links. The # date delimiters, cstr() and [group] brackets are
        ' Jet/Access SQL syntax.
        l_readqry = " select distinct party.pname,party.pcode from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)  left join sale on quotation.invno=sale.lrno) left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode where SALE.invdate between # " & sdate1 & "# and # " & sdate2 & "# order by party.pname"
        tx21 = "PARTY,PCODE"
        tx31 = "2500,1200"
        tx41 = "1,1"
        ' tx51 feeds the third grid, which is read below at row 1, column 1 to set grpnam3.
        tx51 = "|SL|Transacted,All"
        tx11 = "PARTY,PCODE"
        tx61 = "2500,1200"
        retmodule1 = "1,1"
        ch2qry = "Select PARTY "
        SK_FrmCusparty.Text1.MaxLength = 5

        ' This is the second picker pass. Grid 1 holds products, grid 2 holds parties and grid 3
        ' holds the option row, all on the same conn10.
        Call Sk_LoadCusparty(l_prodqry, 0, ptx21, ptx31, ptx41, 1, conn10, 0, "", "Show Qty In Upper Limit", l_readqry, 0, tx21, tx31, tx41, 1, conn10, tx51, 1, tx11, tx61, retmodule1, 2, conn10, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        If SK_FrmCusparty.cbCheckReject.Checked Then
            conn10.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
            conn10.Close()
            Exit Function
        End If
        Dim grpnam1
        Dim grpnam2
        Dim Prnstr2
        grpnam1 = ""
        grpnam2 = ""
        ctr = 0
        ' From each ticked product row, grpnam1 takes column 4 and grpnam2 takes column 5, which
        ' by the header order are Pno and NoofCase. Prnstr2 takes the quoted product name. The
        ' lists stay aligned row by row.
        For rowctr = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 1) = 1 Then

                If grpnam1 = "" Then
                    grpnam1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 4)
                Else
                    grpnam1 = grpnam1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 4)
                End If

                If grpnam2 = "" Then
                    grpnam2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 5)
                Else
                    grpnam2 = grpnam2 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 5)
                End If

                If Prnstr2 = "" Then
                    Prnstr2 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 2), "'", "''") & "'"
                Else

                    Prnstr2 = Prnstr2 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 2), "'", "''") & "'"
                End If
                prncnt = prncnt + 1

                ctr = ctr + 1
            End If
        Next
        ' As in the first pass, no ticks means every product row is taken.
        If ctr = 0 Then
            For rowctr = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1

                If grpnam1 = "" Then
                    grpnam1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 4)
                Else
                    grpnam1 = grpnam1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 4)
                End If

                If grpnam2 = "" Then
                    grpnam2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 5)
                Else
                    grpnam2 = grpnam2 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 5)
                End If

                If Prnstr2 = "" Then
                    Prnstr2 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 2), "'", "''") & "'"
                Else

                    Prnstr2 = Prnstr2 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowctr, 2), "'", "''") & "'"
                End If
                prncnt = prncnt + 1

            Next

        End If
        ' grpnam1 is empty only when the taken rows have nothing in column 4.
        If grpnam1 = "" Then
            MsgBox("No Transaction Found!!, Exiting")
            conn10.Close()
            Exit Function
        End If


        Dim grpnam_pcode As String

        grpnam_pcode = ""
        ctr = 0
        ' An empty party grid (header row only) ends the run without a message.
        If SK_FrmCusparty.MSHFlexGrid2.rows = 1 Then
            conn10.Close()
            Exit Function
        End If
        ' Party codes from column 3 are joined unquoted into grpnam_pcode. The tick-or-all rule
        ' applies here too.
        For rowctr = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 1) = 1 Then

                If grpnam_pcode = "" Then
                    grpnam_pcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 3)
                Else
                    grpnam_pcode = grpnam_pcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 3)
                End If

                prncnt = prncnt + 1
                ctr = ctr + 1
            End If
        Next
        If ctr = 0 Then
            For rowctr = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1

                If grpnam_pcode = "" Then
                    grpnam_pcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 3)
                Else
                    grpnam_pcode = grpnam_pcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowctr, 3)
                End If

                prncnt = prncnt + 1

            Next

        End If
        If grpnam_pcode = "" Then
            MsgBox("No Party Found!!, Exiting")
            conn10.Close()
            Exit Function
        End If
        Dim grpnam3 As Integer
        Dim asatdate As Boolean

        ' If row 1 of the option grid is ticked, grpnam3 is 1; otherwise it is 0.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            grpnam3 = 1

        Else
            grpnam3 = 0


        End If
        asatdate = False
        ' asatdate simply mirrors Check1.
        If SK_FrmCusparty.Check1.Checked Then
            asatdate = True
        Else
            asatdate = False
        End If


        ' The form is closed only after all of its grids and checkbox have been read. Reading them
        ' afterwards would not see these selections.
        SK_FrmCusparty.Close()


        ' A new DispStack level is opened. Slot 0 holds the "LC REGISTER|PMS|5" tag, and slots
        ' 1–16 store the same values, in the same order, that are passed to MR_LCRegister below.
        ' The dates are stored both as MM/dd/yyyy text and as CStr of the Date values.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "LC REGISTER" & "|" & "PMS" & "|" & 5

        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sdate1
        DispRecord(DispStack, 4) = sdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = grpnam_pcode
        DispRecord(DispStack, 8) = CStr(grpnam3)
        DispRecord(DispStack, 9) = CStr(grpnam)
        DispRecord(DispStack, 10) = CStr(Prnstr)
        DispRecord(DispStack, 11) = CStr(grpnam1)
        DispRecord(DispStack, 12) = CStr(Prnstr2)
        DispRecord(DispStack, 13) = CStr(grpnam2)
        DispRecord(DispStack, 14) = asatdate
        DispRecord(DispStack, 15) = CStr(Pgodown)
        DispRecord(DispStack, 16) = CStr(Pgodownstr)

        ' The report runs with the collected filters plus the operator, menu path, legend and
        ' letter format passed in by the caller.
        MR_LCRegister(myform, constring, sdate1, sdate2, cdt1, cdt2, grpnam_pcode, grpnam3, grpnam, Prnstr, grpnam1, Prnstr2, grpnam2, asatdate, Pgodown, Pgodownstr, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' retval11 is cleared and refilled with the updated DispStack and DispRecord, then
        ' returned as the function result.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        ' The connection is closed on this success path as well, matching every early exit.
        conn10.Close()

        MR_LCRegister_Main = retval11
        Exit Function

    End Function

End Class
