' Fills the grid on a passed-in form with an invoice list read from the pack table, joined to
' party for name and address, within a date range, and ends with a grand total of gross. qtype 1
' keeps rows with an empty lrno, qtype 2 keeps rows with a non-empty lrno, and qtype 3 keeps all
' rows; 2 and 3 also show lrno and lrdate. The steps run in order: open the connection, reset the
' grid and write the headers, read BillSeriesSize, build and run the query, write one grid row per
' record, add the total row, and close.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Security.AccessControl
Imports EvneVex.EvneVexAPI

Partial Public Class EvneVex
    Public Sub MR_LCNum_G140318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this in place, any statement that fails is skipped and the next one runs. A missing
        ' field or an unparsable date therefore leaves cells or the whole grid empty instead of
        ' raising an error.
        On Error Resume Next
        Dim scIndex, sctr, scolsize, j, k1 As Object
        Dim i As Integer
        Dim lncol100 As Object
        Dim clocol As Object

        Dim cndepo As New ADODB.Connection
        cndepo.Open(constring)
        ' Clears the grid to zero rows and columns so that nothing from an earlier run survives
        ' the rebuild below.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim rs As New ADODB.Recordset
        Dim rstCompany As New ADODB.Recordset
        Dim rs1 As ADODB.Recordset
        Dim rstextcr As ADODB.Recordset
        Dim rst2 As ADODB.Recordset
        Dim led, lstr, pnm, pcode, pname, pfolio As String
        Dim rowpar As Object
        Dim lc, clrd1, clrd2, rc, dc, toi As Object
        Dim lintsoldate As Object
        Dim lintaccid As Object
        Dim iscs As Object
        Dim lintcolheaderleft As Object
        Dim lintcolheaderright As Object
        Dim lintnoofacc As Object
        Dim lintcolheadertop As Object
        Dim Cellcolor As Object
        Dim column1 As Object, column2 As Object
        Dim Title1 As Object, Title2 As Object
        Dim LedCode As Object
        Dim LedName As Object
        Dim RowIndex As Object
        Dim ColIndex As Object
        Dim Cell1 As Object, Cell2 As Object
        Dim lungbColorName As Object
        Dim shInterior As Object
        Dim rowcol As Integer
        Dim lblnCondition As Object
        Dim lincDebitTotal As Object, lincCreditTotal As Object, lincBalTotal As Object
        Dim invdate As Object
        Dim invno As Object
        Dim pname2 As Object
        Dim pmov As Object
        Dim gross As Object
        Dim ad1 As Object
        Dim bal As Object
        Dim sr As Object
        Dim pt As Object
        Dim a As Object
        Dim acode As Object
        Dim aname As Object
        Dim pd, ptp1, tdate As Object
        Dim odb As Object
        Dim ttdb As Object
        Dim sign As Object
        Dim tp1 As Object
        Dim tpname As Object
        Dim tottot As Object
        Dim srcr As Object

        Dim fyear1 As Date, fyear2 As Date
        Dim bname As String
        Dim p_flddt As String
        Dim p_Dt1_Opbal As String

        Dim pgrossamt As Decimal
        Dim pbn() As String
        Dim ls_flddt As String

        myform.MSHFlexGrid1.Clear()
        ' Columns 6 and 7 exist only for qtype 2 and 3, where they hold the LC values written in
        ' the loop.
        If qtype = 2 Or qtype = 3 Then
            myform.MSHFlexGrid1.set_Cols(8)
        Else
            myform.MSHFlexGrid1.set_Cols(6)
        End If
        ' Rows becomes 2 here and 3 after the later increment. Row 0 holds the headers and data
        ' starts at row 1.
        myform.MSHFlexGrid1.Rows = 2

        sr = 0
        ' sr counts columns across the headers. Their order must match the order in which the loop
        ' writes fields, or values land under the wrong heading.
        myform.MSHFlexGrid1.set_TextMatrix(0, sr, "INV NO")
        myform.MSHFlexGrid1.set_ColWidth(sr, 900)
        myform.MSHFlexGrid1.set_ColAlignment(sr, 1)
        sr = sr + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, sr, "INV DATE")
        myform.MSHFlexGrid1.set_ColWidth(sr, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(sr, 1)
        sr = sr + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, sr, "SALE INV")
        myform.MSHFlexGrid1.set_ColWidth(sr, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(sr, 1)
        sr = sr + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, sr, "PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(sr, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(sr, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(sr, 1)
        sr = sr + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, sr, "ADDRESS")
        myform.MSHFlexGrid1.set_ColWidth(sr, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(sr, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(sr, 1)
        sr = sr + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, sr, "GROSS")
        myform.MSHFlexGrid1.set_ColWidth(sr, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(sr, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(sr, 7)
        sr = sr + 1
        If qtype = 2 Or qtype = 3 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, sr, "LC NO")
            myform.MSHFlexGrid1.set_ColWidth(sr, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(sr, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(sr, 7)
            sr = sr + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, sr, "LC DATE")
            myform.MSHFlexGrid1.set_ColWidth(sr, 1400)
            myform.MSHFlexGrid1.set_ColAlignment(sr, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(sr, 7)
        End If

        i = 1
        If rstCompany.State = 1 Then rstCompany.Close()
        rstCompany.Open("select * from parameter", cndepo, ADODB.CursorTypeEnum.adOpenStatic)
        ' Reads BillSeriesSize from the first row of parameter. It becomes the start position for
        ' mid(invno, i) in the query's sort key. For example, with a size of 3, invno AB0012 gives
        ' mid "0012", which val turns into 12.
        i = rstCompany.Fields.Item("BillSeriesSize").Value


        scIndex = "val(mid(invno," & LTrim(RTrim(Str(i))) & ")) as a2,"
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.Text = "LC Number Report"
        ' The heading text depends on qtype. Any value other than 1 or 2 gets the plain title. The
        ' dates shown come from cdt1 and cdt2, while the query filters on p_Dt1 and p_Dt2, so
        ' callers must pass matching values.
        If qtype = 1 Then
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
            myform.Label3.Text = "Without LC Number Report From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        ElseIf qtype = 2 Then
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
            myform.Label3.Text = "With LC Number Report From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
            myform.Label3.Text = "LC Number Report From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        End If

        ' The form is shown before the query runs, so the headers are visible while the rows are
        ' filled in.
        myform.Show()

        Dim invnum As Object, invdat As Object
        lc = 0
        j = 1
        sr = 0

        Dim a2 As Object
        Dim strsql4 As Object
        ' A qtype other than 1, 2 or 3 leaves strsql4 unset. The open then fails, rs never opens,
        ' the loop is skipped, and the grid shows only its headers.
        If qtype = 3 Then
            ' The left join keeps invoices whose pcode has no matching party, with blank name and
            ' address. Rows sort by invdate, then by the numeric part of invno, so for example
            ' invoice 9 comes before invoice 10.
            strsql4 = "select pack.invno,pack.invdate,party.pname,party.address1,pack.transport,pack.gross,pack.lrno,pack.lrdate from pack left join party on pack.pcode=party.pcode where pack.invdate between ? and ?  order by invdate,val(mid(invno," & LTrim(Str(i)) & "))"
        ElseIf qtype = 1 Then
            strsql4 = "select pack.invno,pack.invdate,party.pname,party.address1,pack.transport,pack.gross from pack left join party on pack.pcode=party.pcode where (pack.lrno='' or pack.lrno is null) and pack.invdate between ? and ?  order by invdate,val(mid(invno," & LTrim(Str(i)) & "))"
        ElseIf qtype = 2 Then
            strsql4 = "select pack.invno,pack.invdate,party.pname,party.address1,pack.transport,pack.gross,pack.lrno,pack.lrdate from pack left join party on pack.pcode=party.pcode where (pack.lrno <>'' and pack.lrno is not null) and pack.invdate between ? and ?  order by invdate,val(mid(invno," & LTrim(Str(i)) & "))"
        End If

        Dim cmdRpt As New ADODB.Command
        cmdRpt.ActiveConnection = cndepo
        cmdRpt.CommandText = strsql4
        ' The two ? markers are positional, so dt1 must be appended before dt2. The strings are
        ' parsed with invariant-culture rules rather than the machine's culture.
        cmdRpt.Parameters.Append(cmdRpt.CreateParameter("dt1", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , Date.Parse(Trim(p_Dt1), CultureInfo.InvariantCulture)))
        cmdRpt.Parameters.Append(cmdRpt.CreateParameter("dt2", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , Date.Parse(Trim(p_Dt2), CultureInfo.InvariantCulture)))
        rs.Open(cmdRpt, , a2)
        ' MoveFirst is called only when the count is positive.
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If

        Dim prevdate As Object
        Dim currdate As Object
        prevdate = ""
        currdate = ""
        Dim grandtot As Object
        grandtot = 0
        Dim grldtot As Object, grcrdtot As Object, grbaltot As Object
        grldtot = 0
        grcrdtot = 0
        grbaltot = 0
        Dim inc As Object
        Dim rcount As Object
        inc = 0
        rcount = 0
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs.EOF = False
            sr = 0

            ' Each record fills row j. The transport field goes under the SALE INV heading, and
            ' lrno and lrdate go under LC NO and LC DATE.
            myform.MSHFlexGrid1.set_TextMatrix(j, sr, rs.Fields.Item("invno").Value)
            sr = sr + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, sr, rs.Fields.Item("invdate").Value)
            sr = sr + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, sr, rs.Fields.Item("transport").Value)
            sr = sr + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, sr, rs.Fields.Item("pname").Value)
            sr = sr + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, sr, rs.Fields.Item("address1").Value)
            sr = sr + 1
            ' Val takes the leading number of the field and gives 0 for text that does not start
            ' with one. Format then shows two decimals, so 1234.5 becomes 1234.50.
            myform.MSHFlexGrid1.set_TextMatrix(j, sr, Format(Val(rs.Fields.Item("gross").Value), "########0.00"))
            sr = sr + 1
            ' The total adds the same Val result that is displayed, so it always equals the sum of
            ' the shown figures.
            grandtot = grandtot + Val(rs.Fields.Item("gross").Value)


            If qtype = 2 Or qtype = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(j, sr, rs.Fields.Item("lrno").Value)
                sr = sr + 1
                myform.MSHFlexGrid1.set_TextMatrix(j, sr, rs.Fields.Item("lrdate").Value)
            End If

            ' Adds a row for each record so the next j index exists. The last added row is the one
            ' the total row uses.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            j = j + 1
            inc = inc + 1
            rs.MoveNext()
        Loop

        ' The total row is written only when more than one record was listed. For example, with
        ' two records j is 3 after the loop, so Total: goes into row 3 under PARTY NAME and the
        ' sum goes under GROSS.
        If inc > 1 Then
            ' CellBackColor colours the current cell, so Row and Col must be set before it, once
            ' for each highlighted cell.
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j, 3, "Total:")

            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(grandtot, "########0.00"))
            ' Adds one more row and advances j after the total row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            j = j + 1
        End If


        ' The connection is closed only if it is still open, which also covers the case where the
        ' open at the start failed.
        If cndepo.State = 1 Then cndepo.Close()


    End Sub
End Class
