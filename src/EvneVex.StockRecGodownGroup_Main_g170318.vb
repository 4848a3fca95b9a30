' Gathers the settings for a group-wise sales and stock summary by godown, then passes them to
' StockRecGodownGroup_g170318, which builds the report. It settles the date range from the company
' year or a date dialog, then uses the shared SK_FrmCusparty picker twice: first for one godown,
' then for the rate options, an amount option and the groups. The ticked groups are written into
' the temp table, the form captions are set and the connection is closed before the report routine
' is called. Each picker step ends the method if the dialog is rejected or its grid reports -1
' rows.
Partial Public Class EvneVex
    Public Sub StockRecGodownGroup_Main_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' Because errors are resumed, a failed query or grid read does not stop the method; only
        ' the explicit checks below (IsDate, the reject box, Rows = -1, no groups) end it early.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim fromdate1, query As Object
        Dim todate1 As Object
        Dim retryset As Object
        Dim dcsno As Object
        Dim PgName As Object
        Dim pgwidth As Object
        Dim PgColList As Object
        Dim PgColWidthList As Object
        Dim PgColAllignTopBottom As Object
        Dim PgColAllignLeftRight As Object
        Dim PgResSize As Object
        Dim FormCapIndex As Object
        Dim FormColNameIndex As Object

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        Dim rss As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        cdt1 = cddt1
        cdt2 = cddt2

        ' In this branch a missing date, meaning one that is not a date or is the bare midnight
        ' default "12:00:00 AM", falls back to the company's yearfrom/yearto.
        If UseReportDateUniv = False Then

            Dim CompanyFetchset As New ADODB.Recordset

            query = "SELECT yearfrom, yearto,prefix From company"
            CompanyFetchset.Open(query, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then

                cdt1 = CompanyFetchset("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = CompanyFetchset("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = CompanyFetchset("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            CompanyFetchset.Close()
            ' The date dialog is shown here even when valid dates were passed in; a return of 5 is
            ' treated as cancel.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub

        Else
            ' With the universal report date, the dialog is shown only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
            End If

        End If


        ' Month-first strings are kept for the report routine, separate from the dd/MM display
        ' format used in the caption.
        fromdate1 = Format(cdt1, "MM/dd/yyyy")
        todate1 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        ' This guards against a dialog or fallback that still left no usable date.
        If Not IsDate(cdt1) Then
            cn.Close()
            Exit Sub
        End If

        If Not IsDate(cdt2) Then
            cn.Close()
            Exit Sub
        End If

        query = "select GodownName from Godown"
        retryset = "Select Godown"
        PgName = "1200"
        PgColList = "1"

        ' The first picker lists every godown from the Godown table with a single tick column.
        Sk_LoadCusparty(query, 0, retryset, PgName, PgColList, 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Sub
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Sub
        End If

        Dim cp, i As Object

        ' Row 0 is skipped as the header. Column 1 holds the tick and column 2 the name; if
        ' several rows are ticked, the last one wins.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                cp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2)
            End If
        Next


        SK_FrmCusparty.Close()

        Dim DispCustList, cuslist, retryset2 As Object
        Dim DispOptionList As Object
        Dim retryset3, DispOpList As Object
        Dim retryset4, DispItemList As Object
        Dim retryset6 As Object
        Dim retryset5, grouppart As Object
        Dim ItemRateList, AddGroup As Object

        ' Here query is not SQL but a comma list of six rate names for the picker. Grid rows 1 to
        ' 6 map in order to PGNamList2 and PGSizeList2 through PGSizeList6, so ticking "Sale Rate"
        ' (row 2) sets PGSizeList2.
        query = "Purchase Rate,Sale Rate,Trade Rate,Inst Rate,Net Rate,MRP Rate"

        DispOptionList = "Op./Cl. Amt. Without Free"
        retryset = "Select One"
        retryset3 = "Select"
        PgName = "1500"
        PgColList = "1,1,1,1,1,1"
        Dim PGSizeList2 As Object
        Dim PGNamList2 As Object
        Dim PGSizeList3 As Object
        Dim PGSizeList4 As Object
        Dim PGSizeList5 As Object
        Dim PGSizeList6 As Object
        Dim GpBox, DspGp As Object


        PGNamList2 = False
        PGSizeList2 = False
        PGSizeList3 = False
        PGSizeList4 = False
        PGSizeList5 = False
        PGSizeList6 = False

        ' Every group name is joined into DspGp with commas, for example "A,B,C". DspGp starts
        ' unassigned, so the first comparison with "" is true and no leading comma is added.
        rs2.Open("Select * from [Group]", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs2.RecordCount > 0 Then
            rs2.MoveFirst()
            Do While Not rs2.EOF

                If DspGp = "" Then
                    DspGp = rs2("groupname").Value
                Else
                    DspGp = DspGp & "," & rs2("groupname").Value
                End If

                rs2.MoveNext()
            Loop
        End If
        Sk_LoadCusparty(query, 1, retryset, PgName, PgColList, 2, cn, 0, "", "", DispOptionList, 1, retryset3, "2500", 1, 1, cn, DspGp, 1, "Select Group", "1200", 1, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Sub
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Sub
        End If

        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            PGNamList2 = True
        End If

        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            PGSizeList2 = True
        End If

        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            PGSizeList3 = True
        End If

        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
            PGSizeList4 = True
        End If

        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
            PGSizeList5 = True
        End If

        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(6, 1) = 1 Then
            PGSizeList6 = True
        End If


        Dim PGListList As Object
        ' MSHFlexGrid2 holds the single "Op./Cl. Amt. Without Free" choice from DispOptionList.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            PGListList = True
        Else
            PGListList = False
        End If

        ' temp is emptied so that only this run's groups are stored in it.
        rss.Open("delete * from temp", cn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim m As Object
        m = 0

        Dim ssq As Object
        ssq = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 1) = 1 Then
                ' Single quotes in a group name are doubled so the name stays inside the SQL
                ' string literal.
                rs3.Open("insert into temp (dstring ) values( '" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2), "'", "''") & "' )", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                m = m + 1
                ssq = ssq + 1
            End If
        Next i

        ' m counts the inserted groups; with none ticked, the method stops with a message.
        If m = 0 Then
            MsgBox("No Selection Of Group.")
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Sub
        End If


        Dim c1, c2 As Date
        Dim sd As Object
        c1 = cdt1
        c2 = cdt2
        sd = c2 - c1
        Dim D_Actual As Date = CDate(Format((cdt1.AddDays(-15)), "dd/MM/yyyy"))

        myform.Text = "Sales & Stock Statement (Summary) Report All Godown For Group"
        ' The label shows "&&" as one ampersand, because a single "&" would be taken as a mnemonic
        ' marker.
        myform.Label3.Text = "Sales && Stock Statement (Summary) Report Godown For Group Wise:" + cp + "  " + Format(cdt1, "dd/MM/yyyy") + " To " + Format(cdt2, "dd/MM/yyyy")


        SK_FrmCusparty.Close()
        ' The connection is closed here; the report routine receives only constring.
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cn.Close()
        End If

        ' The call passes both date forms, the godown name cp, the amount-option flag and the six
        ' rate flags, in grid order.
        StockRecGodownGroup_g170318(myform, constring, cdt1, cdt2, fromdate1, todate1, LoginOperator, cp, PGListList, PGNamList2, PGSizeList2, PGSizeList3, PGSizeList4, PGSizeList5, PGSizeList6)
    End Sub

End Class
