' Runs a chain of selection dialogs for a multi-year collection comparison, then passes the
' gathered choices to SK_MultipleYearCollectionHqr_090210. It first lists the organisations
' available through preMultiYear and temp333, and opens one connection per ticked row. Index 0 of
' MyConA, RepDate1 and RepDate2 always holds the current company and its own year range. It then
' settles the report dates and asks for HQtrs, grouping and breakup options, and optionally for
' areas and salespersons. Each dialog that is rejected or left empty closes the connections
' through SK_CloseMultiYearConns and ends the function; a full run pushes its parameters onto
' DispRecord and returns them in retval11.
Partial Public Class EvneVex
    Function SK_MultipleYearCollectionHqr_090210_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
                                            ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, _
                                            ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")
        ' Any failing statement is skipped and execution continues, so a connection that will not
        ' open leaves its array slot unopened and the dialogs carry on.
        On Error Resume Next
        Dim RptTitle As String
        Dim GrpHqr As Integer, DL1 As Integer, DL2 As Integer
        Dim GrpArea As Integer, GrpRep As Integer
        Dim QueStr As String, QueStr1 As String, QueStr2 As String
        Dim MyConA() As ADODB.Connection, RepDate1() As Date, RepDate2() As Date
        Dim NMyCon As Integer, k As Integer, Coyear1 As String, Coyear2 As String, MyRs As ADODB.Recordset, cdf1 As String, cdf2 As String
        'cdf1 = date1,cdf2=date2
        Dim ColHdrValueStr As String, ColMaskStr As String, ColAlignValueStr As String, SubTitleStr As String
        Dim xColText1 As String, xColText2 As String, xColText3 As String
        Dim ColHdrValueStr1 As String, xColText11 As String, xColText22 As String, xColText33 As String
        Dim cafrom As Date
        Dim RepDistContCode As String, RepAreaCont As String, RepSmanCont As String
        Dim RptTitleMain As String, RptTitleSub As String
        Dim mno As Object, Row As Object

        Dim clsobje As New clsPmsErrorLog
        Dim mcon As New ADODB.Connection
        ' mcon serves the company lookups and every selection list, and is closed just before the
        ' report call; the per-year connections in MyConA are separate and stay open.
        mcon.Open(constring)

        ' The target grid and captions are cleared first, so a rejected dialog leaves the form
        ' empty rather than showing an earlier report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim MyCompanyRs As New ADODB.Recordset
        Dim frmobj As Object

        frmobj = myform

        ' preMultiYear gets the same connection string and optional arguments, and it runs before
        ' the organisation list that reads temp333.
        Call preMultiYear(constring, D_pwd, WArea1)

        MyCompanyRs = Nothing
        MyCompanyRs = New ADODB.Recordset
        MyCompanyRs.Open("Select * From Company", mcon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Both bounds are kept as dd/MM/yyyy strings and turned back into dates with CDate when
        ' they fill slot 0.
        Coyear1 = Format(MyCompanyRs.Fields("yearfrom").Value, "dd/MM/yyyy")

        Coyear2 = Format(MyCompanyRs.Fields("yearto").Value, "dd/MM/yyyy")

        If Not IsNothing(MyCompanyRs) Then
            If MyCompanyRs.State = ADODB.ObjectStateEnum.adStateOpen Then
                MyCompanyRs.Close()
            End If
            MyCompanyRs = Nothing
        End If

        ' The last two columns get width 1. After the dialog, column 1 is read as the tick,
        ' columns 3 and 4 as the year dates, and column 6 as the connection string for that year.
        ColHdrValueStr = "ORGANISATION INFO,FROM YEAR,TO YEAR,FYEAR,CONSTR"
        ColAlignValueStr = "3000,1500,1500,1,1"
        ColMaskStr = "1,1,1,1,1"
        QueStr = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"
        RptTitle = "Select Organisation Report"

        ' Sk_LoadCusparty shows SK_FrmCusparty. Every later decision is read from that form's
        ' cbCheckReject box and its grids once the call returns.
        Call Sk_LoadCusparty(QueStr, CLng(0), ColHdrValueStr, ColAlignValueStr, _
            ColMaskStr, CLng(1), mcon, CLng(0), "", "", "", CLng(0), "", "", "", CLng(0), Nothing, "", CLng(0), _
            "", "", "", CLng(0), Nothing, "", CLng(0), "", "", "", CLng(0), Nothing, "", _
            CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), False, RptTitle, "", "", False)
        ' A rejected dialog ends the whole function after the connections are closed, so nothing
        ' is pushed onto DispRecord.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Call SK_CloseMultiYearConns(mcon, MyConA)
            Exit Function
        Else
            ' A single row is only the header, so no organisation was listed and there is nothing
            ' to compare.
            If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                Call SK_CloseMultiYearConns(mcon, MyConA)
                Exit Function
            ElseIf SK_FrmCusparty.MSHFlexGrid1.rows > 1 Then
                If Not (IsDBNull(MyConA)) And Not (IsNothing(MyConA)) Then
                    For Row = LBound(MyConA) To UBound(MyConA)
                        MyConA(Row).Close()
                    Next Row
                End If

                ' The first pass only counts ticked rows, using Val greater than zero, so the
                ' arrays can be sized before any connection opens.
                For Row = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 1)) > 0 Then
                        NMyCon = NMyCon + 1
                    End If
                Next Row

                ' ReDim gives NMyCon + 1 slots, with slot 0 for the current company. For example,
                ' two ticked rows give indexes 0 to 2.
                ReDim MyConA(NMyCon), RepDate1(NMyCon), RepDate2(NMyCon)
                MyConA(0) = New ADODB.Connection
                MyConA(0).Open(constring)
                RepDate1(0) = CDate(Coyear1)
                RepDate2(0) = CDate(Coyear2)

                k = 1
                ' The second pass walks the rows in the same order and applies the same test, so k
                ' runs from 1 up to NMyCon with no gaps.
                For Row = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 1)) > 0 Then
                        mno = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 6)
                        MyConA(k) = New ADODB.Connection
                        MyConA(k).Open(mno)
                        RepDate1(k) = CDate(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 3))
                        RepDate2(k) = CDate(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 4))
                        k = k + 1
                    End If
                Next Row
            Else
                ' This branch is reached only when the grid has no rows at all; the comparison
                ' then covers only the current company's own year.
                ReDim RepDate1(0), RepDate2(0), MyConA(0)
                MyConA(0) = New ADODB.Connection
                MyConA(0).Open(constring)
                RepDate1(0) = CDate(Coyear1)
                RepDate2(0) = CDate(Coyear2)
            End If
            ' cdt1 and cdt2 are not declared in this function. They are seeded from the arguments
            ' before the date dialogs may change them.
            cdt1 = cddt1
            cdt2 = cddt2

            If UseReportDateUniv = False Then
                MyRs = New ADODB.Recordset
                QueStr1 = "SELECT yearfrom, yearto,prefix From company"

                MyRs.Open(QueStr1, mcon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' A value equal to "12:00:00 AM" is the default Date with no day set. In that case
                ' both dates fall back to the company's yearfrom and yearto.
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or _
                    IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                    cdt1 = MyRs.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = MyRs.Fields("yearto").Value
                    cdt1.AddDays(1)
                    cafrom = MyRs.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                MyRs.Close()
                ' Here the date dialog is always shown. A return value of 5 closes the connections
                ' and ends the function.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Call SK_CloseMultiYearConns(mcon, MyConA)
                    Exit Function
                End If

            Else
                ' When UseReportDateUniv is set, the dialog appears only if a supplied date is
                ' missing or has no day set.
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or _
                    IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then
                        Call SK_CloseMultiYearConns(mcon, MyConA)
                        Exit Function
                    End If
                End If
            End If

            ' cdf1 and cdf2 carry the dates in MM/dd/yyyy form for the report, next to cdt1 and
            ' cdt2, which are stored with CStr.
            cdf1 = CStr(Format(cdt1, "MM/dd/yyyy"))
            cdf2 = Format(cdt2, "MM/dd/yyyy")

            cddt1 = cdt1
            cddt2 = cdt2

            ' The HQtr dialog carries two extra option grids. SubTitleStr fills rows 1 to 3 of
            ' MSHFlexGrid2 with the HQtr, area and salesperson grouping choices. ColHdrValueStr1
            ' fills rows 1 and 2 of MSHFlexGrid3 with the monthly breakup and HQtr-summary
            ' options.
            QueStr = "Select Districtname From District Order By Districtname"
            ColHdrValueStr = "HQtr"
            ColAlignValueStr = "3500"
            ColMaskStr = "1"
            SubTitleStr = "|SL|GROUP BY HQtr,GROUP BY AREA,GROUP BY SALESPERSON"

            xColText1 = "SELECT"
            xColText2 = "3500"
            xColText3 = "1"

            ColHdrValueStr1 = "MONTHLY BREAK UP,|SL|ONLY HQtr SUMMARY"
            xColText11 = "SELECT"
            xColText22 = "3000"
            xColText33 = "1"

            RptTitle = "Select HQtr Group Wise Report"

            Call Sk_LoadCusparty(QueStr, CLng(0), ColHdrValueStr, ColAlignValueStr, _
                ColMaskStr, CLng(1), mcon, CLng(0), "", "", SubTitleStr, _
                CLng(1), xColText1, xColText2, xColText3, CLng(2), _
                Nothing, ColHdrValueStr1, CLng(1), xColText11, xColText22, xColText33, CLng(2), _
                Nothing, "", CLng(0), "", "", "", CLng(0), Nothing, _
                "", CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), False, RptTitle, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Call SK_CloseMultiYearConns(mcon, MyConA)
                Exit Function
            Else
                ' The header-only check applies to the HQtr list; the option grids are read only
                ' after this point.
                If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                    Call SK_CloseMultiYearConns(mcon, MyConA)
                    Exit Function
                End If
                ' Each option becomes 1 only when column 1 of its row equals 1; any other value
                ' gives 0.
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                    GrpHqr = 1
                Else
                    GrpHqr = 0

                End If
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    GrpArea = 1

                Else
                    GrpArea = 0

                End If
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                    GrpRep = 1
                Else
                    GrpRep = 0

                End If

                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                    DL1 = 1
                Else
                    DL1 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                    DL2 = 1
                Else
                    DL2 = 0
                End If

                ' Ticked HQtr names are joined into a quoted, comma-separated list with embedded
                ' quotes doubled. For example, North and O'Hara become 'North','O''Hara'.
                For Row = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 1) = 1 Then
                        If RepDistContCode = "" Then
                            RepDistContCode = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 2), "'", "''") & "'"
                        Else
                            RepDistContCode = RepDistContCode & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 2), "'", "''") & "'"
                        End If
                    End If
                Next Row

                ' The form is closed before the next Sk_LoadCusparty call reuses it.
                SK_FrmCusparty.Close()

                ' The area dialog appears only when area grouping was ticked; otherwise
                ' RepAreaCont stays an empty string. Its reject and empty-list rules match the
                ' HQtr dialog.
                If Val(GrpArea) = 1 Then
                    QueStr2 = "Select distinct area.areaname from area order by areaname"
                    xColText1 = "AREA NAME : "
                    xColText2 = "3500"
                    xColText3 = "1"
                    RptTitle = "Select Area Wise Report"
                    Call Sk_LoadCusparty(QueStr2, CLng(0), xColText1, xColText2, _
                        xColText3, CLng(1), mcon, CLng(0), "", "", "", _
                        CLng(0), "", "", "", CLng(0), Nothing, _
                        "", CLng(0), "", "", "", CLng(0), Nothing, _
                        "", CLng(0), "", "", "", CLng(0), Nothing, _
                        "", CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), False, RptTitle, "", "", False)
                    If SK_FrmCusparty.cbCheckReject.Checked = True Then
                        Call SK_CloseMultiYearConns(mcon, MyConA)
                        Exit Function
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                            Call SK_CloseMultiYearConns(mcon, MyConA)
                            Exit Function
                        End If
                        For Row = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 1) = 1 Then
                                If RepAreaCont = "" Then
                                    RepAreaCont = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 2), "'", "''") & "'"
                                Else
                                    RepAreaCont = RepAreaCont & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 2), "'", "''") & "'"
                                End If
                            End If
                        Next Row

                    End If
                End If
                SK_FrmCusparty.Close()

                ' Salespersons are the distinct party names whose accounttype is 30, and they are
                ' collected into RepSmanCont in the same quoted form.
                If Val(GrpRep) = 1 Then

                    QueStr2 = "Select distinct party.pname from party where party.accounttype=30 order by pname"
                    xColText1 = "SALESPERSON : "
                    xColText2 = "3500"
                    xColText3 = "1"
                    RptTitle = "Select SalesPerson Wise Report"
                    Call Sk_LoadCusparty(QueStr2, CLng(0), xColText1, xColText2, _
                        xColText3, CLng(1), mcon, CLng(0), "", "", "", _
                        CLng(0), "", "", "", CLng(0), Nothing, _
                        "", CLng(0), "", "", "", CLng(0), Nothing, _
                        "", CLng(0), "", "", "", CLng(0), Nothing, _
                        "", CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), False, RptTitle, "", "", False)
                    If SK_FrmCusparty.cbCheckReject.Checked = True Then
                        Call SK_CloseMultiYearConns(mcon, MyConA)
                        Exit Function
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                            Call SK_CloseMultiYearConns(mcon, MyConA)
                            Exit Function
                        End If
                        For Row = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 1) = 1 Then
                                If RepSmanCont = "" Then
                                    RepSmanCont = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 2), "'", "''") & "'"
                                Else
                                    RepSmanCont = RepSmanCont & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Row, 2), "'", "''") & "'"
                                End If
                            End If
                        Next

                    End If
                End If
                SK_FrmCusparty.Close()

                ' The titles follow the order HQtr, then Area, then Salesman. If no grouping was
                ' ticked, both title strings stay empty.
                If Val(GrpHqr) = 1 Then

                    RptTitleMain = "|| HQtr Wise Multi-Year Collection Comparison ||"
                    RptTitleSub = "HQtr Wise Multi-Year Collection Comparison From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))

                ElseIf Val(GrpArea) = 1 Then
                    RptTitleMain = "|| Area Wise Multi-Year Collection Comparison ||"
                    RptTitleSub = "Area  Wise Multi-Year Collection Comparison From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))


                ElseIf Val(GrpRep) = 1 Then
                    RptTitleMain = "|| Salesman Wise Multi-Year Collection Comparison ||"
                    RptTitleSub = "Salesman Wise Multi-Year Collection Comparison From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))

                End If

                frmobj = Nothing
                ' A State of 1 means the connection is open. Only mcon is closed here; the
                ' connections in MyConA go on to the report.
                If mcon.State = 1 Then
                    mcon.Close()
                End If

                ' A new DispStack slot is used. Column 0 holds a label string, and columns 1 to 19
                ' hold the report arguments in call order. DispRecord must already have room for
                ' this row and for 20 columns.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "MULTIYEAR-COLLECTION [HQtr/PARTY WISE]|PMS|" & 3
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(cdt1)
                DispRecord(DispStack, 4) = CStr(cdt2)
                DispRecord(DispStack, 5) = cdf1
                DispRecord(DispStack, 6) = cdf2
                DispRecord(DispStack, 7) = RepAreaCont
                DispRecord(DispStack, 8) = RepSmanCont
                ' The connection and date arrays are stored as they are, so the entry refers to
                ' the same open connections the report receives.
                DispRecord(DispStack, 9) = MyConA
                DispRecord(DispStack, 10) = RepDate1
                DispRecord(DispStack, 11) = RepDate2
                DispRecord(DispStack, 12) = CStr(GrpHqr)
                DispRecord(DispStack, 13) = CStr(DL1)
                DispRecord(DispStack, 14) = CStr(DL2)
                DispRecord(DispStack, 15) = CStr(GrpArea)

                DispRecord(DispStack, 16) = CStr(GrpRep)
                DispRecord(DispStack, 17) = RptTitleMain
                DispRecord(DispStack, 18) = RptTitleSub

                DispRecord(DispStack, 19) = RepDistContCode

                ' The report gets the open per-year connections with their matching RepDate1 and
                ' RepDate2 ranges, the quoted selection lists and the option flags as integers.
                Call SK_MultipleYearCollectionHqr_090210(myform, constring, _
                   cdt1, cdt2, cdf1, cdf2, _
                     RepAreaCont, RepSmanCont, MyConA, RepDate1, RepDate2, GrpHqr, _
                     DL1, DL2, GrpArea, GrpRep, RptTitleMain, RptTitleSub, RepDistContCode, LoginOperator)
                ' Only this path fills retval11, under keys "1" for the stack depth and "2" for
                ' the record array. Every earlier exit returns the function's default value.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                Return retval11

            End If
        End If

    End Function

End Class
