' Lists invoices for a date range in a grid on the passed-in form, filtered by whether an LC
' number is recorded, and adds a gross total at the end. The method sets up the column headers,
' reads the bill series size from the parameter table and picks one of three queries by qtype. It
' then fills one grid row per record and appends a total row when there are at least two records.
' Finally it writes a user log entry and closes the connection it opened on entry. The grid's Rows
' count is always raised before the next row is written, so there is a blank row ready for each
' record.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
	Sub MR_LCNum(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' Any failing statement, such as a bad connection string or a cell set from a missing
		' field, is skipped and the run continues, so the report can come out partly filled
		' instead of raising an error.
		On Error Resume Next

		Dim aerror As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
		cn.Open(constring)
		Dim strsql As String
		Dim s, Sprq, CommFlg As String
		Dim tbl As New ADODB.Recordset
		Dim tbltemp As New ADODB.Recordset

		Dim amt1, amt2, TotClsStk, TotClsNetWT, TotClsMtrlValue, totlorry As Double
		Dim rwcnt, RowNo As Integer
		Dim newpage As Integer
        Dim BSseries As Integer
        Dim at1, at2, stype As String


		myform.MSHFlexGrid1.Clear()
		' qtype 2 and 3 need two extra columns for the LC number and date. Every other value,
		' including 1, gets six columns.
		If qtype = 2 Or qtype = 3 Then
			myform.MSHFlexGrid1.set_Cols(8)
		Else
			myform.MSHFlexGrid1.set_Cols(6)
		End If
		myform.MSHFlexGrid1.Rows = 2
		rwcnt = 0

        ' From here rwcnt is used as the column cursor. It is reset to 0 for each record in the
        ' loop below.
        myform.MSHFlexGrid1.set_TextMatrix(0, rwcnt, "INV NO")
        myform.MSHFlexGrid1.set_ColWidth(rwcnt, 900)
        myform.MSHFlexGrid1.set_ColAlignment(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)

        rwcnt = rwcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, rwcnt, "INV DATE")
        myform.MSHFlexGrid1.set_ColWidth(rwcnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)

        rwcnt = rwcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, rwcnt, "SALE INV")
        myform.MSHFlexGrid1.set_ColWidth(rwcnt, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)

        rwcnt = rwcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, rwcnt, "PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(rwcnt, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)

        rwcnt = rwcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, rwcnt, "ADDRESS")
        myform.MSHFlexGrid1.set_ColWidth(rwcnt, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)


        rwcnt = rwcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, rwcnt, "GROSS")
        myform.MSHFlexGrid1.set_ColWidth(rwcnt, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)


        rwcnt = rwcnt + 1
        If qtype = 2 Or qtype = 3 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, rwcnt, "LC NO")
            myform.MSHFlexGrid1.set_ColWidth(rwcnt, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)

            rwcnt = rwcnt + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rwcnt, "LC DATE")
            myform.MSHFlexGrid1.set_ColWidth(rwcnt, 1400)
            myform.MSHFlexGrid1.set_ColAlignment(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rwcnt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
        End If

		newpage = 1
		If tbltemp.State = 1 Then tbltemp.Close()
		' Only the first record of the parameter table is read for BillSeriesSize.
		tbltemp.Open("select * from parameter", cn, ADODB.CursorTypeEnum.adOpenStatic)
		BSseries = tbltemp.Fields("BillSeriesSize").Value
		s = "val(mid(invno," & VB.LTrim(VB.RTrim(Str(BSseries))) & ")) as a2,"

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.Text = "LC Number Report"

        ' The heading uses cdt1 and cdt2, while the queries use the separate strings p_Dt1 and
        ' p_Dt2, so the caller must keep the two pairs consistent.
        If qtype = 1 Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Label3.Text = "Without LC Number Report From: " & VB.Format(cdt1, "dd/MM/yy") & " To: " & VB.Format(cdt2, "dd/MM/yy")
        ElseIf qtype = 2 Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Label3.Text = "With LC Number Report From: " & VB.Format(cdt1, "dd/MM/yy") & " To: " & VB.Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Label3.Text = "LC Number Report From: " & VB.Format(cdt1, "dd/MM/yy") & " To: " & VB.Format(cdt2, "dd/MM/yy")
        End If
		myform.Show()

		TotClsMtrlValue = 0
        RowNo = 1
        rwcnt = 0

        If qtype = 3 Then
            ' The # delimiters make p_Dt1 and p_Dt2 date literals, so they must already be in a
            ' form the database reads as dates. Rows sort by date and then by the numeric value of
            ' invno from position BSseries on. With BSseries 3, "AB9" gives 9 and "AB12" gives 12,
            ' so "AB9" comes first.
            strsql = "select pack.invno,pack.invdate,party.pname,party.address1,pack.transport,pack.gross,pack.lrno,pack.lrdate" & _
                    " from pack" & _
                    " left join party on pack.pcode=party.pcode" & _
                    " where pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # " & _
                    " order by invdate,val(mid(invno," & VB.LTrim(Str(BSseries)) & "))"

        ElseIf qtype = 1 Then
            ' qtype 1 keeps only invoices whose lrno is empty or null. It does not select lrno or
            ' lrdate, because the loop reads them only for qtype 2 and 3.
            strsql = "select pack.invno,pack.invdate,party.pname,party.address1,pack.transport,pack.gross" & _
                    " from pack" & _
                    " left join party on pack.pcode=party.pcode" & _
                    " where (pack.lrno='' or pack.lrno is null) and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # " & _
                    " order by invdate,val(mid(invno," & VB.LTrim(Str(BSseries)) & "))"

        ElseIf qtype = 2 Then
            ' qtype 2 is the opposite of qtype 1: only invoices that have a non-empty lrno. No
            ' branch sets strsql for any qtype other than 1, 2 or 3.
            strsql = "select pack.invno,pack.invdate,party.pname,party.address1,pack.transport,pack.gross,pack.lrno,pack.lrdate" & _
                    " from pack" & _
                    " left join party on pack.pcode=party.pcode" & _
                    " where (pack.lrno <>'' and pack.lrno is not null) and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # " & _
                    " order by invdate,val(mid(invno," & VB.LTrim(Str(BSseries)) & "))"
        End If

		If tbl.State = 1 Then tbl.Close()
		tbl.Open(strsql, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' A static cursor is opened, so RecordCount is a real count here.
        If tbl.RecordCount > 0 Then tbl.MoveFirst()
        s = ""
        at1 = ""
        amt1 = 0
		TotClsMtrlValue = 0
		TotClsStk = 0
        TotClsNetWT = 0
        totlorry = 0
        amt2 = 0

        Do While Not tbl.EOF
            rwcnt = 0
            ' Cells are filled left to right in the same order as the header columns. RowNo starts
            ' at 1, just below the header.
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, rwcnt, tbl.Fields("invno").Value)
            rwcnt = rwcnt + 1
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, rwcnt, tbl.Fields("invdate").Value)
            rwcnt = rwcnt + 1
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, rwcnt, tbl.Fields("transport").Value)
            rwcnt = rwcnt + 1
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, rwcnt, tbl.Fields("pname").Value)
            rwcnt = rwcnt + 1
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, rwcnt, tbl.Fields("address1").Value)
            rwcnt = rwcnt + 1
            ' Gross is shown with two decimals, for example 1234.5 becomes "1234.50".
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, rwcnt, VB.Format(Val(tbl.Fields("gross").Value), "########0.00"))
            rwcnt = rwcnt + 1

            ' amt1 holds the running gross sum that is shown in the total row.
            amt1 = amt1 + Val(tbl.Fields("gross").Value)

            If qtype = 2 Or qtype = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(RowNo, rwcnt, tbl.Fields("lrno").Value)
                rwcnt = rwcnt + 1
                ' ToString turns the date value into cell text.
                myform.MSHFlexGrid1.set_TextMatrix(RowNo, rwcnt, tbl.Fields("lrdate").Value.ToString)
            End If

            ' A row is added before the next record so the write at RowNo always has a row to land
            ' in.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            RowNo = RowNo + 1
            totlorry = totlorry + 1

            tbl.MoveNext()
        Loop

        ' A total row is added only when there are at least two records. With three records, rows
        ' 1 to 3 are filled and RowNo is 4, so the total goes in row 4.
        If totlorry > 1 Then

            ' Setting Row and Col selects that one cell so CellBackColor colours only it. This is
            ' repeated for the label in column 3 and the amount in column 5.
            myform.MSHFlexGrid1.Row = RowNo
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, 3, "Total:")
            myform.MSHFlexGrid1.Row = RowNo
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, 5, VB.Format(amt1, "########0.00"))

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            RowNo = RowNo + 1

        End If

		' The log entry gets the form caption and at most the first 200 characters of the heading.
		WriteUserlog(myform.Text, VB.Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

		' State 1 means the connection is open, so Close is called only on a connection that is
		' still open.
		If cn.State = 1 Then cn.Close()

	End Sub
End Class
