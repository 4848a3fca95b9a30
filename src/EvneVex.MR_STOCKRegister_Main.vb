' Builds the selection chain for the stock register report and then runs it. It settles the date
' range from the passed dates, the company year or a date dialog. Through the shared picker form
' SK_FrmCusparty it collects groups, then warehouses, then products. Each pick narrows the next
' query, and an empty tick set means every listed row. The chosen values are pushed onto the
' caller's DispStack/DispRecord history, passed to MR_STOCKRegister, and the updated stack is
' returned in retval11. The picker's Check1 box and the tick on the first row of its second grid
' become flags for the report.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports EvneVex.SK_ModCusparty
Imports EvneVex.Module1


Partial Public Class EvneVex

    ''' <summary>
    ''' Returns retval11 only on the full path. Any exit before it, including a reject on the first
    ''' picker, ends without a return value.
    ''' </summary>
    Function MR_STOCKRegister_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error continues at the next statement, so a failed query or a missing grid
        ' cell does not stop the chain.
        On Error Resume Next
        Dim Godown As Object
        Dim SUNION As String, SUNION1 As String
        Dim SX1 As String, SX2 As String, SX3 As String
        Dim SX_Godown As Object, SX_Group As Object, SX_Flags As Object
        Dim SubTitle As String
        Dim ErrLog As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        con.Open(constring)
        Dim RS As New ADODB.Recordset
        Dim GODOWN_TRANS_STR As Object
        Dim GODOWN_NOTTRANS_STR As String
        Dim GP_TRANS_STR As String
        Dim GP_NOT_TRANS_STR As Object
        Dim das As Object
        Dim i As Integer
        Dim k As Integer, j As Integer

        Dim TotStr_Godown As Object
        Dim dts As String, dtc As String
        Dim TotGodown As Object

        'Variables used to hold parameters to optional param in function 
        Dim GODOWN_NOTTRANS_1 As Integer

        ' Clears the host form's grid, label and caption so an earlier report is not left on
        ' screen while the pickers are open.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""

        myform.Text = ""
        cdt1 = cddt1                                                    ' to retain parent form value in new instance of child form
        cdt2 = cddt2

        ' When UseReportDateUniv is False, the date dialog is always shown and defaults to the
        ' company year. Otherwise it appears only when no usable dates were passed in.
        If UseReportDateUniv = False Then
            Dim rs1 As New ADODB.Recordset
            Dim sqlstr As String
            Dim cdt As Date

            sqlstr = "SELECT yearfrom, yearto,prefix From company"

            rs1.Open(sqlstr, con, ADODB.CursorTypeEnum.adOpenStatic)

            ' Comparing with CDate("12:00:00 AM") matches an unset Date, whose value is 1/1/0001
            ' at midnight. Either bound being unset makes the company year the default range.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                cdt = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()

            ' A dialog result of 5 closes the connection and ends without running the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                con.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    con.Close()
                    Exit Function
                Else
                End If

            End If
        End If

        ' MM/dd/yyyy text forms of the range are handed on to the report and stored in the history
        ' record, while cdt1/cdt2 keep the Date values.
        dts = Format(cdt1, "MM/dd/yyyy")
        dtc = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        RS = Nothing
        RS = New ADODB.Recordset
        ' Only the warehouse count is kept. A count above zero makes the picker show a second grid
        ' of warehouses beside the groups.
        RS.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", con, CursorTypeEnum.adOpenStatic)
        If RS.RecordCount > 0 Then
            Godown = 0

            Godown = RS.RecordCount
        Else
            Godown = 0
        End If
        If RS.State = 1 Then RS.Close()


        ' The query and the three comma-separated lists after it are passed together to
        ' Sk_LoadCusparty, with two list entries for the two query columns.
        SUNION = "Select distinct [group].groupname, [Group].gno from Product left join [group] On product.groupname=[group].groupname  order by [group].groupname"
        SX1 = "Group, No."
        SX2 = "3000, 800"
        SX3 = "1, 1"

        SUNION1 = "Select  GodownName, GodownNo from Godown ORDER BY GodownName "
        SX_Godown = "Godown, No"
        SX_Group = "3000, 800"
        SX_Flags = "1, 1"
        SubTitle = "Select Group "
        SK_FrmCusparty.Text1.MaxLength = 5

        If (Val(Godown)) > 0 Then

            ' The warehouse query and its lists go in the second-list slots. The else branch
            ' passes empty strings there, so only the group grid is filled.
            Sk_LoadCusparty(SUNION, 0, SX1, SX2, SX3, 1, con, 0, "", "", SUNION1, 0, SX_Godown, SX_Group, SX_Flags, 1, con, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        Else
            Sk_LoadCusparty(SUNION, 0, SX1, SX2, SX3, 1, con, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        End If

        ' A checked reject box means the user backed out. The connection is closed and nothing
        ' after the Else runs.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            con.Close()
        Else

            ' One row is only the header, so there is nothing to pick from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                con.Close()
                Exit Function
            End If

            das = ""
            j = 0
            ' Column 1 holds the tick (1 = chosen). Column 2 is the group name and column 3 its
            ' number. For ticked groups "Tea" (3) and "Men's Wear" (7), das becomes "3, 7" and
            ' GODOWN_TRANS_STR becomes 'Tea','Men''s Wear', ready for the IN list below.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1)) = 1 Then
                    If das = "" Then
                        das = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        das = das & ", " & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    End If

                    If GODOWN_TRANS_STR = "" Then
                        GODOWN_TRANS_STR = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        GODOWN_TRANS_STR = GODOWN_TRANS_STR & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If

                    k = k + 1
                    j = j + 1
                End If

            Next

            ' j counts ticked rows. When none are ticked, every listed group is taken, joined with
            ' "," without the space used above.
            If j = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If das = "" Then
                        das = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        das = das & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If

                    If GODOWN_TRANS_STR = "" Then
                        GODOWN_TRANS_STR = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        GODOWN_TRANS_STR = GODOWN_TRANS_STR & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If

                    k = k + 1
                Next
            End If

            ' Same rule for warehouses: ticked rows, or every row when none are ticked. These
            ' names are quoted with embedded quotes doubled.
            If (Val(Godown)) > 0 Then
                ' TotStr_Godown collects column 3, the warehouse numbers, unquoted. TotGodown
                ' collects column 2, the names, as a quoted SQL list.
                TotStr_Godown = ""
                TotGodown = ""

                j = 0
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1)) = 1 Then
                        If TotStr_Godown = "" Then
                            TotStr_Godown = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                        Else
                            TotStr_Godown = TotStr_Godown & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                        End If

                        If TotGodown = "" Then
                            TotGodown = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            TotGodown = TotGodown & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        End If

                        k = k + 1
                        j = j + 1
                    End If

                Next

                If j = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                        If TotStr_Godown = "" Then
                            TotStr_Godown = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                        Else
                            TotStr_Godown = TotStr_Godown & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                        End If

                        If TotGodown = "" Then
                            TotGodown = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            TotGodown = TotGodown & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        End If

                        k = k + 1
                    Next
                End If
            End If

            ' The picker must be closed before it is loaded again for products, because both steps
            ' use the same form and grids.
            SK_FrmCusparty.Close()

            ' Reached only when the group grid yielded no row values, so the product query would
            ' get an empty IN list.
            If das = "" Then
                MsgBox("No Group Found!!, Exiting")
                con.Close()
                Exit Function
            End If

            ' The product list is limited to the chosen groups. The grid then shows name, group,
            ' pno1 and noofcase in columns 2 to 5.
            SUNION = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" & GODOWN_TRANS_STR & ")  order by product.pname "
            SX1 = "Product,Group,Pno,case"
            SX2 = "3000,2000,800,800"
            SX3 = "1,1,1,1"

            SUNION1 = "|SL|Transacted,All"
            SX_Godown = "Select"

            SX_Group = "2500"
            SX_Flags = "1"
            SubTitle = "Select Product "
            SK_FrmCusparty.Text1.MaxLength = 5

            ' This second-list slot receives the literal option string in SUNION1 and the
            ' single-column lists after it, not a query.
            Sk_LoadCusparty(SUNION, 0, SX1, SX2, SX3, 1, con, 0, "", "Show Qty In Upper Limit", SUNION1, 1, SX_Godown, SX_Group, SX_Flags, 2, con, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                con.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                con.Close()
                Exit Function
            End If

            GP_TRANS_STR = ""
            GP_NOT_TRANS_STR = ""
            j = 0

            ' Ticked products split into three parallel lists. Column 4 (pno1) goes into
            ' GP_TRANS_STR and column 5 (noofcase) into GP_NOT_TRANS_STR, both unquoted. Column 2
            ' (the product name) goes into GODOWN_NOTTRANS_STR, wrapped in single quotes as-is.
            ' Two ticked rows give e.g. "12,15", "6,1" and 'Soap','Oil'.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1)) = 1 Then
                    If GP_TRANS_STR = "" Then
                        GP_TRANS_STR = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 4)
                    Else
                        GP_TRANS_STR = GP_TRANS_STR & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 4)
                    End If
                    If GP_NOT_TRANS_STR = "" Then
                        GP_NOT_TRANS_STR = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 5)
                    Else
                        GP_NOT_TRANS_STR = GP_NOT_TRANS_STR & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 5)
                    End If

                    If GODOWN_NOTTRANS_STR = "" Then
                        GODOWN_NOTTRANS_STR = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        GODOWN_NOTTRANS_STR = GODOWN_NOTTRANS_STR & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    End If

                    k = k + 1
                    j = j + 1
                End If
            Next
            ' Same fallback as for groups: with no ticks, every listed product goes into all three
            ' lists.
            If j = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If GP_TRANS_STR = "" Then
                        GP_TRANS_STR = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 4)
                    Else
                        GP_TRANS_STR = GP_TRANS_STR & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 4)
                    End If

                    If GP_NOT_TRANS_STR = "" Then
                        GP_NOT_TRANS_STR = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 5)
                    Else
                        GP_NOT_TRANS_STR = GP_NOT_TRANS_STR & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 5)
                    End If
                    If GODOWN_NOTTRANS_STR = "" Then
                        GODOWN_NOTTRANS_STR = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        GODOWN_NOTTRANS_STR = GODOWN_NOTTRANS_STR & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    End If

                    k = k + 1
                Next
            End If

            ' GP_TRANS_STR is empty only when the product grid supplied no pno1 values, so there
            ' is nothing to report.
            If GP_TRANS_STR = "" Then
                MsgBox("No Transaction Found!!, Exiting")
                con.Close()
                Exit Function
            End If

            ' The tick on the first row of the picker's second grid becomes the 1/0 flag
            ' GODOWN_NOTTRANS_1.
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                GODOWN_NOTTRANS_1 = 1
            Else
                GODOWN_NOTTRANS_1 = 0
            End If
            ' The Check1 state is read before the picker is closed, since the values are not
            ' available from the form afterwards.
            Dim showUp_Checkbox As Boolean
            showUp_Checkbox = False
            If SK_FrmCusparty.Check1.Checked = True Then
                showUp_Checkbox = True
            Else
                showUp_Checkbox = False
            End If
            SK_FrmCusparty.Close()

            ' Parameters used in the report

            DispStack = DispStack + 1                                   ' Increment the value by one
            ' Slot 0 carries the report title and tags joined by "|". Slots 1 to 13 hold the
            ' MR_STOCKRegister arguments in call order. The history entry can therefore rerun the
            ' same report without the pickers.
            DispRecord(DispStack, 0) = "Stock Register" & "|" & "PMS" & "|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = dts
            DispRecord(DispStack, 4) = dtc
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = GP_TRANS_STR
            DispRecord(DispStack, 8) = GODOWN_NOTTRANS_STR
            DispRecord(DispStack, 9) = CStr(GODOWN_NOTTRANS_1)
            DispRecord(DispStack, 10) = showUp_Checkbox
            DispRecord(DispStack, 11) = CStr(GP_NOT_TRANS_STR)
            DispRecord(DispStack, 12) = CStr(TotStr_Godown)
            DispRecord(DispStack, 13) = CStr(TotGodown)

            ' The report itself fills myform from these lists. The chosen groups and warehouses
            ' reach it only through the product lists and the TotStr_Godown/TotGodown pair.
            MR_STOCKRegister(myform, constring, dts, dtc, cdt1, cdt2, GP_TRANS_STR, GODOWN_NOTTRANS_STR, GODOWN_NOTTRANS_1, showUp_Checkbox, GP_NOT_TRANS_STR, TotStr_Godown, TotGodown, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' DispStack and DispRecord were received ByVal, so the incremented count and the
            ' updated array reach the caller only through this returned collection.
            retval11.Clear()                                             'Return Values 
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            con.Close()

            Return retval11

        End If

    End Function

End Class
