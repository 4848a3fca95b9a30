' Gathers the settings for a multi-year, month-by-month sales report by state or area, then runs
' it. It opens the current company's database and uses the shared selection dialog to ask which
' other organisation years to include, the date range, the invoice types and the states or areas.
' Whenever a dialog is rejected or left empty, it closes the open connections and stops. The
' chosen years become three parallel arrays, each entry holding one open connection plus that
' year's start and end, with the current company at index 0. The settings are pushed as one row
' onto the display stack, passed to SK_MultiYearSaleStateMonthly_090210, and the stack depth and
' record array are returned in retval11.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
    Public Function SK_MultiYearSaleStateMonthly_090210_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")
        ' With this in force, a failing statement, such as a connection string that will not open,
        ' is skipped and the next one runs, so later steps may see unset values.
        On Error Resume Next
        Dim clserror As New clsPmsErrorLog
        Dim mycon As Connection
        mycon = New Connection
        mycon.Open(constring)
        ' Empties the target form's grid and captions so the report routine starts from a blank
        ' display.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim myconnectorary() As Connection
        Dim cdtary() As Date
        Dim cdtary1() As Date

        Dim cquery, cfield, cwidth, cformat, creportname As String
        Dim cmyprefdate1, cmyprefdate2 As String

        Dim dsccmd As New Recordset
        Dim myitemcount As Integer
        Dim counter As Object
        Dim cmyform As Object
        cmyform = myform
        preMultiYear(constring, D_pwd, WArea1)
        dsccmd = Nothing
        dsccmd = New Recordset
        dsccmd.Open("Select * From Company", mycon, CursorTypeEnum.adOpenStatic)
        ' The company year limits are kept as dd/MM/yyyy text and become the from/to pair at index
        ' 0 below.
        cmyprefdate1 = Format(dsccmd.Fields("yearfrom").Value, "dd/MM/yyyy")
        cmyprefdate2 = Format(dsccmd.Fields("yearto").Value, "dd/MM/yyyy")
        If VB.IsNothing(dsccmd) = False Then
            If dsccmd.State = 1 Then dsccmd.Close()
            dsccmd = Nothing
        End If
        cfield = "ORGANISATION INFO,FROM YEAR,TO YEAR,FYEAR,CONSTR"
        cwidth = "3000,1500,1500,1,1"
        cformat = "1,1,1,1,1"
        cquery = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"
        creportname = "Select Organisation Report"
        ' Shows the organisation list from temp333. Column 6 of each row holds a connection string
        ' and columns 3 and 4 hold its year from and to, as read below.
        Sk_LoadCusparty(cquery, 0, cfield, cwidth, cformat, 1, mycon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, creportname, "", "", False)
        Dim cname As Object
        ' A rejected dialog, or one holding only its header row, ends the function after the
        ' connections opened so far are closed.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_CloseMultiYearConns(mycon, myconnectorary)
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_CloseMultiYearConns(mycon, myconnectorary)
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows > 1 Then
            If VB.IsDBNull(myconnectorary) = False And VB.IsNothing(myconnectorary) = False Then
                For counter = LBound(myconnectorary) To UBound(myconnectorary)
                    myconnectorary(counter).Close()
                Next
            End If

            ' The first pass counts the ticked rows so the arrays can be sized once. ReDim to
            ' myitemcount gives myitemcount + 1 slots and leaves slot 0 for the current company,
            ' so two ticked rows give slots 0, 1 and 2.
            For counter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 1)) > 0 Then
                    myitemcount = myitemcount + 1
                End If
            Next

            ReDim myconnectorary(myitemcount)
            ReDim cdtary(myitemcount)
            ReDim cdtary1(myitemcount)
            myconnectorary(0) = New Connection
            myconnectorary(0).Open(constring)
            cdtary(0) = cmyprefdate1
            cdtary1(0) = cmyprefdate2
            Dim myitemcount1 As Integer
            myitemcount1 = 1

            ' The second pass fills slots 1 onward in grid order, so cdtary(k) and cdtary1(k)
            ' describe the database opened in myconnectorary(k).
            For counter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 1)) > 0 Then
                    cname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 6)
                    myconnectorary(myitemcount1) = New Connection
                    myconnectorary(myitemcount1).Open(cname)
                    cdtary(myitemcount1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 3)
                    cdtary1(myitemcount1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 4)

                    myitemcount1 = myitemcount1 + 1
                End If
            Next
        Else
            ' When the grid has no rows at all, only the current company is reported.
            ReDim cdtary(0)
            ReDim cdtary1(0)
            ReDim myconnectorary(0)
            myconnectorary(0) = New Connection
            myconnectorary(0).Open(constring)
            cdtary(0) = cmyprefdate1
            cdtary1(0) = cmyprefdate2
        End If


        cmyprefdate1 = ""
        cmyprefdate2 = ""

        ' cdt1 and cdt2 are class-level, and they are what the date dialog and the rest of the
        ' method read.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim dscprefdate As Recordset
            dscprefdate = New Recordset
            Dim cpfrdt As String
            cpfrdt = "SELECT yearfrom, yearto,prefix From company"
            dscprefdate.Open(cpfrdt, mycon, CursorTypeEnum.adOpenStatic)
            ' A date equal to "12:00:00 AM" has no day part and is treated as unset, in which case
            ' the company's financial year becomes the default range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = dscprefdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = dscprefdate.Fields("yearto").Value
                cdt1.AddDays(+1)
                Dim cyearto As Date
                cyearto = dscprefdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            dscprefdate.Close()

            ' A return value of 5 from the date dialog is treated as a cancel. When
            ' UseReportDateUniv is True, the dialog only appears if either date is unset.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                SK_CloseMultiYearConns(mycon, myconnectorary)
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    SK_CloseMultiYearConns(mycon, myconnectorary)
                    Exit Function
                End If
            End If
        End If
        ' These copies use month-first order, unlike the day-first strsdate1 and strsdate2 built
        ' later, and both forms are passed on.
        cmyprefdate1 = Format(cdt1, "MM/dd/yyyy")
        cmyprefdate2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        cquery = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        cfield = "SELECT"
        cwidth = "3000"
        cformat = "1"
        Dim cqn As String
        cqn = "Select Statename From State Order By Statename"
        Dim cfield1 As String
        cfield1 = "SELECT STATE"
        Dim cwidth1 As String
        cwidth1 = "3500"
        Dim cformat1 As String
        cformat1 = "1"
        creportname = ""

        creportname = "Select Invoice Type State Area Wise"

        ' The second dialog lists the two invoice types in its first grid and the states in
        ' MSHFlexGrid2, with an Area Wise check box.
        Sk_LoadCusparty(cquery, 1, cfield, cwidth, cformat, 1, mycon, 0, "", "Area Wise", cqn, 0, cfield1, cwidth1, cformat1, 1, mycon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, creportname, "", "", False)

        Dim i1 As Integer
        Dim cstate As String
        Dim myitemcount2 As Integer
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_CloseMultiYearConns(mycon, myconnectorary)
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_CloseMultiYearConns(mycon, myconnectorary)
            Exit Function
        End If
        Dim cbyarea As Integer
        If SK_FrmCusparty.Check1.Checked = True Then
            cbyarea = 1
        Else
            cbyarea = 0
        End If
        ' Encodes the ticked invoice types: only the first row gives 1, only the second gives 2,
        ' and both give 3. Neither ticked also gives 3, so an empty choice means all types. Rows 1
        ' and 2 are read directly, so the type grid must contain both rows.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                myitemcount2 = 3
            Else
                myitemcount2 = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                myitemcount2 = 2
            Else
                myitemcount2 = 3
            End If
        End If
        i1 = 0
        ' In area mode the state choice is dropped and a fresh dialog lists areas; rejecting it or
        ' leaving it empty ends the function like the earlier dialogs.
        If cbyarea = 1 Then
            cqn = "Select areaname From area Order By areaname"
            cfield1 = "Area Name "
            cwidth1 = "3500"
            cformat1 = "1"

            creportname = "Select Area Wise Report"
            SK_FrmCusparty.Close()

            Sk_LoadCusparty(cqn, 0, cfield1, cwidth1, cformat1, 1, mycon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, creportname, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_CloseMultiYearConns(mycon, myconnectorary)
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_CloseMultiYearConns(mycon, myconnectorary)
                Exit Function
            End If

            ' Builds cstate from column 2 of the ticked rows as single-quoted names joined by
            ' commas, so ticking North and South gives 'North','South'. If nothing is ticked,
            ' cstate stays empty.
            For counter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 1) = 1 Then
                    If cstate = "" Then
                        cstate = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 2) & "'"
                    Else
                        cstate = cstate & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 2) & "'"
                    End If

                End If
            Next

        Else

            ' In state mode the names come from the state grid of the second dialog, using the
            ' same quoting and joining.
            For counter = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(counter, 1) = 1 Then
                    If cstate = "" Then
                        cstate = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(counter, 2) & "'"
                    Else
                        cstate = cstate & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(counter, 2) & "'"
                    End If

                End If
            Next

        End If
        SK_FrmCusparty.Close()
        Dim cttlname, cttlname1 As String
        If cbyarea = 1 Then
            cttlname1 = "|| Area Wise Multi-Year Sale Vs Collection ||"
            ' Titles show month names only, upper-cased, for example APRIL To MARCH.
            cttlname = "Area Wise Multi-Year Sale Vs Collection Report From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
        Else
            cttlname1 = "|| State Wise Multi-Year Sale Vs Collection ||"
            cttlname = "State Wise Multi-Year Sale Vs Collection Report From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
        End If

        Dim strsdate1 As String
        Dim strsdate2 As String
        strsdate1 = Format(cdt1, "dd/MM/yyyy")
        strsdate2 = Format(cdt2, "dd/MM/yyyy")

        cmyform = Nothing
        ' Only the main connection is closed here. The year connections in myconnectorary stay
        ' open because they are passed to the report routine and stored in the display record.
        If mycon.State = 1 Then
            mycon.Close()

        End If

        ' Pushes a new stack entry. Columns 0 to 16 keep the label and every argument given to the
        ' report routine in the same order, with the numeric values stored as strings.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MULTIYEAR SALE COLL CREDIT[STATE/PARTY WISE]|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = cmyprefdate1
        DispRecord(DispStack, 6) = cmyprefdate2
        DispRecord(DispStack, 7) = myconnectorary
        DispRecord(DispStack, 8) = cdtary
        DispRecord(DispStack, 9) = cdtary1
        DispRecord(DispStack, 10) = CStr(cbyarea)
        DispRecord(DispStack, 11) = cttlname1
        DispRecord(DispStack, 12) = cttlname
        DispRecord(DispStack, 13) = strsdate1
        DispRecord(DispStack, 14) = strsdate2
        DispRecord(DispStack, 15) = cstate
        DispRecord(DispStack, 16) = CStr(myitemcount2)

        SK_MultiYearSaleStateMonthly_090210(myform, constring, cdt1, cdt2, cmyprefdate1, cmyprefdate2, myconnectorary, cdtary, cdtary1, cbyarea, cttlname1, cttlname, strsdate1, strsdate2, cstate, myitemcount2, LoginOperator)

        ' DispStack is passed ByVal, so the caller learns the new stack depth only from key "1" of
        ' this collection; key "2" carries the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11


    End Function

End Class
