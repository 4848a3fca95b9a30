' Produces a remarks listing of documents for selected parties within a date range. It first
' settles the two dates, taking the company year bounds or asking through Sk_CallDateDialog. It
' then shows SK_FrmCusparty, where grid one's rows 1 to 6 pick document tables and grid two lists
' parties, with a tick in column 1 and the name in column 2. It reads prefix words from Parameter
' and joins one SELECT per ticked table with UNION. The local connection serves only these setup
' reads and is closed before the query goes to Sk_RemarksReport_160510_g170318.
Partial Public Class EvneVex
    Public Sub Sk_RemarksReport_160510_MAIN_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) '160510
        On Error Resume Next
        Dim sqlstring, cdt1g, cdt2g, cuspartystring, tmpringfield, colwidth, defrptdisp, colsortflg, repopwidth, colright, schstring, rptfilename, passopt, sqlstring_rep As Object
        Dim sqlstring_sale, sqlstring_Tout, sqlstring_Pack, sqlstring_Pur, sqlstring_Tin, sqlstring_Chln As Object
        Dim tmprecordset2 As ADODB.Recordset
        Dim cn As ADODB.Connection = New ADODB.Connection
        tmprecordset2 = New ADODB.Recordset
        cn.Open(constring)
        Dim i As Object
        Dim D1, D2, D3, D4, D5 As Object

        ' Empties the caller's grid, rows and columns, so the report starts from a blank grid.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)

        Dim myobj As Object
        myobj = myform
        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, the company row supplies fallback dates, and the date
        ' dialog is shown in either case. Otherwise the dialog appears only when a date is
        ' missing.
        If UseReportDateUniv = False Then
            Dim temprecordset As ADODB.Recordset
            temprecordset = New ADODB.Recordset
            D3 = "SELECT yearfrom, yearto,prefix From company"
            temprecordset.Open(D3, cn, 3)

            ' A date equal to CDate("12:00:00 AM") has no date part and is treated as unset, just
            ' like a non-date value.
            If (IsDate(cdt1) = False) Or (cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False) Or (cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = temprecordset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = temprecordset.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = temprecordset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            temprecordset.Close()
            ' A dialog result of 5 ends the run here, closing the connection first, and no report
            ' is built.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub

        Else
            If (IsDate(cdt1) = False) Or (cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False) Or (cdt2 = CDate("12:00:00 AM")) Then

                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
            End If
        End If
        ' The MM/dd/yyyy text is placed between # signs in the SQL below, making Access-style date
        ' literals that do not depend on the machine's regional format.
        cdt1g = Format(cdt1, "MM/dd/yyyy")
        cdt2g = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then
            Exit Sub
        End If
        If IsDate(cdt2) = False Then
            Exit Sub
        End If

        ' The six labels after the pipe markers appear in the same order as grid one's rows 1 to
        ' 6, which are tested below: distribution/sale, transfer out, packing, purchase, transfer
        ' in and challan.
        cuspartystring = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,PACKING,PURCHASE,TRANSFERIN,CHALLAN"
        tmpringfield = "SELECT"
        colwidth = "3000"
        defrptdisp = "1"
        sqlstring = "Select Party.Pname From Party Order By Party.Pname"
        colsortflg = "PARTY NAME"
        repopwidth = "3500"
        colright = "1"

        ' The party list comes from sqlstring, which is sorted by name. The form's grids are read
        ' back below once this call returns.
        Call Sk_LoadCusparty(cuspartystring, 1, tmpringfield, colwidth, defrptdisp, 1, cn, 1, "", "", sqlstring, 0, schstring, repopwidth, colright, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' If the reject box is checked, the whole build is skipped and only the final close runs.
        If SK_FrmCusparty.cbCheckReject.Checked = False Then
            If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
                Exit Sub
            End If

            ' A Rows value of 1 means the grid holds only its header row, so there is nothing to
            ' report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                If cn.State = 1 Then cn.Close()
                Exit Sub
            End If

            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                If cn.State = 1 Then cn.Close()
                Exit Sub
            End If
            ' rptfilename records the selection mode. It stays 0 when no party is ticked and
            ' becomes 5 as soon as one is, and it is passed on to the report routine.
            rptfilename = 0

            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    rptfilename = 5

                    Exit For
                End If
            Next
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1


                ' With 0, every listed party is included. Otherwise only ticked parties are used.
                ' For example, three listed parties with one tick give passopt = 'that party'
                ' alone.
                If ((rptfilename = 0) Or (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1)) Then

                    If passopt = "" Then
                        ' Quotes inside a name are doubled for SQL, so A'B becomes 'A''B'. Names
                        ' are joined with commas for the IN list.
                        passopt = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        passopt = passopt & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If
                End If
            Next


            ' Only the current (first) row of Parameter is read.
            tmprecordset2.Open("Select * From Parameter", cn, 3)

            ' Each word becomes a quoted literal ending in a hyphen, so a word X turns number 12
            ' into X-12. A null word gives '' and leaves the number bare.
            If IsDBNull(tmprecordset2.Fields("PurchaseReportWord").Value) = False Then
                D4 = "'" & Replace(tmprecordset2.Fields("PurchaseReportWord").Value, "'", "''") & "-'"
            Else
                D4 = "''"
            End If
            If IsDBNull(tmprecordset2.Fields("TinReportWord").Value) = False Then
                D5 = "'" & Replace(tmprecordset2.Fields("TinReportWord").Value, "'", "''") & "-'"
            Else
                D5 = "''"
            End If
            If IsDBNull(tmprecordset2.Fields("SaleReportWord").Value) = False Then
                D1 = "'" & Replace(tmprecordset2.Fields("SaleReportWord").Value, "'", "''") & "-'"
            Else
                D1 = "''"
            End If
            If IsDBNull(tmprecordset2.Fields("ToutReportWord").Value) = False Then
                D2 = "'" & Replace(tmprecordset2.Fields("ToutReportWord").Value, "'", "''") & "-'"
            Else
                D2 = "''"
            End If
            tmprecordset2.Close()


            ' This query looks for Pcode 0 and heads the UNION chain, so each selected query can
            ' be appended with a leading UNION. Every branch returns the same five aliases: Party,
            ' Invno, Invdate, gross and Remarks.
            sqlstring_rep = "SELECT party.pname As Party, " & D1 & " + sale.invno As Invno, sale.invdate As Invdate, sale.gross As gross, sale.remarks As Remarks FROM sale INNER JOIN party ON sale.pcode = party.pcode Where Party.Pcode = (0)"
            ' The IN list depends on passopt being non-empty, which the grid-two check above
            ' supports.
            sqlstring_sale = "SELECT party.pname As Party, " & D1 & " + sale.invno As Invno, sale.invdate As Invdate, sale.gross As gross, sale.remarks As Remarks FROM sale INNER JOIN party ON sale.pcode = party.pcode Where Sale.Invdate Between #" & cdt1g & "# And #" & cdt2g & "# And Party.Pname In (" & passopt & ")"
            sqlstring_Tout = "SELECT party.pname As Party, " & D2 & " + Transferout.invno As Invno, Transferout.invdate As Invdate, Transferout.gross As gross, Transferout.remarks As Remarks FROM Transferout INNER JOIN party ON Transferout.pcode = party.pcode Where Transferout.Invdate Between #" & cdt1g & "# And #" & cdt2g & "# And Party.Pname In (" & passopt & ")"
            ' Packing and challan numbers use the fixed prefixes PACK- and CHLN- instead of
            ' Parameter words.
            sqlstring_Pack = "SELECT party.pname As Party, 'PACK-' + Pack.invno As Invno, Pack.invdate As Invdate, Pack.gross As gross, Pack.remarks As Remarks FROM Pack INNER JOIN party ON Pack.pcode = party.pcode Where Pack.Invdate Between #" & cdt1g & "# And #" & cdt2g & "# And Party.Pname In (" & passopt & ")"
            ' Purchase and transfer-in rows map Sno and Sdate onto the Invno and Invdate columns,
            ' so they line up in the union.
            sqlstring_Pur = "SELECT party.pname As Party, " & D4 & " + Purchase.Sno As Invno, Purchase.Sdate As Invdate, Purchase.gross As gross, Purchase.remarks As Remarks FROM Purchase INNER JOIN party ON Purchase.pcode = party.pcode Where Purchase.Sdate Between #" & cdt1g & "# And #" & cdt2g & "# And Party.Pname In (" & passopt & ")"
            sqlstring_Tin = "SELECT party.pname As Party, " & D5 & " + Transferin.Sno As Invno, Transferin.Sdate As Invdate, Transferin.gross As gross, Transferin.remarks As Remarks FROM Transferin INNER JOIN party ON Transferin.pcode = party.pcode Where Transferin.Sdate Between #" & cdt1g & "# And #" & cdt2g & "# And Party.Pname In (" & passopt & ")"
            sqlstring_Chln = "SELECT party.pname As Party, 'CHLN-' + Challan.Sno As Invno, Challan.Sdate As Invdate, Challan.gross As gross, Challan.remarks As Remarks FROM Challan INNER JOIN party ON Challan.pcode = party.pcode Where Challan.Sdate Between #" & cdt1g & "# And #" & cdt2g & "# And Party.Pname In (" & passopt & ")"

            ' Row 1 of grid one is the first label, distribution, and its tick adds sale rows.
            ' Rows 2 to 6 follow the label order. Because UNION drops identical rows, two matching
            ' documents appear once.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                sqlstring_rep = "" & sqlstring_rep & " UNION " & sqlstring_sale & ""
            End If


            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                sqlstring_rep = "" & sqlstring_rep & " UNION " & sqlstring_Tout & ""
            End If

            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                sqlstring_rep = "" & sqlstring_rep & " UNION " & sqlstring_Pack & ""
            End If

            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                sqlstring_rep = "" & sqlstring_rep & " UNION " & sqlstring_Pur & ""
            End If

            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
                sqlstring_rep = "" & sqlstring_rep & " UNION " & sqlstring_Tin & ""
            End If
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(6, 1) = 1 Then
                sqlstring_rep = "" & sqlstring_rep & " UNION " & sqlstring_Chln & ""
            End If

            ' The form is closed only after both grids have been read.
            SK_FrmCusparty.Close()


            myobj = Nothing


            ' The report routine receives constring and the finished SQL rather than this
            ' connection, so the connection is closed here.
            If cn.State = 1 Then cn.Close()

            Call Sk_RemarksReport_160510_g170318(myform, constring, cdt1, cdt2, cdt1g, cdt2g, sqlstring_rep, passopt, rptfilename, LoginOperator)
        End If
        ' This line is reached on the reject path and closes the connection if it is still open.
        If cn.State = 1 Then cn.Close()
    End Sub


End Class
