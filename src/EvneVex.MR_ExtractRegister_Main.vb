' Drives the warehouse stock register extract: it settles a date range, runs two rounds of a
' selection dialog, turns the ticked grid rows into comma lists and quoted SQL lists, and hands
' them to MR_ExtractRegister. The first round offers product groups, plus godowns when any exist.
' The second offers the products of those groups and two report options. The dates live in cdt1
' and cdt2, which are not declared here. Every choice is read from the shared Sk_FrmCusparty form
' between a Sk_LoadCusparty call and the form's Close. The chosen parameters are also stored in
' DispRecord at the new DispStack depth, and both come back through retval11.
Partial Public Class EvneVex
    ''' <summary>
    ''' Early exits happen when the date dialog returns 5, on a reject tick, on an empty group grid
    ''' or when no group value was collected. Each of these leaves the return value as Nothing, the
    ''' default for Object. DispRecord must be a two-dimensional array with at least 15 columns and
    ''' a row at DispStack + 1.
    ''' </summary>
    Public Function MR_ExtractRegister_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' From here on any failing statement is skipped and the next one runs. A failed
        ' connection, a missing field or a grid index out of range does not stop the run, and
        ' later steps use whatever values were left.
        On Error Resume Next
        Dim flg2 As Object
        Dim ocn As Object
        Dim GroupGodownExists As Object
        Dim retval As Object
        Dim ecn As New clsPmsErrorLog
        Dim lgodowndialogCaption As Object
        Dim lgodownSelectCaption As Object
        Dim lgodowncbCaption As Object
        Dim con As New ADODB.Connection
        ' This connection feeds every query and both dialogs; each Exit Function below closes it
        ' first.
        con.Open(constring)
        ' The host form's grid, label and caption are blanked before any dialog opens, so a
        ' cancelled run leaves them empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim dispstr As String
        Dim SQLStr1 As String
        Dim SQLStr2 As String
        Dim Selectstr As String, Checkstr As String
        Dim dialogcaption As String, Selectcaption As String, cbCaption As String
        Dim dcolwidth As String
        Dim arow As String
        Dim GodownSno As String, pno As String, csSelect As String
        Dim dwidth As String, showCol As String
        Dim dtcustdate1 As String, dtcustdate2 As String
        Dim MR_allchecked As String, GW_allchecked As String
        Dim systemdate As DateTime
        Dim kounti As Integer, jproductker As Object
        Dim i As Integer
        Dim rst As New ADODB.Recordset
        Dim cn As New ADODB.Recordset

        Dim GSSelect As String, cGodownSno As String, cpno As String, cGtot As String
        Dim ptot As Integer
        cdt1 = cddt1
        cdt2 = cddt2
        Dim asrc As Object, asrd As Object


        '********** Delcare For Grouping ************
        Dim gcon As Object
        Dim gcon2 As Object, ggtot As Object
        Dim gseldialogcaption As Object
        Dim SelectsubgCheckstr As String, gsgselect As Object
        Dim pkjseldialogcaption As Object, SelectsubjpkCheckstr As Object
        Dim bmt As Object, bir As Object
        Dim bpk As Object, bunion As Object, bnot As Object

        Dim MR_GroupCheckStr1 As String, GWFDisp As String, Checkstr1 As String
        Dim UseReportDate As Boolean = False
        ' Without the universal report date, the company year supplies missing dates and the date
        ' dialog is always shown. Otherwise the dialog appears only when a date is missing.
        If UseReportDateUniv = False Then
            Dim rsr As New ADODB.Recordset
            SQLStr1 = "SELECT yearfrom, yearto,prefix From company"
            rsr.Open(SQLStr1, con, ADODB.CursorTypeEnum.adOpenStatic, _
                                                   ADODB.LockTypeEnum.adLockUnspecified, _
                                                   -1)
            ' A Date that was never set equals the time-only value "12:00:00 AM", so an unset date
            ' is treated the same as an invalid one.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                ' Once this branch runs, cdt1 holds yearfrom and cdt2 holds yearto from the
                ' company row.
                cdt1 = rsr.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsr.Fields("yearto").Value
                cdt1.AddDays(1)
                systemdate = rsr.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsr.Close()
            ' A result of 5 ends the run before any selection is shown. Past this point the range
            ' is whatever cdt1 and cdt2 hold.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                con.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    con.Close()
                    Exit Function
                End If
            End If
        End If
        ' Both dates become MM/dd/yyyy strings; for example, day 5 of month 3 becomes 03/05/
        ' followed by the four-digit year.
        dtcustdate1 = Format(cdt1, "MM/dd/yyyy")
        dtcustdate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        dispstr = ""
        Selectstr = "Select:"
        Checkstr = "Select Godown "
        dialogcaption = "Godown,No"
        Selectcaption = "Group,No."
        cbCaption = ""
        dcolwidth = "3000,800"
        arow = "1,1"
        dwidth = "1200"
        showCol = "1"
        Dim dbtDispstr As String = ""
        Dim dbtSelectstr As String = ""
        Dim dbtCheckstr As String = ""
        Dim dbtdialogcaption As String = ""
        Dim dbtSelectcaption As String = ""
        Dim dbtcbCaption As String = ""
        Dim dbtdcolwidth As String = ""
        Dim dbtarow As String = ""
        Dim dbtdwidth As String = ""
        Dim dbtshowCol As String = ""
        Dim sSelectStr1 As String
        Dim mscrCalc As String = ""
        Dim mscrCapt As String = ""
        Dim mscrWidt As String = ""
        Dim mscrShow As String = ""
        Dim mslSearchCaption As String = ""
        Dim mscaptail As String = ""

        '***************** Add For Grouping ******************
        '--------- For Group ---------
        sSelectStr1 = "Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname"
        SelectsubgCheckstr = "Select Group "
        gseldialogcaption = "Group,No."
        Dim gscolwidth As String = "3000,800"
        Dim gsarow As String = "1,1"
        Dim gsdwidth As String = "1200"
        Dim gsshowCol As String = "1"
        '-------- For Packing --------
        SQLStr2 = "select GodownName,GodownNo from Godown ORDER BY GodownName"
        pkjseldialogcaption = "Godown,No"
        Dim pkjcolwidth As String = "3000,800"
        Dim pkjarow As String = "1,1"
        Dim pkjdwidth As String = "1200"
        Dim pkjshowCol As String = "1"
        Dim pkjSelectStr1 As String = "Select Godown"

        cn = Nothing
        cn = New ADODB.Recordset
        ' Only the row count is used. GroupGodownExists becomes the number of godowns, or 0, and
        ' that number decides at every later step whether the godown grid and the godown filters
        ' apply.
        cn.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", _
              con, ADODB.CursorTypeEnum.adOpenStatic, _
                                               ADODB.LockTypeEnum.adLockUnspecified, -1)
        If cn.RecordCount > 0 Then
            GroupGodownExists = 0
            GroupGodownExists = cn.RecordCount
        Else
            GroupGodownExists = 0
        End If
        If cn.State = 1 Then
            cn.Close()
        End If
        ' Caps the dialog's text box at 5 characters before the dialog opens.
        Sk_FrmCusparty.Text1.MaxLength = 5
        ' The two calls differ only in whether the godown query and its captions fill the second
        ' grid.
        If Val(GroupGodownExists) > 0 Then
            Call Sk_LoadCusparty(sSelectStr1, 0, Selectcaption, dcolwidth, arow, 1, con, 0, "", "", SQLStr2, 0, pkjseldialogcaption, pkjcolwidth, pkjarow, 1, con, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Else
            Call Sk_LoadCusparty(sSelectStr1, 0, Selectcaption, dcolwidth, arow, 1, con, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        End If

        ' A ticked reject box means the user cancelled.
        If Sk_FrmCusparty.cbCheckReject.Checked = True Then
            con.Close()
            Exit Function
        End If
        ' Rows = 1 means the grid holds only its header row, so there is no group to choose.
        If Sk_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            con.Close()
            Exit Function
        End If
        asrc = ""
        Dim cnt0 As Integer
        cnt0 = 0
        ' A ticked row has 1 in column 1. Column 3 goes unquoted into asrc, and column 2 goes into
        ' bir in quotes with any apostrophe doubled, so bir can sit inside an SQL IN. For example,
        ' ticking Men's and Tea gives bir = 'Men''s','Tea'.
        For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If asrc = "" Then
                    asrc = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    asrc = asrc & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                Dim jsr As String
                If bir = "" Then
                    jsr = "'" & Replace(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    bir = jsr
                Else
                    jsr = ",'" & Replace(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    bir = bir & jsr
                End If
                ptot = ptot + 1
                cnt0 = cnt0 + 1
            End If
        Next
        ' With nothing ticked, every row is taken, so leaving the grid untouched selects all
        ' groups.
        If cnt0 = 0 Then
            For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
                If asrc = "" Then
                    asrc = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    asrc = asrc & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                Dim jsr As String
                If bir = "" Then
                    jsr = "'" & Replace(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    bir = jsr
                Else
                    jsr = ",'" & Replace(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    bir = bir & jsr
                End If
                ptot = ptot + 1
            Next
        End If
        ' The godown grid follows the same rules: column 3 goes into jproductker, quoted column 2
        ' goes into GSSelect, and no tick means all godowns.
        If Val(GroupGodownExists) > 0 Then
            jproductker = ""
            GSSelect = ""
            cnt0 = 0
            For i = 1 To Sk_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If jproductker = "" Then
                        jproductker = Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        jproductker = jproductker & "," & Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    Dim gsr As String
                    If GSSelect = "" Then
                        gsr = "'" & Replace(Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                        GSSelect = gsr
                    Else
                        gsr = ",'" & Replace(Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                        GSSelect = GSSelect & gsr
                    End If
                    ptot = ptot + 1
                    cnt0 = cnt0 + 1
                End If
            Next
            If cnt0 = 0 Then
                For i = 1 To Sk_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If jproductker = "" Then
                        jproductker = Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        jproductker = jproductker & "," & Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    Dim gsr As String
                    If GSSelect = "" Then
                        gsr = "'" & Replace(Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                        GSSelect = gsr
                    Else
                        gsr = ",'" & Replace(Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                        GSSelect = GSSelect & gsr
                    End If
                    ptot = ptot + 1
                Next
            End If
        End If
        ' Both grids are read before the form closes, because the product round below reuses the
        ' same form.
        Sk_FrmCusparty.Close()

        ' asrc stays empty when no group row gave a column 3 value, and the run stops with a
        ' message.
        If asrc = "" Then
            MsgBox("No Group Found!!, Exiting")
            con.Close()
            Exit Function
        End If
        Dim sbillnor As String, jpr As String
        Dim NewSelProduct As Object, productsearchin As Object
        Dim bjd As String
        jpr = ""
        '************* Select Godown Wise Products *********************
        If Val(GroupGodownExists) > 0 Then
            ' These queries find products of the chosen groups that have sale or pack detail lines
            ' in the chosen godowns. The WHERE test on the detail godown name drops rows the left
            ' joins left unmatched, so only products with such lines remain.
            bmt = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail " & _
                                          " on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & bir & ") and saledetail.godownname in(" & GSSelect & ")   "
            bpk = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail " & _
                                          " on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & bir & ") and packdetail.godownname in(" & GSSelect & ")   "
            sSelectStr1 = "Select distinct pname,groupname,pno1,noofcase from (" & bmt & " union all " & bpk & ") order by pname"

            cn = Nothing
            cn = New ADODB.Recordset
            cn.Open(sSelectStr1, con, ADODB.CursorTypeEnum.adOpenStatic, _
                                                  ADODB.LockTypeEnum.adLockUnspecified, _
                                                  -1)
            If cn.State = 1 Then
                If cn.RecordCount > 0 Then
                    ' jpr becomes an unquoted comma list of the pno1 values of those transacted
                    ' products, ready for the NOT IN below.
                    Do While cn.EOF = False
                        If jpr = "" Then
                            jpr = cn.Fields("pno1").Value
                        Else
                            jpr = jpr & "," & cn.Fields("pno1").Value
                        End If
                        cn.MoveNext()
                    Loop
                End If
            End If
        End If
        ' The product list joins the transacted products with every other product of the chosen
        ' groups whose pno1 is not in jpr, and the outer DISTINCT shows each product once. When
        ' jpr is empty, the NOT IN clause is dropped rather than left as an empty list.
        If Val(GroupGodownExists) > 0 Then
            bmt = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail " & _
                                          " on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & bir & ") and saledetail.godownname in(" & GSSelect & ")   "
            bpk = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail " & _
                                          " on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & bir & ") and packdetail.godownname in(" & GSSelect & ")   "
            bunion = "Select distinct pname,groupname,pno1,noofcase from (" & bmt & " union all " & bpk & ") "
            bnot = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from product where product.groupname in(" & bir & ")" & IIf(jpr = "", "", " and pno1 not in (" & jpr & ")")
            sSelectStr1 = "Select distinct pname,groupname,pno1,noofcase from (" & bunion & " union all " & bnot & ") order by pname"
        Else
            ' Without godowns, the list is simply all products of the chosen groups, sorted by
            ' name.
            sSelectStr1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" & bir & ")  order by product.pname "
        End If

        dialogcaption = "Product,Group,Pno,NoofCase"
        dcolwidth = "3000,2000,800,800"
        arow = "1,1,1,1"

        ' These options fill the second grid of the product dialog; the choice is read back below
        ' as isDwise.
        cbCaption = "|SL|All,Transacted"
        Selectcaption = "Select:"
        dwidth = "1200"
        showCol = "1"
        SelectsubgCheckstr = "Product Selection "


        ' Second round: the product grid, a check box captioned "Show Qty In Upper Limit" that is
        ' read back as Check1, and the option grid.
        Call Sk_LoadCusparty(sSelectStr1, 0, dialogcaption, dcolwidth, arow, 1, con, 0, "", "Show Qty In Upper Limit", cbCaption, 1, Selectcaption, dwidth, showCol, 2, con, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SelectsubgCheckstr, "", "", False)
        If Sk_FrmCusparty.cbCheckReject.Checked = True Then
            con.Close()
            Exit Function
        End If

        pno = ""

        Dim asrd1 As String
        asrd1 = ""
        cnt0 = 0
        ' Each ticked product row adds column 4 to csSelect, column 5 to pno, and column 2, quoted
        ' with apostrophes doubled, to cGtot. All three lists start empty because they are only
        ' declared above.
        For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If csSelect = "" Then
                    csSelect = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                Else
                    csSelect = csSelect & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                End If
                If pno = "" Then
                    pno = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                Else
                    pno = pno & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                End If
                If cGtot = "" Then
                    cGtot = "'" & Replace(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    cGtot = cGtot & ",'" & Replace(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                End If
                ptot = ptot + 1
                cnt0 = cnt0 + 1
            End If
        Next
        ' As with groups, no tick takes every product row.
        If cnt0 = 0 Then
            For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1


                If csSelect = "" Then
                    csSelect = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                Else
                    csSelect = csSelect & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                End If

                If pno = "" Then
                    pno = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                Else
                    pno = pno & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                End If
                If cGtot = "" Then
                    cGtot = "'" & Replace(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    cGtot = cGtot & ",'" & Replace(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                End If
                ptot = ptot + 1
            Next
        End If

        Dim isDwise As Boolean
        isDwise = False
        ' isDwise is true only when the flag column of row 2 in the second grid holds 1. Any other
        ' state of that grid leaves it false.
        If Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            isDwise = True
        End If

        Dim Checkrate As Boolean
        Checkrate = False
        If Sk_FrmCusparty.Check1.Checked = True Then
            Checkrate = True
        Else
            Checkrate = False
        End If
        Sk_FrmCusparty.Close()

        ' DispStack rises by one, and that row of DispRecord stores the title and, in columns 1 to
        ' 14, every argument given to MR_ExtractRegister except pno, LoginOperator and the
        ' optional ones. DispStack is passed by value, so the caller sees the new depth only
        ' through retval11.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "EXTRACT OF WAREHOUSE STOCK REGISTER|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring

        DispRecord(DispStack, 3) = dtcustdate1

        DispRecord(DispStack, 4) = dtcustdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)

        DispRecord(DispStack, 7) = csSelect
        DispRecord(DispStack, 8) = cGtot

        DispRecord(DispStack, 9) = CStr(asrc)
        DispRecord(DispStack, 10) = CStr(bir)

        DispRecord(DispStack, 11) = Checkrate
        DispRecord(DispStack, 12) = isDwise
        DispRecord(DispStack, 13) = CStr(jproductker)
        DispRecord(DispStack, 14) = CStr(GSSelect)

        ' Every collected list goes in here, together with both the formatted and the Date forms
        ' of the range.
        Call MR_ExtractRegister(myform, constring, dtcustdate1, dtcustdate2, cdt1, cdt2, csSelect, cGtot, CStr(asrc), CStr(bir), Checkrate, pno, isDwise, CStr(jproductker), CStr(GSSelect), LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is not declared in this method. It is cleared and given two entries, "1" with
        ' DispStack and "2" with DispRecord, and it is the caller's result.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' This is the only path that reaches the Return, so this is where a completed run closes
        ' the connection.
        con.Close()

        Return retval11
    End Function
End Class
