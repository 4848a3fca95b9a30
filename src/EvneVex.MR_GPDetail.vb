' Builds an invoice detail report in the form's MSHFlexGrid1 grid. It reads the Godown and Product
' tables to lay out the columns: nine fixed columns, one column per product, and a GODOWN column
' when godowns exist. It then runs one union query that follows orders through quotations to sale
' lines and pack lines, and writes one grid row per result row. Each quantity is placed in its
' product's column through the itm_Brk lookup and added to tot_Qty, which fills a highlighted
' totals row at the end. One ADODB connection serves every query and is closed on each exit path.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Partial Public Class EvneVex
	''' <summary>
	''' p_Dt1 and p_Dt2 are spliced between # delimiters in the SQL, while cdt1 and cdt2 only feed
	''' the captions. P_TPROD1, P_TPROD7, G_TPROD2 and G_DWN2 are pasted into IN(...) clauses, so
	''' each must already be a valid comma-separated SQL list. trans picks how the product columns
	''' are chosen, and chkval switches quantities to case counts.
	''' </summary>
	Public Sub MR_GPDetail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal trans As Integer, ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal P_TPROD7 As String, ByVal P_TPROD8 As String, ByVal P_TPROD9 As String, ByVal chkval As Boolean, ByVal G_DWN1 As String, ByVal G_DWN2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		
		' With On Error Resume Next, a statement that fails (for example CDate on a null field) is
		' skipped and the next one runs, so a grid row can be left partly filled instead of
		' stopping the report.
		On Error Resume Next
		
		Dim v_cnt1 As Object
		Dim dgno, k, i1, k2, v_date1, i2, i, v_itmList As Object
		Dim v_dbl2, v_dbl, v_dbl3, v_dbl4 As Object
		Dim l2_cnt, v_RowPos As Object
		Dim cnt1 As Object
		
		Dim oError As New clsPmsErrorLog
		
		Dim Conn As New ADODB.Connection
		' This connection is shared by every query below and is closed on the no-product exit, the
		' cancel exit and the normal end.
		Conn.Open(constring)
		
		v_cnt1 = 0
		
		Dim v_cnt, v_row, j As Integer
		Dim i3, msgin As String
		Dim v_num, v_rowpos1 As Integer
		Dim v_Flg As Long
		Dim dt21, dt1, v_Ppartyname, v_PartyList As String
		Dim p_itm_Brk(), itm_Names() As String
		Dim p_rec As String
		
		Dim rs_tmpsale As New ADODB.Recordset
		Dim rsTMPDETAIL As New ADODB.Recordset
		Dim rs_godown As New ADODB.Recordset
		Dim RS_CMFIL As New ADODB.Recordset
		Dim rs_party As New ADODB.Recordset
		Dim rs_product As New ADODB.Recordset
		Dim rs_item_salecst As New ADODB.Recordset
		Dim rs_pack As New ADODB.Recordset
		Dim rs_inv_pack As New ADODB.Recordset
		Dim rscl As New ADODB.Recordset
		Dim rs_srsemp As New ADODB.Recordset
		Dim rs_sal As New ADODB.Recordset
		Dim rsInv20 As New ADODB.Recordset
		Dim rs_AudIt As New ADODB.Recordset
		Dim rs_divfil As New ADODB.Recordset
		Dim rs_srsexe As New ADODB.Recordset
		Dim rs_staff As New ADODB.Recordset
		Dim rs_saleTyp As New ADODB.Recordset
		Dim rs_trans As New ADODB.Recordset
		Dim rs_stax As New ADODB.Recordset
		Dim rs_rep As New ADODB.Recordset
		Dim RsTemp As New ADODB.Recordset
		Dim rs_grp As New ADODB.Recordset
		Dim rs_par As New ADODB.Recordset
		Dim RS_EXE As New ADODB.Recordset
		Dim RS_DISTRICT As New ADODB.Recordset
		Dim rsLRInfo As New ADODB.Recordset
		
		Dim itm_Brk(,) As Object
		Dim fields_name(8) As String
		Dim tot_Qty() As Double
		
		' When letterformat is 0 the form is shown; any other value hides it, but the grid is
		' still filled the same way.
		If letterformat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		myform.Text = "||Invoice Detail Report||"
		myform.Label3.Text = "Invoice Detail Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		
		rs_godown = Nothing
		rs_godown = New ADODB.Recordset
		' A static cursor is opened so that RecordCount returns the real row count, which decides
		' whether the godown column and the godown joins are used.
		rs_godown.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		If rs_godown.RecordCount > 0 Then
			
			dgno = 0
			dgno = rs_godown.RecordCount
		Else
			
			dgno = 0
		End If
		' The nine fixed headings fill fields_name(0) to fields_name(8), leaving v_cnt at 8, the
		' index of the QTY column.
		v_cnt = 0
		fields_name(v_cnt) = "INV DATE"
		v_cnt = v_cnt + 1
		fields_name(v_cnt) = "INV NO"
		v_cnt = v_cnt + 1
		fields_name(v_cnt) = "PARTY"
		v_cnt = v_cnt + 1
		fields_name(v_cnt) = "DISTRICT"
		v_cnt = v_cnt + 1
		fields_name(v_cnt) = "QRO NO"
		v_cnt = v_cnt + 1
		fields_name(v_cnt) = "QRO DATE"
		v_cnt = v_cnt + 1
		fields_name(v_cnt) = "MRO NO"
		v_cnt = v_cnt + 1
		fields_name(v_cnt) = "MRO DATE"
		v_cnt = v_cnt + 1
		fields_name(v_cnt) = "QTY"
		' When trans is 0, the product columns come from the Product table filtered only by group
		' and product lists. Otherwise only products that actually occur on sale or pack lines for
		' the chosen parties and dates are used.
		If trans = 0 Then 
			dt1 = "Select product.pname,Product.pno1,Product.noofcase from Product where Product.groupname IN(" & G_TPROD2 & ") and Product.PNO1 IN(" & P_TPROD7 & ") order by product.pname"
		Else
			dt1 = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno) " & _
" left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno" & _
" where saledetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
			dt21 = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno) " & _
" left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno" & _
" where packdetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & P_TPROD1 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
			' UNION removes duplicate products found in both sale and pack lines, and the single
			' ORDER BY sorts the combined list by name.
			dt1 = dt1 & " union " & dt21 & " order by product.pname "
		End If
		
		
		rs_product = Nothing
		rs_product = New ADODB.Recordset
		rs_product.Open(dt1, Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		
		' With k products, itm_Brk gets rows 0..k and fields_name is extended to index 10+k, which
		' holds every product heading plus GODOWN. For example, 3 products give product columns 9
		' to 11 and the godown column 12.
		If rs_product.RecordCount > 0 Then
			
			k = Val(rs_product.RecordCount)
			ReDim itm_Brk(k, 2)
			ReDim Preserve fields_name(v_cnt + 2 + k)
		Else
			' No products means no columns to fill, so the open recordsets and the connection are
			' closed before the main query runs.
			MsgBox("No Transaction Found!, Exiting")
			rs_product.Close()
			rs_godown.Close()
			Conn.Close()
			Exit Sub
		End If
		' k2 starts at 9 and is raised before each set_Cols, so after n products the grid has 9+n
		' columns. v_date1 keeps the first product column (9), and i2 ends one past the last
		' product column, so it is reduced after the loop.
		i1 = 0
		k2 = 9
		v_date1 = v_cnt + 1
		i2 = v_date1
		While Not rs_product.EOF
			v_cnt = v_cnt + 1
			k2 = k2 + 1
			myform.MSHFlexGrid1.set_Cols(k2)
			fields_name(v_cnt) = rs_product.Fields("pname").Value
			myform.MSHFlexGrid1.set_Colwidth(v_cnt, 2500)
			myform.MSHFlexGrid1.set_ColAlignment(v_cnt, 7)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(v_cnt, 7)
			
			' Column 0 of itm_Brk holds the grid column and column 1 holds the product's pno1.
			' Result rows are later matched on pno1 to find their column.
			itm_Brk(i1, 0) = v_cnt
			itm_Brk(i1, 1) = rs_product.Fields("pno1").Value
			i1 = i1 + 1
			i2 = i2 + 1
			rs_product.MoveNext()
		End While
		i2 = i2 - 1
		' tot_Qty is indexed by grid column, not by product order, and is sized up to the last
		' product column.
		ReDim tot_Qty(v_cnt)
		' The godown column comes after all product columns, and i keeps its index for the
		' row-filling loop.
		If Val(dgno) > 0 Then
			v_cnt = v_cnt + 1
			i = v_cnt
			
			myform.MSHFlexGrid1.set_Cols(v_cnt + 1)
			myform.MSHFlexGrid1.set_ColAlignment(v_cnt, 1)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(v_cnt, 1)
			myform.MSHFlexGrid1.set_Colwidth(v_cnt, 2000)
			fields_name(v_cnt) = "GODOWN"
			
		End If
		' Two rows are the header row and the first data row. v_cnt is re-read from the grid so
		' the heading loop covers exactly the columns the grid has.
		myform.MSHFlexGrid1.rows = 2
		v_cnt = myform.MSHFlexGrid1.get_Cols()
		For j = 0 To v_cnt - 1
			myform.MSHFlexGrid1.set_TextMatrix(0, j, fields_name(j).ToString)
		Next j
		
		myform.MSHFlexGrid1.set_ColAlignment(0, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
		
		myform.MSHFlexGrid1.set_ColAlignment(1, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
		
		myform.MSHFlexGrid1.set_Colwidth(2, 2500)
		myform.MSHFlexGrid1.set_ColAlignment(2, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
		
		myform.MSHFlexGrid1.set_ColAlignment(4, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
		
		myform.MSHFlexGrid1.set_ColAlignment(5, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
		
		myform.MSHFlexGrid1.set_ColAlignment(6, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
		
		myform.MSHFlexGrid1.set_ColAlignment(7, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
		
		myform.MSHFlexGrid1.set_ColAlignment(8, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
		myform.mshflexgrid1.fixedrows = 1
		' cnt1 refers to the same form object, so grid writes through cnt1 and through myform
		' reach the same control.
		cnt1 = myform
		j = 1
		p_rec = "purchaserate"
		v_PartyList = P_TPROD1
		p_itm_Brk = Split(P_TPROD1, ",")
		itm_Names = Split(v_itmList, ",")
		v_row = 1
		
		'PARTY INVOICE LINK QUOTATION ORDER
		v_Ppartyname = P_TPROD1
		dt1 = ""
		' Both halves follow orderin to quotation (cstr(orderin.sno) against QUOTATION.ORDERNO),
		' then to sale or pack through quotation.invno = lrno. Type1 is 1 for sale rows and 2 for
		' pack rows. With godowns, godownname is added as a column and filtered by G_DWN2.
		If Val(dgno) > 0 Then
			dt1 = " Select 1 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1," & _
"Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate,quotation.invno as qinv,quotation.invdate as qdate,godown.godownname " & _
" from (((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno) " & _
" left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno)" & _
" left join godown on saledetail.godownname=godown.godownname where saledetail.PNO1 IN(" & P_TPROD7 & ") and godown.godownname in (" & G_DWN2 & ") and PARTY.PCODE in(" & v_Ppartyname & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
" group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase ,sale.invno,sale.csno,sale.invdate,quotation.invno,quotation.invdate,godown.godownname  "
			' Pack output quantity is quantity + freequantity + repqty - convqty, summed per
			' group. pack.AUTOINC is aliased as csno so both halves share column names for UNION
			' ALL and the sort.
			dt21 = " Select 2 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1," & _
"Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.AUTOINC as csno,pack.invdate,quotation.invno as qinv,quotation.invdate as qdate,godown.godownname " & _
" from (((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno) " & _
" left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno)" & _
" left join godown on packdetail.godownname=godown.godownname where packdetail.PNO1 IN(" & P_TPROD7 & ") and godown.godownname in (" & G_DWN2 & ") and PARTY.PCODE in(" & v_Ppartyname & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
" group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase ,pack.invno,pack.AUTOINC,pack.invdate,quotation.invno,quotation.invdate,godown.godownname order by invdate,Type1,csno,orddate2,sno2"
			' The ORDER BY at the end of the second half sorts the whole UNION ALL result: by
			' invoice date, then sales before packs on the same date, then csno, order date and
			' order number.
			dt1 = dt1 & " union all " & dt21
		Else
			' These are the same two halves without the godown join or column, used when the
			' Godown table is empty.
			dt1 = " Select 1 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1," & _
"Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate,quotation.invno as qinv,quotation.invdate as qdate " & _
" from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno) " & _
" left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno where saledetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & v_Ppartyname & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
" group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase ,sale.invno,sale.csno,sale.invdate,quotation.invno,quotation.invdate  "
			
			dt21 = " Select 2 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1," & _
"Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.AUTOINC as csno,pack.invdate,quotation.invno as qinv,quotation.invdate as qdate " & _
" from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno) " & _
" left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno where packdetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & v_Ppartyname & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
" group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase ,pack.invno,pack.AUTOINC,pack.invdate,quotation.invno,quotation.invdate order by invdate,Type1,csno,orddate2,sno2"
			dt1 = dt1 & " union all " & dt21
		End If
		
		
		rs_tmpsale = Nothing
		rs_tmpsale = New ADODB.Recordset
		rs_tmpsale.Open(dt1, Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		j = 0
		v_dbl2 = ""
		v_dbl = ""
		v_dbl3 = ""
		v_dbl4 = ""
		
		' Grouping is per invoice and product, so an invoice with three products yields three grid
		' rows, each with a quantity only in its own product column.
		If rs_tmpsale.RecordCount > 0 Then
			
			Do While Not rs_tmpsale.EOF
				' The first record opens the progress display through pmsSetProcess. Every later
				' record checks pmsProcessStatus with that handle, and a True result closes
				' everything and leaves without the totals row.
				v_rowpos1 = CInt(rs_tmpsale.AbsolutePosition)
				v_Flg = v_rowpos1
				i3 = "INVOICE DETAIL REPORT From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				If Val(v_Flg) = 1 Then 
					v_num = pmsSetProcess("Please Wait !!! Preparing Report.....", i3)
				Else
					If pmsProcessStatus(v_num, "") = True Then
						rs_tmpsale.Close()
						rs_product.Close()
						rs_godown.Close()
						Conn.Close()
						Exit Sub
					End If
				End If
				
				msgin = "Gathering Information....."
				j = 0
				v_dbl2 = Format(CDate(rs_tmpsale.Fields("invdate").Value), "dd/MM/yy")
				' The IsDBNull test decides whether column 0 gets the formatted invoice date or a
				' blank.
				If Not IsDBNull(rs_tmpsale.Fields("invdate").Value) Then 
					cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, Format(rs_tmpsale.Fields("invdate").Value, "dd/MM/yy"))
				Else
					cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, "")
				End If
				v_dbl = Format(CDate(rs_tmpsale.Fields("invdate").Value), "dd/MM/yy")
				j = j + 1
				
				cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, rs_tmpsale.Fields("invNO").Value)
				
				j = j + 1
				cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, rs_tmpsale.Fields("PARTY").Value)

				j = j + 1
				If Not IsDBNull(rs_tmpsale.Fields("districtname").Value) Then 
					cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, rs_tmpsale.Fields("districtname").Value)
				End If
				
				j = j + 1
				cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, rs_tmpsale.Fields("qinv").Value)
				
				j = j + 1
				cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, Format(CDate(rs_tmpsale.Fields("qdate").Value), "dd/MM/yy"))

				j = j + 1
				' The "MRO NO" and "MRO DATE" columns are filled from orderin.refno and
				' orderin.validdate, which the query aliases as sno and orddate.
				cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, rs_tmpsale.Fields("Sno").Value)
				
				j = j + 1
				v_dbl3 = Format(CDate(rs_tmpsale.Fields("ORDDATE").Value), "dd/MM/yy")
				cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, Format(CDate(rs_tmpsale.Fields("ORDDATE").Value), "dd/MM/yy"))
				v_dbl4 = Format(CDate(rs_tmpsale.Fields("ORDDATE").Value), "dd/MM/yy")

				j = j + 1
				' In case mode the ordered quantity is divided by noofcase to three decimals; for
				' example, ORDQTY 120 with noofcase 24 shows "5.000". A zero or missing noofcase
				' shows "0.000" instead of dividing.
				If chkval Then
					If Val(rs_tmpsale.Fields("noofcase").Value) > 0 Then
						cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, Format(Val(rs_tmpsale.Fields("ORDQTY").Value.ToString) / Val(rs_tmpsale.Fields("noofcase").Value), "########0.000"))
					Else
						cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, "0.000")
					End If
				Else
					cnt1.MSHFlexGrid1.set_TextMatrix(v_row, j, Val(rs_tmpsale.Fields("ORDQTY").Value.ToString))
				End If
				j = j + 1
				
				' v_RowPos is reset on every pass, so it stays 0 when no itm_Brk row holds this
				' pno1.
				For l2_cnt = 0 To UBound(itm_Brk, 1)
					v_RowPos = 0
					If itm_Brk(l2_cnt, 1) = rs_tmpsale.Fields("pno1").Value Then
						v_RowPos = itm_Brk(l2_cnt, 0)
						Exit For
					End If
				Next l2_cnt
				' Product columns start at 9, so any match passes this test, while 0 (no match)
				' writes nothing and adds nothing to the totals.
				If v_RowPos > 6 Then
					If chkval Then
						If Val(rs_tmpsale.Fields("noofcase").Value) > 0 Then
							' For example, outQTY 48 with noofcase 24 writes "2.000" and adds 2 to
							' that column's total. When noofcase is 0 the cell shows "0.000" and
							' the total is left unchanged.
							cnt1.MSHFlexGrid1.set_TextMatrix(v_row, v_RowPos, Format(Val(rs_tmpsale.Fields("outQTY").Value) / Val(rs_tmpsale.Fields("noofcase").Value), "########0.000"))
							tot_Qty(v_RowPos) = tot_Qty(v_RowPos) + Val(Val(rs_tmpsale.Fields("outQTY").Value) / Val(rs_tmpsale.Fields("noofcase").Value))
						Else
							cnt1.MSHFlexGrid1.set_TextMatrix(v_row, v_RowPos, "0.000")
						End If
					Else
						cnt1.MSHFlexGrid1.set_TextMatrix(v_row, v_RowPos, rs_tmpsale.Fields("outQTY").Value)
						tot_Qty(v_RowPos) = tot_Qty(v_RowPos) + Val(rs_tmpsale.Fields("outQTY").Value)
					End If
				End If
				
				' The godown name is written into column i only when the GODOWN column was
				' created.
				If Val(dgno) > 0 Then
					If Not IsDBNull(rs_tmpsale.Fields("godownname").Value.ToString) Then
						cnt1.MSHFlexGrid1.set_TextMatrix(v_row, i, rs_tmpsale.Fields("godownname").Value.ToString)
					End If
				End If
				'
				v_row = cnt1.MSHFlexGrid1.rows
				cnt1.MSHFlexGrid1.rows = cnt1.MSHFlexGrid1.rows + 1
				
				rs_tmpsale.MoveNext()
			Loop 
		End If
		
		' The totals go one row further down. For example, two records fill rows 1 and 2, leave
		' row 3 blank and put TOTAL in row 4.
		v_row = cnt1.MSHFlexGrid1.rows
		
		cnt1.MSHFlexGrid1.rows = cnt1.MSHFlexGrid1.rows + 1
		cnt1.MSHFlexGrid1.row = v_row
		cnt1.MSHFlexGrid1.col = 2
		cnt1.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
		cnt1.MSHFlexGrid1.cellFontBold = True
		cnt1.MSHFlexGrid1.set_TextMatrix(v_row, 2, "TOTAL")
		' Only the product columns from v_date1 to i2 get totals, each highlighted and formatted
		' the same way as its data cells.
		While v_date1 <= i2
			
			cnt1.MSHFlexGrid1.row = v_row
			cnt1.MSHFlexGrid1.col = v_date1
			cnt1.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
			cnt1.MSHFlexGrid1.cellFontBold = True
			If chkval Then
				cnt1.MSHFlexGrid1.set_TextMatrix(v_row, v_date1, Format(Val(tot_Qty(v_date1)), "########0.000"))
			Else
				cnt1.MSHFlexGrid1.set_TextMatrix(v_row, v_date1, Val(tot_Qty(v_date1)))
			End If
			v_date1 = v_date1 + 1
		End While
		
		' Each recordset is closed only if its State is 1 (open). Ones never opened are simply
		' released.
		If Not IsNothing(rsLRInfo) Then
			If rsLRInfo.State = 1 Then
				rsLRInfo.Close()
			End If
			rsLRInfo = Nothing
		End If
		
		If Not IsNothing(rscl) Then
			If rscl.State = 1 Then
				rscl.Close()
			End If
			rscl = Nothing
		End If
		
		If Not IsNothing(rs_inv_pack) Then
			If rs_inv_pack.State = 1 Then
				rs_inv_pack.Close()
			End If
			rs_inv_pack = Nothing
		End If
		
		If Not IsNothing(rs_pack) Then
			If rs_pack.State = 1 Then
				rs_pack.Close()
			End If
			rs_pack = Nothing
		End If
		
		If Not IsNothing(rs_item_salecst) Then
			If rs_item_salecst.State = 1 Then
				rs_item_salecst.Close()
			End If
			rs_item_salecst = Nothing
		End If
		
		If Not IsNothing(rs_product) Then
			If rs_product.State = 1 Then
				rs_product.Close()
			End If
			rs_product = Nothing
		End If
		
		If Not IsNothing(rsTMPDETAIL) Then
			If rsTMPDETAIL.State = 1 Then
				rsTMPDETAIL.Close()
			End If
			rsTMPDETAIL = Nothing
		End If
		
		If Not IsNothing(rs_srsemp) Then
			If rs_srsemp.State = 1 Then
				rs_srsemp.Close()
			End If
			rs_srsemp = Nothing
		End If
		
		If Not IsNothing(rs_sal) Then
			If rs_sal.State = 1 Then
				rs_sal.Close()
			End If
			rs_sal = Nothing
		End If
		
		If Not IsNothing(rsInv20) Then
			If rsInv20.State = 1 Then
				rsInv20.Close()
			End If
			rsInv20 = Nothing
		End If
		
		If Not IsNothing(rs_AudIt) Then
			If rs_AudIt.State = 1 Then
				rs_AudIt.Close()
			End If
			rs_AudIt = Nothing
		End If
		
		If Not IsNothing(rs_divfil) Then
			If rs_divfil.State = 1 Then
				rs_divfil.Close()
			End If
			rs_divfil = Nothing
		End If
		
		If Not IsNothing(rs_staff) Then
			If rs_staff.State = 1 Then
				rs_staff.Close()
			End If
			rs_staff = Nothing
		End If
		
		If Not IsNothing(rs_srsexe) Then
			If rs_srsexe.State = 1 Then
				rs_srsexe.Close()
			End If
			rs_srsexe = Nothing
		End If
		
		If Not IsNothing(RS_DISTRICT) Then
			If RS_DISTRICT.State = 1 Then
				RS_DISTRICT.Close()
			End If
			RS_DISTRICT = Nothing
		End If
		
		If Not IsNothing(RS_EXE) Then
			If RS_EXE.State = 1 Then
				RS_EXE.Close()
			End If
			RS_EXE = Nothing
		End If
		
		If Not IsNothing(rs_saleTyp) Then
			If rs_saleTyp.State = 1 Then
				rs_saleTyp.Close()
			End If
			rs_saleTyp = Nothing
		End If
		
		If Not IsNothing(rs_par) Then
			If rs_par.State = 1 Then
				rs_par.Close()
			End If
			rs_par = Nothing
		End If
		
		If Not IsNothing(rs_grp) Then
			If rs_grp.State = 1 Then
				rs_grp.Close()
			End If
			rs_grp = Nothing
		End If
		
		If Not IsNothing(RsTemp) Then
			If RsTemp.State = 1 Then
				RsTemp.Close()
			End If
			RsTemp = Nothing
		End If
		
		If Not IsNothing(rs_rep) Then
			If rs_rep.State = 1 Then
				rs_rep.Close()
			End If
			rs_rep = Nothing
		End If
		
		If Not IsNothing(rs_stax) Then
			If rs_stax.State = 1 Then
				rs_stax.Close()
			End If
			rs_stax = Nothing
		End If
		
		If Not IsNothing(rs_trans) Then
			If rs_trans.State = 1 Then
				rs_trans.Close()
			End If
			rs_trans = Nothing
		End If
		
		cnt1 = Nothing
		If Not IsNothing(rs_tmpsale) Then
			If rs_tmpsale.State = 1 Then
				rs_tmpsale.Close()
			End If
			rs_tmpsale = Nothing
		End If
		
		' One more empty row is added below the totals row.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		
		' If the query returned no rows, pmsSetProcess was never called, so v_num is still 0 here.
		Call pmsCloseProcess(v_num)
		
		
		Conn.Close()
		
		rs_tmpsale = Nothing
		rsTMPDETAIL = Nothing
		RS_CMFIL = Nothing
		rs_product = Nothing
		rs_item_salecst = Nothing
		rs_pack = Nothing
		rs_inv_pack = Nothing
		rscl = Nothing
		rs_srsemp = Nothing
		rs_sal = Nothing
		rsInv20 = Nothing
		rs_AudIt = Nothing
		rs_divfil = Nothing
		rs_srsexe = Nothing
		rs_staff = Nothing
		rs_saleTyp = Nothing
		rs_trans = Nothing
		rs_stax = Nothing
		rs_rep = Nothing
		RsTemp = Nothing
		rs_grp = Nothing
		rs_par = Nothing
		RS_EXE = Nothing
		RS_DISTRICT = Nothing
		rsLRInfo = Nothing
		
		' A garbage collection is forced after all recordset and connection references have been
		' dropped.
		System.GC.Collect()
		
	End Sub

   
End Class
