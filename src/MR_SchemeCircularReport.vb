' Runs one query that pairs each sale line with the scheme lines it qualifies for, then walks the
' sorted result once, keeping running quantities and noting where each scheme line and outer name
' ends. Rows are gathered in memory with a matching list of bold flags and written to the form's
' grid in one pass at the end. SchemeCircularLine builds each scheme line's summary row from the
' values saved when that line first appears. The public entries only choose the title, the two
' layout flags and the filters.
Partial Public Class EvneVex
    ' Body shared by the scheme circular reports. For each scheme line (a product, or a whole group
    ' when the line's pno1 is 0) it totals the quantity sold inside both the report period and the
    ' scheme's own period, and sets it against the scheme quantity; the free products show once
    ' the target is reached. Rows go by company then party (partyFirst = False) or party then
    ' company. detail adds one row per invoice line above each scheme line's total. A group line
    ' counts the products of that group made by the scheme's own company.
    ' P_TCOM: company codes; P_Party: party codes; grpname: quoted group names (empty = all).
    Private Sub MR_SchemeCircularReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal title As String, ByVal detail As Boolean, ByVal partyFirst As Boolean, ByVal P_TCOM As String, ByVal P_Party As String, ByVal grpname As String, ByVal LoginOperator As String, ByVal letterformat As Integer)
        On Error Resume Next
        Dim sCn As New ADODB.Connection
        sCn.Open(constring)
        ' The first two columns are aliased oname and iname, so partyFirst can swap the outer and
        ' inner names without changing the loop. Sorting on them, then on scheme number, group and
        ' product number, keeps each scheme line's records together, and the break logic below
        ' depends on that.
        Dim cmq As String = "SELECT " & IIf(partyFirst, "prt.pname AS oname, compp.pname AS iname", "compp.pname AS oname, prt.pname AS iname") _
            & ", sc.sno, sc.spno, sc.sgroup, product.groupname, product.pname AS product, sc.schqty, sc.free1, sc.fqty1, sc.free2, sc.fqty2, sc.narration, sale.invno, sale.invdate, saledetail.quantity AS qty" _
            & " FROM ((((sale INNER JOIN saledetail ON sale.invno=saledetail.invno) INNER JOIN product ON saledetail.pno1=product.pno1) INNER JOIN party AS compp ON product.company=compp.pcode) INNER JOIN party AS prt ON sale.pcode=prt.pcode)," _
            & " (SELECT companyscheme.sno, companyscheme.pcode AS scomp, companyscheme.frmdate, companyscheme.todate, companyscheme.narration, companyschemedetail.pno1 AS spno, companyschemedetail.groupname AS sgroup, companyschemedetail.quantity AS schqty, prd1.pname AS free1, companyschemedetail.firstpno1qty AS fqty1, prd2.pname AS free2, companyschemedetail.secondpno1qty AS fqty2" _
            & " FROM ((companyscheme INNER JOIN companyschemedetail ON companyscheme.sno=companyschemedetail.sno) LEFT JOIN product AS prd1 ON companyschemedetail.firstpno1=prd1.pno1) LEFT JOIN product AS prd2 ON companyschemedetail.secondpno1=prd2.pno1) AS sc" _
            & " WHERE (sc.spno=product.pno1 OR (sc.spno=0 AND sc.sgroup=product.groupname AND sc.scomp=product.company)) AND saledetail.quantity>0" _
            & " AND sale.invdate BETWEEN ? AND ? AND sale.invdate BETWEEN sc.frmdate AND sc.todate AND compp.pcode IN (" & Rpt_Marks(Rpt_Items(P_TCOM)) & ")" _
            & IIf(P_Party <> "", " AND prt.pcode IN (" & Rpt_Marks(Rpt_Items(P_Party)) & ")", "") & IIf(grpname <> "", " AND product.groupname IN (" & Rpt_Marks(Rpt_Items(grpname)) & ")", "") _
            & " ORDER BY 1, 2, sc.sno, sc.sgroup, sc.spno, product.pname, sale.invdate, sale.invno"
        Dim rs As New ADODB.Recordset
        ' The values follow the order of the ? marks: the two report dates, then the company
        ' codes, the party codes and the group names.
        rs.Open(Rpt_CmdT(sCn, cmq, Rpt_MDY(p_Dt1), Rpt_MDY(p_Dt2), Rpt_Items(P_TCOM), Rpt_Items(P_Party), Rpt_Items(grpname)), sCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' When letterformat is 0 the form is shown. Any other value keeps it hidden while the grid
        ' is still filled.
        If letterformat = 0 Then myform.Show() Else myform.Hide()
        myform.Text = title
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, CSng(myform.Label3.Font.Size), Drawing.FontStyle.Bold)
        myform.Label3.Text = title & " From " & Format(cdt1, "dd/MM/yy") & " To  " & Format(cdt2, "dd/MM/yy")
        ' Inv No and Date columns only in the detail layout; d shifts the quantity columns.
        Dim d As Integer = IIf(detail, 2, 0)
        ' Without detail this gives 11 columns and with detail 13. The widths list must split into
        ' the same number of entries, because each column reads its width by index.
        Dim heads As String = IIf(partyFirst, "Party/Company", "Company/Party") & ",Group,Product" & IIf(detail, ",Inv No,Date", "") & ",Sale Qty,Scheme Qty,Diff Qty,Free Prod1,Free Qty,Free Prod2,Free Qty,Remarks"
        Dim widths As String = "2800,1600,2500" & IIf(detail, ",1000,1000", "") & ",1000,1100,1000,2000,900,2000,900,2500"
        Dim hd() As String = Split(heads, ",")
        Dim wd() As String = Split(widths, ",")

        ' Rows are gathered first (cells, bold flag) and written to the grid at the end.
        Dim lines As New List(Of Object())
        ' Runs in step with lines, holding one bold flag for each gathered row.
        Dim bolds As New List(Of Boolean)
        Dim cells() As Object
        ' prevO and prevKey stay Nothing until the first record, so no row is flushed and no total
        ' is written before any data.
        Dim prevO As String = Nothing, prevKey As String = Nothing, oName As String, key As String
        ' qty sums the current scheme line, oQty the current outer name, and gQty the whole
        ' report.
        Dim qty, oQty, gQty As Double
        Dim last() As Object = Nothing
        Dim rsm As Integer
        Do While Not rs.EOF
            ' The progress window opens on the first record. On each later record, if
            ' pmsProcessStatus returns True the sub exits at once and nothing reaches the grid.
            If rs.AbsolutePosition = 1 Then
                rsm = pmsSetProcess("Please Wait !!! Preparing Report.....", title)
            ElseIf pmsProcessStatus(rsm, "") = True Then
                Exit Sub
            End If
            oName = rs.Fields("oname").Value.ToString
            ' The key joins the outer name, the inner name, the scheme number, the product number
            ' and the group. Any change in these ends one scheme line.
            key = oName & "|" & rs.Fields("iname").Value & "|" & rs.Fields("sno").Value & "|" & rs.Fields("spno").Value & "|" & rs.Fields("sgroup").Value
            ' The finished scheme line is flushed before any outer total or header, so its row
            ' always falls inside its own outer block. It is bold only in the detail layout, where
            ' it sits below its invoice rows.
            If prevKey IsNot Nothing And key <> prevKey Then
                lines.Add(SchemeCircularLine(last, qty, d)) : bolds.Add(detail)
            End If
            ' The outer total carries only the summed quantity, placed in the Sale Qty column at 3
            ' + d.
            If prevO IsNot Nothing And oName <> prevO Then
                ReDim cells(hd.Length - 1) : cells(0) = "Total :" : cells(3 + d) = oQty
                lines.Add(cells) : bolds.Add(True)
                oQty = 0
            End If
            If oName <> prevO Then
                ReDim cells(hd.Length - 1) : cells(0) = oName
                lines.Add(cells) : bolds.Add(True)
            End If
            If key <> prevKey Then
                qty = 0
                ' For a group line (spno 0) the scheme's group is shown with a blank product.
                ' Otherwise the product's own group and name are shown. Items 3 to 8 keep the
                ' order SchemeCircularLine reads them in.
                last = New Object() {rs.Fields("iname").Value, IIf(Val(rs.Fields("spno").Value & "") = 0, rs.Fields("sgroup").Value, rs.Fields("groupname").Value), IIf(Val(rs.Fields("spno").Value & "") = 0, "", rs.Fields("product").Value), _
                    Val(rs.Fields("schqty").Value & ""), rs.Fields("free1").Value & "", Val(rs.Fields("fqty1").Value & ""), rs.Fields("free2").Value & "", Val(rs.Fields("fqty2").Value & ""), rs.Fields("narration").Value & ""}
            End If
            If detail Then
                ReDim cells(hd.Length - 1)
                cells(0) = rs.Fields("iname").Value : cells(1) = rs.Fields("groupname").Value : cells(2) = rs.Fields("product").Value
                ' Only in the detail layout are columns 3 to 5 Inv No, Date and Sale Qty, since d
                ' is then 2.
                cells(3) = rs.Fields("invno").Value : cells(4) = Format(rs.Fields("invdate").Value, "dd/MM/yyyy") : cells(5) = Val(rs.Fields("qty").Value & "")
                lines.Add(cells) : bolds.Add(False)
            End If
            ' The quantity is added after any flush, so a record that starts a new scheme line or
            ' name counts toward the new totals, not the finished ones.
            qty = qty + Val(rs.Fields("qty").Value & "")
            oQty = oQty + Val(rs.Fields("qty").Value & "")
            gQty = gQty + Val(rs.Fields("qty").Value & "")
            prevKey = key : prevO = oName
            rs.MoveNext()
        Loop
        rs.Close()
        ' After the last record, the last scheme line, its outer total and the grand total still
        ' have to be written. With no records only the heading row remains.
        If prevKey IsNot Nothing Then
            lines.Add(SchemeCircularLine(last, qty, d)) : bolds.Add(detail)
            ReDim cells(hd.Length - 1) : cells(0) = "Total :" : cells(3 + d) = oQty
            lines.Add(cells) : bolds.Add(True)
            ReDim cells(hd.Length - 1) : cells(0) = "Grand Total :" : cells(3 + d) = gQty
            lines.Add(cells) : bolds.Add(True)
        End If

        Dim g As Object = myform.MSHFlexGrid1
        ' The grid gets one fixed heading row plus one row for each gathered line.
        g.Rows = lines.Count + 1
        g.set_Cols(hd.Length)
        g.FixedRows = 1
        Dim r, c As Integer
        For c = 0 To hd.Length - 1
            g.set_TextMatrix(0, c, hd(c))
            g.set_ColWidth(c, CInt(wd(c)))
            ' Sale, scheme and diff quantities (3 + d to 5 + d) and both free quantities (7 + d, 9
            ' + d) align right. Without detail these are columns 3, 4, 5, 7 and 9.
            g.set_ColAlignment(c, IIf(c >= 3 + d And c <= 5 + d Or c = 7 + d Or c = 9 + d, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter))
        Next
        For r = 0 To lines.Count - 1
            For c = 0 To hd.Length - 1
                ' Cells left as Nothing are not written, so those grid cells stay blank.
                If Not IsNothing(lines(r)(c)) Then g.set_TextMatrix(r + 1, c, CStr(lines(r)(c)))
                If bolds(r) Then
                    ' Bold has to be set one cell at a time, by moving Row and Col onto each cell
                    ' of the row.
                    g.Row = r + 1 : g.Col = c : g.CellFontBold = True
                End If
            Next
        Next
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(rsm)
        sCn.Close()
    End Sub

    ' One scheme line's row: name, group, product, sale qty, scheme qty, diff (scheme - sold) and,
    ' when the target is reached (diff <= 0), the free products.
    Private Function SchemeCircularLine(ByVal last() As Object, ByVal qty As Double, ByVal d As Integer) As Object()
        ' The row is sized by d so its columns line up with the heading for either layout.
        Dim cells(11 + d) As Object
        cells(0) = last(0) : cells(1) = last(1) : cells(2) = last(2)
        ' diff is scheme quantity minus sold. For example, scheme 100 and sold 120 gives -20, so
        ' the target is met. Sold 80 gives 20, so it is not.
        cells(3 + d) = qty : cells(4 + d) = last(3) : cells(5 + d) = last(3) - qty
        If last(3) - qty <= 0 Then
            ' A free quantity is shown only when its free product has a name, so an empty product
            ' slot leaves both cells blank.
            cells(6 + d) = last(4) : cells(7 + d) = IIf(last(4) = "", "", last(5)) : cells(8 + d) = last(6) : cells(9 + d) = IIf(last(6) = "", "", last(7))
        End If
        ' The scheme narration fills the Remarks column whether or not the target is reached.
        cells(10 + d) = last(8)
        Return cells
    End Function
End Class
