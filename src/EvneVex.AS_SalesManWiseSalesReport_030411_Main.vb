' Builds the salesman-wise sales return report by collecting a date range and two rounds of filter
' choices, then passing them to AS_SalesManWiseSalesReport_030411. The date range comes from the
' caller, from the company table's yearfrom and yearto, or from Sk_CallDateDialog, and is also
' turned into month-first strings. Each round loads SK_FrmCusparty through Sk_LoadCusparty and
' reads the tick boxes on its MSHFlexGrid1 to MSHFlexGrid4 into flag strings and comma lists. The
' first round's salesman list and invoice-type flags feed as_ReturnParty_050411, whose query fills
' the party list of the second round. The final filters are pushed onto DispRecord at a new
' DispStack index, and both are returned in retval11. One ADO connection is opened at the top and
' shared by every query and dialog.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late bound, so it must expose mshflexgrid1, Label3 and text. DispRecord must be a
    ''' two-dimensional array with at least 19 columns, and DispStack is its current top index. The
    ''' result is retval11, holding the new stack index under key "1" and the array under key "2".
    ''' DispStack is passed ByVal, so the caller only sees the increment through that collection.
    ''' Every early exit returns Nothing.
    ''' </summary>
    Function AS_SalesManWiseSalesReport_030411_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, a failing statement such as a query, a dialog call or a grid
        ' read is skipped and execution goes on. Later steps can therefore run with empty strings
        ' or default values instead of stopping.
        On Error Resume Next
        Dim v As Object
        Dim x As Object
        Dim ErrObj As New clsPmsErrorLog
        Dim ssql As String
        Dim conn As New ADODB.Connection
        ' This one connection is passed to every query and Sk_LoadCusparty call below, so it has
        ' to stay open until the report call has run.
        conn.Open(constring)
        ' The output grid, label and caption are cleared before any dialog is shown, so a run that
        ' ends early leaves the form blank rather than showing the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim counter As Integer
        Dim srow As Integer
        Dim scol As Integer
        Dim lastcol As Integer
        Dim mrow As Object
        Dim mcol As Integer
        Dim mflex4row As Integer
        Dim mflex4col As Integer
        Dim str As String
        Dim lastrow As Integer
        Dim ctr As Integer
        Dim vctr As Boolean
        Dim rctr As Integer
        Dim cnt As Integer
        Dim xctr As Integer
        Dim bprow As Integer
        Dim rs As New ADODB.Recordset
        Dim msalesmanlist As String
        Dim mhqlist As String
        Dim mhqlist2 As String
        Dim mbilllist As String
        Dim musesize As Boolean
        Dim ttt As String
        Dim mx As String
        Dim mhqlist1 As String
        Dim mpartyquery As String
        Dim sKey, sKey1, sFormLeft, sFormTop, slable, salias, sFormWidth, scolwidth As String
        Dim sfield, kaliasfield, sformwidth1, scolwidth1 As String
        Dim field2, slable2, field2text, sformwidth2, scolwidth2, Label2 As String
        Dim mcreditnote, msalesreturn, mtoutreturn, minvtyp As String
        Dim mbw, mexpairy, minvtyp1, Bw_Pw, bwisepwise As String
        Dim mpartylist, mNonlocallist, productlist, mNonproductlist As String
        Dim myearfrom As Date
        Dim rsdate As New ADODB.Recordset
        Dim mseries As Boolean
        mseries = False
        Dim bstartdate As String
        Dim benddate As String
        Dim mprodid, mprepackid As Integer

        counter = 0
        ' cdt1 and cdt2 are not declared in this method, so they are shared with the rest of the
        ' class. From here on, the date logic works on them rather than on the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When the shared report date is not used, a missing range falls back to the company's
        ' yearfrom and yearto. The date dialog is shown afterwards in either case.
        If UseReportDateUniv = False Then
            Dim rsf As New ADODB.Recordset
            ssql = "SELECT yearfrom, yearto,prefix From company"
            rsf.Open(ssql, conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unset Date displays as 12:00:00 AM, so this test catches a date the caller never
            ' filled in as well as a value that is not a date at all.
            If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM") Then
                cdt1 = rsf.Fields("yearfrom").value
                cdt1.AddDays(-1)
                cdt2 = rsf.Fields("yearto").value
                cdt1.AddDays(1)
                myearfrom = rsf.Fields("yearfrom").value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsf.Close()
            ' In this branch the date dialog is always offered, even when valid dates were passed
            ' in. A return of 5 closes the connection and ends the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            ' With the shared report date, the dialog is shown only when either date is missing or
            ' unset.
            If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If

        ' Both strings are month first; for example, 4 March 2011 becomes 03/04/2011. These
        ' strings, not the Date values, go to the report as bstartdate and benddate.
        bstartdate = Format(cdt1, "MM/dd/yyyy")
        benddate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' If either value is still not a date after the dialog, nothing is built, stored or
        ' returned.
        If Not IsDate(cdt1) Then
            Exit Function
        ElseIf Not IsDate(cdt2) Then
            Exit Function
        End If
        With myform.MSHFlexGrid1
            ' First selection round. The three names in sKey become the rows that are read back at
            ' TextMatrix(1..3, 1). The salesman list is filled from party rows with accounttype
            ' 30, and the next list from the district table.
            sKey = "CREDIT NOTE,|SL|SALES RETURN,TOUT RETURN"
            sKey1 = ""
            sFormLeft = "3500"
            sFormTop = "1"
            slable = "Select pname, pcode From party where accounttype=30 Order By pname"
            salias = "SALESMAN NAME,CODE"
            sFormWidth = "3600"
            scolwidth = "1,1"
            sfield = "Select districtname, districtno From district order by districtname"
            kaliasfield = "HQtr NAME,CODE"
            sformwidth1 = "3600"
            scolwidth1 = "1,1"
            rs = Nothing
            rs = New ADODB.Recordset
            ' Whether billseries has any rows decides two things: whether the dialog gets a
            ' fourth, bill-series list, and, through mseries, whether MSHFlexGrid4 is read later.
            rs.Open("Select * from billseries", conn, ADODB.CursorTypeEnum.adOpenStatic)
            If rs.RecordCount > 0 Then
                mseries = True
                slable2 = "Select seriesname from billseries order by seriesname"
                field2text = "BILL SERIES"
                sformwidth2 = "3600"
                scolwidth2 = "1"
                Label2 = "Select Invoice Type/Salesman/HQtr/Bill Series "
                Sk_LoadCusparty(sKey, 1, sKey1, sFormLeft, sFormTop, 1, conn, 0, "", "", slable, 0, salias, sFormWidth, scolwidth, 1, conn, sfield, 0, kaliasfield, sformwidth1, scolwidth1, 1, conn, slable2, 0, field2text, sformwidth2, scolwidth2, 1, conn, "", 0, 0, 0, 0, 0, 0, 0, False, Label2, "", "", False)

                ' A checked cbCheckReject on the dialog ends the report after closing the
                ' connection.
                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    conn.Close()
                    Exit Function
                End If
            Else
                Label2 = "Select Invoice Type/SalesMan/HQtr/Bill Series "
                Sk_LoadCusparty(sKey, 1, sKey1, sFormLeft, sFormTop, 1, conn, 0, "", "", slable, 0, salias, sFormWidth, scolwidth, 1, conn, sfield, 0, kaliasfield, sformwidth1, scolwidth1, 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Label2, "", "", False)

                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    conn.Close()
                    Exit Function
                End If
            End If

            ' rs is released here because it is reused for the series-size query further down.
            If Not IsNothing(rs) Then
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If

            ' Rows 1 to 3 of MSHFlexGrid1 are read next, so a grid holding only row 0 ends the
            ' report instead.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                conn.Close()
                Exit Function
            End If

            mcreditnote = ""
            msalesreturn = ""
            mtoutreturn = ""

            ' Each ticked invoice type adds its letter and each unticked one adds #, which keeps
            ' every letter in a fixed position. For example, ticking only credit note and tout
            ' return gives C#T.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                mcreditnote = "C"
            Else
                mcreditnote = "#"
            End If

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                msalesreturn = "S"
            Else
                msalesreturn = "#"
            End If

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                mtoutreturn = "T"
            Else
                mtoutreturn = "#"
            End If

            minvtyp = mcreditnote & msalesreturn & mtoutreturn

            ' Ticked rows of MSHFlexGrid2 give their column-3 values as a comma list. If none are
            ' ticked, the fallback loop below takes every row, so an empty selection means all.
            ' For example, with rows holding 12, 15 and 20 and only 15 ticked the list is 15, and
            ' with none ticked it is 12,15,20.
            For mrow = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 1)) = 1 Then
                    If msalesmanlist = "" Then
                        msalesmanlist = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 3)
                    Else
                        msalesmanlist = msalesmanlist & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 3)
                    End If
                    counter = 1
                End If
            Next

            If counter = 0 Then
                For mrow = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If msalesmanlist = "" Then
                        msalesmanlist = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 3)
                    Else
                        msalesmanlist = msalesmanlist & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 3)
                    End If
                Next
            End If

            counter = 0
            ' Same tick-or-all pattern over column 2 of MSHFlexGrid2, giving mhqlist as a plain
            ' comma list.
            For mrow = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 1)) = 1 Then
                    If mhqlist = "" Then
                        mhqlist = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 2)
                    Else
                        mhqlist = mhqlist & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 2)
                    End If
                    counter = 1
                End If
            Next

            If counter = 0 Then
                For mrow = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If mhqlist = "" Then
                        mhqlist = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 2)
                    Else
                        mhqlist = mhqlist & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mrow, 2)
                    End If
                Next
            End If

            counter = 0
            ' Same pattern over column 3 of MSHFlexGrid3, giving mhqlist1 unquoted.
            For mrow = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 1)) = 1 Then
                    If mhqlist1 = "" Then
                        mhqlist1 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 3)
                    Else
                        mhqlist1 = mhqlist1 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 3)
                    End If
                    counter = 1
                End If
            Next

            If counter = 0 Then
                For mrow = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If mhqlist1 = "" Then
                        mhqlist1 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 3)
                    Else
                        mhqlist1 = mhqlist1 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 3)
                    End If
                Next
            End If

            counter = 0
            ' This quoted form wraps each value in single quotes, giving 'A','B' instead of A,B,
            ' so the value can be placed directly inside an SQL IN list.
            For mrow = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 1)) = 1 Then
                    If mhqlist2 = "" Then
                        mhqlist2 = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 2) & "'"
                    Else
                        mhqlist2 = mhqlist2 & ",'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 2) & "'"
                    End If
                    counter = 1
                End If
            Next
            If counter = 0 Then
                For mrow = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If mhqlist2 = "" Then
                        mhqlist2 = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 2) & "'"
                    Else
                        mhqlist2 = mhqlist2 & ",'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 2) & "'"
                    End If
                Next
            End If

            counter = 0
            ' The bill-series list is built only when billseries had rows; otherwise it stays
            ' empty.
            If mseries = True Then
                For mrow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 1)) = 1 Then
                        If mbilllist = "" Then
                            mbilllist = "'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 2) & "'"
                        Else
                            mbilllist = mbilllist & ",'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 2) & "'"
                        End If
                        counter = 1
                    End If
                Next
                If counter = 0 Then
                    For mrow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                        If mbilllist = "" Then
                            mbilllist = "'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 2) & "'"
                        Else
                            mbilllist = mbilllist & ",'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 2) & "'"
                        End If
                    Next
                End If
            Else
                mbilllist = ""
            End If

            ttt = ""
            mx = ""
            If mbilllist <> "" Then
                Dim sizeofseries As Integer = 0
                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open("Select distinct SeriesSize from billseries", conn, ADODB.CursorTypeEnum.adOpenStatic)
                If rs.RecordCount > 0 Then
                    sizeofseries = rs.Fields("SeriesSize").Value
                End If
                rs.Close()
                Dim ttg() As String
                Dim bcd As Integer
                ttg = Split(mbilllist, ",")
                For bcd = LBound(ttg) To UBound(ttg)
                    If ttt = "" Then
                        ttt = "'" & ttg(bcd) & "'"
                    Else
                        ttt = ttt & ",'" & ttg(bcd) & "'"
                    End If
                Next
                mx = " and left(sale.invno," & sizeofseries & ") in (" & ttt & ")"
            End If
            ' The first dialog is closed only after all its grids have been read, because the
            ' second round loads and reads the same SK_FrmCusparty grids.
            SK_FrmCusparty.Close()
            ' The second round's party list comes from the query that as_ReturnParty_050411 builds
            ' from the chosen salesmen and invoice-type flags, so any change to the first round's
            ' results changes which parties can be picked.
            mpartyquery = as_ReturnParty_050411(msalesmanlist, minvtyp)
            ' Second round. The first list holds the three return kinds and the second holds the
            ' bill-wise or product-wise choice. The third list is filled by the party query and
            ' the fourth by the product query.
            sKey = "|SL|SALES RETURN, BREAKAGE, EXPIRED"
            sKey1 = ""
            sFormLeft = "3500"
            sFormTop = "1"
            slable = "|SL|BILL WISE, PRODUCT WISE"
            salias = ""
            sFormWidth = "3500"
            scolwidth = "1"
            sfield = mpartyquery
            kaliasfield = "PARTY NAME,CODE"
            sformwidth1 = "3600"
            scolwidth1 = "1,1"
            field2 = ""
            field2 = as_ReturnProduct_050411(constring, msalesmanlist, minvtyp)
            slable2 = "Select pname, pno1 from product order by pname"
            field2text = "PRODUCT,CODE"
            sformwidth2 = "3600"
            scolwidth2 = "1,1"
            Label2 = "Select Invoice Type/Bill Wise/Party/Product "
            Sk_LoadCusparty(sKey, 1, sKey1, sFormLeft, sFormTop, 1, conn, 0, "", "", slable, 1, salias, sFormWidth, scolwidth, 2, conn, sfield, 0, kaliasfield, sformwidth1, scolwidth1, 1, conn, slable2, 0, field2text, sformwidth2, scolwidth2, 1, conn, "", 0, 0, 0, 0, 0, 0, 0, False, Label2, "", "", False)

            Dim mqes As Integer

            ' Rejecting here, or getting back a grid with only row 0, also ends the report.
            ' Otherwise the choices are read the same way as in the first round.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                conn.Close()
                Exit Function
            Else
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    conn.Close()
                    Exit Function
                End If
                minvtyp1 = ""
                mexpairy = ""
                mbw = ""
                ' The flags F, B and E sit in fixed positions, as the invoice-type flags do; for
                ' example, ticking only the first and third rows gives F#E.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    mbw = "F"
                Else
                    mbw = "#"
                End If

                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    mexpairy = "B"
                Else
                    mexpairy = "#"
                End If


                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                    minvtyp1 = "E"
                Else
                    minvtyp1 = "#"
                End If

                Bw_Pw = ""
                Bw_Pw = mbw & mexpairy & minvtyp1

                bwisepwise = ""
                ' Only row 1 of MSHFlexGrid2 is checked. If it is ticked the report is bill wise;
                ' in every other case, including neither row ticked, it is product wise.
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                    bwisepwise = "BWise"
                Else
                    bwisepwise = "PWise"
                End If

                counter = 0

                ' Party filters from MSHFlexGrid3: column 3 goes unquoted into mpartylist and
                ' column 2 goes quoted into mNonlocallist. Each falls back to every row when
                ' nothing is ticked.
                For mrow = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 1)) = 1 Then
                        If mpartylist = "" Then
                            mpartylist = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 3)
                        Else
                            mpartylist = mpartylist & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 3)
                        End If
                        counter = 1
                    End If
                Next
                If counter = 0 Then
                    For mrow = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                        If mpartylist = "" Then
                            mpartylist = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 3)
                        Else
                            mpartylist = mpartylist & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 3)
                        End If
                    Next
                End If

                counter = 0
                For mrow = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 1)) = 1 Then
                        If mNonlocallist = "" Then
                            mNonlocallist = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 2) & "'"
                        Else
                            mNonlocallist = mNonlocallist & ",'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 2) & "'"
                        End If
                        counter = 1
                    End If
                Next
                If counter = 0 Then
                    For mrow = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                        If mNonlocallist = "" Then
                            mNonlocallist = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 2) & "'"
                        Else
                            mNonlocallist = mNonlocallist & ",'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mrow, 2) & "'"
                        End If
                    Next
                End If

                counter = 0

                ' Product filters from MSHFlexGrid4, built in the same two forms: column 3
                ' unquoted into productlist and column 2 quoted into mNonproductlist.
                For mrow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 1)) = 1 Then
                        If productlist = "" Then
                            productlist = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 3)
                        Else
                            productlist = productlist & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 3)
                        End If
                        counter = 1
                    End If
                Next
                If counter = 0 Then
                    For mrow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                        If productlist = "" Then
                            productlist = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 3)
                        Else
                            productlist = productlist & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 3)
                        End If
                    Next
                End If

                counter = 0
                For mrow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 1)) = 1 Then
                        If mNonproductlist = "" Then
                            mNonproductlist = "'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 2) & "'"
                        Else
                            mNonproductlist = mNonproductlist & ",'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 2) & "'"
                        End If
                        counter = 1
                    End If
                Next
                If counter = 0 Then
                    For mrow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                        If mNonproductlist = "" Then
                            mNonproductlist = "'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 2) & "'"
                        Else
                            mNonproductlist = mNonproductlist & ",'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mrow, 2) & "'"
                        End If
                    Next
                End If
            End If
            SK_FrmCusparty.Close()


            ' The run is pushed as a new entry on DispRecord, the caller's array, since array
            ' elements are written through its reference. Column 0 holds the title followed by
            ' |PMS|5. Columns 1 to 18 hold the arguments of the report call below in the same
            ' order, except that the Date values in columns 5 and 6 are stored as strings. Keep
            ' the two in step when adding a filter.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "SalesMan Wise Sales Return Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = bstartdate
            DispRecord(DispStack, 4) = benddate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = bwisepwise
            DispRecord(DispStack, 8) = mpartylist
            DispRecord(DispStack, 9) = mNonlocallist
            DispRecord(DispStack, 10) = productlist
            DispRecord(DispStack, 11) = mNonproductlist
            DispRecord(DispStack, 12) = mhqlist1
            DispRecord(DispStack, 13) = mhqlist2
            DispRecord(DispStack, 14) = Bw_Pw
            DispRecord(DispStack, 15) = minvtyp
            DispRecord(DispStack, 16) = msalesmanlist
            DispRecord(DispStack, 17) = mhqlist
            DispRecord(DispStack, 18) = mbilllist

            ' The report itself is produced by this call from the collected filters. LoginOperator
            ' is passed here but is not stored in DispRecord.
            AS_SalesManWiseSalesReport_030411(myform, constring, bstartdate, benddate, cdt1, cdt2, bwisepwise, mpartylist, mNonlocallist, productlist, mNonproductlist, mhqlist1, mhqlist2, Bw_Pw, minvtyp, msalesmanlist, mhqlist, mbilllist, LoginOperator)
        End With

        ' retval11 is not declared in this method and is cleared on every run, so any earlier
        ' result held in it is replaced by this run's index and array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' The connection opened at the start is closed here, and before each early exit above.
        conn.Close()
        Return retval11
    End Function

End Class
