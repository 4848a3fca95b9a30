' Builds a party-wise replace-out/replace-in register directly in the form's grid. One query
' unions grouped replaceout and replacein lines for the chosen parties and products, sorted so
' each party's outgoing lines come before its incoming ones. A single pass over the rows writes a
' yellow party heading, a bold type heading, one detail line per invoice and product, and a bold
' TOTAL when a type group ends. When a party ends, a summary block adds quantities out and in,
' case counts, balance quantity and a charge based on P_Rate. Breaks are only noticed when the
' next row's party or type differs, so the last group and party are closed after the loop.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
	
	
	''' <summary>
	''' p_Dt1 and p_Dt2 go into the query text unchanged, so they must already read as dates inside
	''' #...#. cdt1 and cdt2 only feed the heading and label text. P_TCOM and P_TPROD1 are pasted
	''' into IN (...) as they stand, so each must be a ready comma-separated list of numeric codes.
	''' </summary>
	Public Sub Sk_RplInOutReport_071009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal P_TCOM As Object, ByVal P_TPROD1 As Object, ByVal P_Rate As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' Any failing statement is skipped silently from here on; the query open further down is
		' the only step that checks Err itself.
		On Error Resume Next
		Dim MyLog As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		cn.Open(constring)
		
		Dim strsql1 As String
		Dim strsql2 As String
		Dim strsql As String
		Dim strcom1 As String
		Dim strcom2 As String
		Dim StrProdName As String
		Dim StrCurryear As String
		Dim strsnam As String
		Dim strdt As String
        Dim STrVal As Object
		Dim strval1 As String
		Dim strval2 As String
		Dim strcom As String
		Dim RecCnt As Integer
		Dim TotRec As Long
		Dim CurRec As Long
		Dim I As Integer
		Dim TRR As Integer
		Dim j As Integer
		Dim K As Integer
		Dim flage2 As Boolean
		Dim Fcom As String
		Dim Frow As Integer
		Dim LSEQNO As Object
		Dim LCOM As String
		Dim cntrow1 As Integer
		Dim cntrow2 As Integer
		Dim ProcVar As Integer
		Dim TSec As Object
		Dim Qty0 As Double
		Dim Amt0 As Double
		Dim Qty1 As Double
		Dim Amt1 As Double
		Dim Qty2 As Double
		Dim Amt2 As Double
		Dim t_Recamt As Double
		Dim CSAMT As String
		Dim cSQty As String
		
		Dim Qty2in As Double
		Dim Qty2out As Double
		Dim cnop As Double
        Dim strpack2 As String
		Dim cnrep As Double
        Dim csrep As String
		Dim D_PACK As String
		Dim P_PACK As String
		Dim CNocase As String
		Dim tcase As Double
		Dim Dpack As Double
		Dim striptype As String
		Dim t_Qty As Double
		Dim t_amt As Double
		Dim RecCnt1 As Integer
		Dim t_RecQty As Double
		Dim t_Recamt1 As Double
		Dim d_pqty As Double
		Dim d_pqty1 As Double
		Dim Dpackprod As String
		Dim Dpack2 As String
		Dim nCase As Object
		Dim nCre As String
		Dim nSale As String
		Dim rs As New ADODB.Recordset
		Dim rs1 As New ADODB.Recordset
        Dim Cst As Double
        Dim cbal As Double
		Dim Tcharge As Double
		Dim tamt As Double
		Dim Bal As Double
		Dim Pno As String
		myform.MSHFlexGrid1.Clear()
		' Two rows give the header plus a blank row 1, so the first party heading lands on row 2.
		myform.MSHFlexGrid1.Rows = 2
		myform.MSHFlexGrid1.set_Cols(8)
		myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME / REF NO")
		myform.MSHFlexGrid1.set_ColWidth(0, 3000)
		myform.MSHFlexGrid1.set_ColAlignment(0, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
		myform.MSHFlexGrid1.set_ColAlignment(1, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 2, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
		myform.MSHFlexGrid1.set_ColAlignment(2, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 3, "QTY")
		myform.MSHFlexGrid1.set_ColWidth(3, 1000)
		myform.MSHFlexGrid1.set_ColAlignment(3, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 4, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(4, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 5, "NO OF CASE")
		myform.MSHFlexGrid1.set_ColWidth(5, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(5, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

		myform.MSHFlexGrid1.set_TextMatrix(0, 6, "D PACK")
		myform.MSHFlexGrid1.set_ColWidth(6, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(6, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

		myform.MSHFlexGrid1.set_TextMatrix(0, 7, "P CODE")
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(7, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

		' The WHERE reads as date and party AND (Pno1 OR saleableno in the product list), because
		' And binds tighter than Or and the date and party tests are repeated on both sides. Type1
		' '1' marks outgoing lines.
		strsql1 = "SELECT 'RPL-OUT' As Type,'1' As Type1, party.pname As Party, replaceout.invno As Invno, " & "  replaceout.invdate As Invdate  , product.pname As Product, Sum(replaceoutdetail.quantity) AS Qty, Sum(replaceoutdetail.amount) AS Amt, product.noofcase As NCase, product.DPack As DPack, product.pack2 As Pack2, product.pno As Pno FROM ((replaceout INNER JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1) INNER JOIN party ON replaceout.pcode = party.pcode Where Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pcode In (" & P_TCOM & ") And Val(Product.Pno1) In (" & P_TPROD1 & ") Or Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pcode In (" & P_TCOM & ") And Val(Product.saleableno) In (" & P_TPROD1 & ") GROUP BY party.pname, replaceout.invno, replaceout.invdate, product.pname, product.noofcase, product.DPack, product.pack2, product.pno"
		
		' Same shape as the out query, with credit number and date aliased to Invno and Invdate so
		' the UNION lines up. Type1 '2' marks incoming lines, so sorting by Type1 puts RPL-OUT
		' before RPL-IN within a party.
		strsql2 = "SELECT 'RPL-IN' As Type ,'2' As Type1, party.pname As Party, replacein.creditno As Invno, replacein.creditdate As Invdate, product.pname As Product, Sum(replaceindetail.quantity) AS Qty, " & " Sum(replaceindetail.amount) AS  Amt, product.noofcase As NCase, product.DPack As DPack, product.pack2 As Pack2, product.pno As Pno FROM (replacein INNER JOIN (replaceindetail INNER JOIN product ON replaceindetail.pno1 = product.pno1) ON replacein.creditno = replaceindetail.creditno) INNER JOIN party ON replacein.pcode = party.pcode Where Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pcode In (" & P_TCOM & ") And Val(Product.Pno1) In (" & P_TPROD1 & ") Or Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pcode In (" & P_TCOM & ") And Val(Product.saleableno) In (" & P_TPROD1 & ") GROUP BY party.pname, replacein.creditno, replacein.creditdate, product.pname, product.noofcase, product.DPack, product.pack2, product.pno"
		 
		rs = Nothing
		rs = New ADODB.Recordset
		' Err is cleared first so that a non-zero Err.Number after the open can only come from
		' this query.
		Err.Clear()
		' A static cursor is used so that RecordCount and AbsolutePosition hold real values for
		' the loop below.
		rs.Open("" & strsql1 & " UNION " & strsql2 & " Order By Party,Type1,Invdate,Invno,Product", cn, ADODB.CursorTypeEnum.adOpenStatic)
		If Err.Number <> 0 Then
			MsgBox(Err.Description)
			If cn.State = 1 Then cn.Close()
			Exit Sub
		End If
		
		RecCnt = rs.RecordCount
		If RecCnt > 0 Then
			TotRec = rs.RecordCount
			Do While Not rs.EOF
				RecCnt1 = rs.AbsolutePosition
				CurRec = RecCnt1
				strsnam = "Party Wise Rpl-In/Out From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				' The progress display is opened on the first record; on each later record its
				' status is polled.
				If Val(CurRec) = 1 Then
					ProcVar = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", strsnam)
				Else
					' If the status call returns True, the report stops at once and the form is
					' neither titled nor shown.
					If SK_ModGlobal.pmsProcessStatus(ProcVar, "") = True Then
						If rs.State = 1 Then rs.Close()
						cn.Close()
						Exit Sub
					End If
				End If
				strdt = "Gathering Information....."
				Fcom = rs.Fields("Party").Value
				' A new party first closes the previous party's last type group and then its
				' summary block. strcom is empty before the first row, so the first row always
				' comes here.
				If Fcom <> strcom Then
					If I > 1 Then
						Frow = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = Frow + 1
						myform.MSHFlexGrid1.Row = Frow
						myform.MSHFlexGrid1.Col = 0
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "TOTAL")
						myform.MSHFlexGrid1.Row = Frow
						myform.MSHFlexGrid1.Col = 3
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(Frow, 3, Format(Val(Qty0), "########0.0###"))
						myform.MSHFlexGrid1.Row = Frow
						myform.MSHFlexGrid1.Col = 4
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(Frow, 4, Format(Val(Amt0), "########0.00"))
						myform.MSHFlexGrid1.Row = Frow
						myform.MSHFlexGrid1.Col = 5
						myform.MSHFlexGrid1.CellFontBold = True
						If Val(Qty1) > 0 Then
							myform.MSHFlexGrid1.set_TextMatrix(Frow, 5, Val(Qty1))
						End If
						myform.MSHFlexGrid1.Row = Frow
						myform.MSHFlexGrid1.Col = 6
						myform.MSHFlexGrid1.CellFontBold = True
						If Val(Qty2) > 0 Then
							myform.MSHFlexGrid1.set_TextMatrix(Frow, 6, Val(Qty2))
						End If
						
					End If
					' TRR counts every row of the previous party. It is still 0 on the very first
					' row, so no summary is written before the first party.
					If TRR > 0 Then
						Frow = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = Frow + 1
						Frow = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = Frow + 1
						' The first added row is left blank as a spacer; the label goes on the
						' second.
						myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "TOTAL QTY OUT")
						myform.MSHFlexGrid1.Row = Frow
						myform.MSHFlexGrid1.Col = 0
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Format(Val(Qty2out), "########0.0###"))

                        Frow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Frow + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "TOTAL QTY IN")
                        myform.MSHFlexGrid1.Row = Frow
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        ' The figure in brackets is d_pqty1, the party's incoming quantity
                        ' multiplied by each product's Pack2. The same bracketed figure is
                        ' repeated on the next two lines.
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Format(Val(Qty2in), "########0.0###") & " (" & Format(Val(d_pqty1), "########0.0###") & ")")

                        Frow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Frow + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "NO OF CASES")
                        ' Amt2 and Amt1 are party-level running sums of the case and D. PACK
                        ' columns, unlike Qty1 and Qty2, which reset with each type group.
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Val(Amt2) & " (" & Format(Val(d_pqty1), "########0.0###") & ")")

                        Frow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Frow + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "D. PACK")
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Val(Amt1) & " (" & Format(Val(d_pqty1), "########0.0###") & ")")

                        Frow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Frow + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "BALANCE QTY")
                        myform.MSHFlexGrid1.Row = Frow
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        ' Outgoing quantity minus the Pack2-weighted incoming quantity. For
                        ' example, 100 out and 3 in with Pack2 12 gives 100 - 36 = 64.
                        cbal = Val(t_Qty) - Val(d_pqty1)
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Format(Val(cbal), "########0.0###"))

                        Frow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Frow + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "TOTAL CHARGE")
                        myform.MSHFlexGrid1.Row = Frow
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        ' Only incoming quantity is charged. For example, 3 in at a P_Rate of 5
                        ' gives 15.
                        Tcharge = Val(Qty2in) * Val(P_Rate)
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Format(Val(Tcharge), "########0.0###"))

                        Frow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Frow + 1
                    End If
                    ' The party heading row is highlighted in yellow. Every party-level and
                    ' group-level counter is reset after it, which also clears strval2 so the next
                    ' row always opens a type heading.
                    Frow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Frow + 1
                    myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, rs.Fields("Party").Value)
                    myform.MSHFlexGrid1.Row = Frow
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    I = 0
                    Qty0 = 0
                    Amt0 = 0
                    Qty1 = 0
                    Qty2 = 0
                    strval1 = ""
                    strval2 = ""
                    TRR = 0
                    Qty2out = 0
                    Qty2in = 0
                    t_Qty = 0
                    d_pqty1 = 0
                    Amt2 = 0
                    Amt1 = 0
                End If
                strcom = rs.Fields("Party").Value
                strval1 = rs.Fields("Type").Value
                ' A new type within the same party closes the previous type group with a TOTAL
                ' line before writing the new type heading.
                If strval1 <> strval2 Then
                    If I > 1 Then
                        Frow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Frow + 1
                        myform.MSHFlexGrid1.Row = Frow
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "TOTAL")
                        myform.MSHFlexGrid1.Row = Frow
                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 3, Format(Val(Qty0), "########0.0###"))
                        myform.MSHFlexGrid1.Row = Frow
                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(Frow, 4, Format(Val(Amt0), "########0.00"))

                        If Val(Qty1) > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(Frow, 5, Val(Qty1))
                        End If

                        myform.MSHFlexGrid1.Row = Frow
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.CellFontBold = True

                        myform.MSHFlexGrid1.Row = Frow
                        myform.MSHFlexGrid1.Col = 6
                        myform.MSHFlexGrid1.CellFontBold = True
                        If Val(Qty2) > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(Frow, 6, Val(Qty2))
                        End If

                    End If
                    Frow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Frow + 1
                    myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, rs.Fields("Type").Value)
                    myform.MSHFlexGrid1.Row = Frow
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    ' Only the group counters reset here; the party totals keep running until the
                    ' party changes.
                    I = 0
                    Qty0 = 0
                    Amt0 = 0
                    Qty1 = 0
                    Qty2 = 0
                End If
                strval2 = rs.Fields("Type").Value

                Frow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Frow + 1
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, rs.Fields("Invno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Format(rs.Fields("Invdate").Value, "dd/MM/yy"))
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 2, rs.Fields("Product").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 3, Format(rs.Fields("Qty").Value, "########0.0###"))
                ' Totals are summed from the formatted cell text, so each quantity is first
                ' rounded to at most four decimals.
                Qty0 = Val(Qty0) + Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 3))
                ' Outgoing rows feed both the out total and t_Qty, the base of BALANCE QTY.
                ' Incoming rows feed the in total and the Pack2-weighted d_pqty1.
                If rs.Fields("Type1").Value = 1 Then
                    Qty2out = Val(Qty2out) + Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 3))
                    t_Qty = Val(t_Qty) + Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 3))
                ElseIf rs.Fields("Type1").Value = 2 Then
                    Qty2in = Val(Qty2in) + Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 3))
                    csrep = rs.Fields("Pack2").Value & ""
                    ' For example, 3 in with Pack2 12 adds 36 to d_pqty1. A null Pack2 becomes an
                    ' empty string, which gives 0.
                    d_pqty = (Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 3)) * Val(csrep))
                    d_pqty1 = Val(d_pqty1) + Val(d_pqty)
                End If

                myform.MSHFlexGrid1.set_TextMatrix(Frow, 4, Format(rs.Fields("Amt").Value, "########0.00"))
                Amt0 = Val(Amt0) + Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 4))

                ' A null product number is shown as a single space.
                If Not IsDBNull(rs.Fields("Pno").Value) Then
                    Pno = rs.Fields("Pno").Value
                Else
                    Pno = " "
                End If
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 7, Pno)

                ' NCase is read only for incoming rows, so outgoing rows keep Cst at 0 and show 0
                ' in the case columns.
                If rs.Fields("Type1").Value = 2 Then
                    nCre = rs.Fields("Ncase").Value & ""
                Else
                    nCre = ""
                End If
                nSale = rs.Fields("DPack").Value & ""
                strpack2 = rs.Fields("Pack2").Value
                Cst = 0
                tamt = 0
                ' Cases are quantity divided by NCase, rounded to two decimals through Format. For
                ' example, 120 with NCase 24 gives 5.00.
                If Val(nCre) > 0 Then
                    If Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 3)) > 0 Then
                        Cst = Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 3)) / Val(nCre)
                    End If
                    Cst = Format(Val(Cst), "########0.00")
                End If
                ' D. PACK is cases divided by DPack, truncated by Fix. For example, 5.00 with
                ' DPack 2 gives 2.5, which becomes 2. If DPack is 0 or null, neither case column
                ' is written, even when NCase is set.
                If Val(nSale) > 0 Then
                    If Val(Cst) > 0 Then
                        tamt = Val(Cst) / Val(nSale)
                    End If
                    tamt = Fix(Val(tamt))
                    tamt = Format(Val(tamt), "########0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(Frow, 5, Val(Cst))
                    ' Column 5 feeds both Qty1, the group TOTAL, and Amt2, the party NO OF CASES.
                    ' Both are re-rounded to two decimals after each addition.
                    Qty1 = Val(Qty1) + Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 5))
                    Qty1 = Format(Val(Qty1), "########0.00")
                    Amt2 = Val(Amt2) + Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 5))
                    Amt2 = Format(Val(Amt2), "########0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(Frow, 6, Val(tamt))
                    ' Column 6 feeds Qty2, the group total, and Amt1, the party D. PACK total.
                    Qty2 = Val(Qty2) + Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 6))
                    Amt1 = Val(Amt1) + Val(myform.MSHFlexGrid1.get_TextMatrix(Frow, 6))
                End If


                I = I + 1
                TRR = TRR + 1
                rs.MoveNext()
			Loop 
			If Not IsNothing(rs) Then
				If rs.State = 1 Then rs.Close()
				rs = Nothing
			End If

			' The loop only closes a group when the next row differs, so the last type group is
			' totalled here with the same I > 1 rule.
			If I > 1 Then
				Frow = myform.MSHFlexGrid1.Rows
				myform.MSHFlexGrid1.Rows = Frow + 1

				myform.MSHFlexGrid1.Row = Frow
				myform.MSHFlexGrid1.Col = 0
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "TOTAL")
				myform.MSHFlexGrid1.Row = Frow
				myform.MSHFlexGrid1.Col = 3
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(Frow, 3, Format(Val(Qty0), "########0.0###"))
				myform.MSHFlexGrid1.Row = Frow
				myform.MSHFlexGrid1.Col = 4
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(Frow, 4, Format(Val(Amt0), "########0.00"))
				myform.MSHFlexGrid1.Row = Frow
				myform.MSHFlexGrid1.Col = 5
				myform.MSHFlexGrid1.CellFontBold = True
				If Val(Qty1) > 0 Then
					myform.MSHFlexGrid1.set_TextMatrix(Frow, 5, Val(Qty1))
				End If
				myform.MSHFlexGrid1.Row = Frow
				myform.MSHFlexGrid1.Col = 6
				myform.MSHFlexGrid1.CellFontBold = True
				If Val(Qty2) > 0 Then
					myform.MSHFlexGrid1.set_TextMatrix(Frow, 6, Val(Qty2))
				End If
				
			End If

            ' This is the last party's summary, matching the block inside the loop but without the
            ' trailing blank row, which the next line adds instead.
            If TRR > 0 Then
                Frow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Frow + 1
                Frow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Frow + 1
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "TOTAL QTY OUT")
                myform.MSHFlexGrid1.Row = Frow
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Format(Val(Qty2out), "########0.0###"))

                Frow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Frow + 1
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "TOTAL QTY IN")
                myform.MSHFlexGrid1.Row = Frow
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Format(Val(Qty2in), "########0.0###") & " (" & Format(Val(d_pqty1), "########0.0###") & ")")

                Frow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Frow + 1
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "NO OF CASES")
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Val(Amt2) & " (" & Format(Val(d_pqty1), "########0.0###") & ")")

                Frow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Frow + 1
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "D. PACK")
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Val(Amt1) & " (" & Format(Val(d_pqty1), "########0.0###") & ")")

                Frow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Frow + 1
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "BALANCE QTY")
                myform.MSHFlexGrid1.Row = Frow
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                cbal = Val(t_Qty) - Val(d_pqty1)
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Format(Val(cbal), "########0.0###"))

                Frow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Frow + 1
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 0, "TOTAL CHARGE")
                myform.MSHFlexGrid1.Row = Frow
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                Tcharge = Val(Qty2in) * Val(P_Rate)
                myform.MSHFlexGrid1.set_TextMatrix(Frow, 1, Format(Val(Tcharge), "########0.0###"))
            End If
		End If
		' One blank row closes the grid. It is added even when the query returned no rows.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		myform.MSHFlexGrid1.FixedRows = 1
		' Selects row 1, the blank row kept under the header since the grid was set up.
		myform.MSHFlexGrid1.Row = 1
		myform.MSHFlexGrid1.Col = 0
		myform.Text = "Party Wise Rpl-In/Out"
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		myform.Label3.Text = ("Party Wise Rpl-In/Out From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy"))
		' This runs even when no record opened the progress display, in which case ProcVar is
		' still 0.
		SK_ModGlobal.pmsCloseProcess(ProcVar)
		' The log entry takes the form caption and at most the first 200 characters of the heading
		' label.
		Call SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		' A letterformat of 0 shows the form; any other value keeps it hidden after it is filled.
		If letterformat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		cn.Close()
		rs = Nothing
		rs1 = Nothing
		' The connection is closed and both recordset references are dropped before a garbage
		' collection is requested.
		Call System.GC.Collect()
	End Sub
	
End Class
