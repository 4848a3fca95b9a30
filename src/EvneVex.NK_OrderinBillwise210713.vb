' Fills the form's grid with a sale order report for the chosen parties and dates. It writes a
' header row, then for each party a yellow name row, one row per order and a bold subtotal row
' when the party has more than one order, and ends with a yellow grand total. A single pass over a
' static recordset, sorted by party name, date and serial, drives the report. The party sums are
' folded into grand sums whenever the name changes, and once more after the loop. A progress
' dialog opens on the first record and is polled on each later one.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
	
	''' <summary>
	''' p_Dt1 and p_Dt2 are placed directly inside # date literals, so they must be month-first
	''' text, such as the MM/dd/yyyy strings the Main routine passes. cdt1 and cdt2 only feed the
	''' captions. P_TPROD1 is a comma-separated pcode list spliced into IN (...).
	''' </summary>
	Public Sub NK_OrderinBillwise210713(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' Because errors are ignored, a failed field read or cell write is skipped and the report
		' continues with the next statement.
		On Error Resume Next
		
		
        Dim pmsErrorFile As New clsPmsErrorLog
		
		
		Dim newconnect As New ADODB.Connection
		newconnect.Open(constring)
		Dim I As Integer
		
		Dim CUR_PARTY As String
		Dim CUR_PROD As Double
		Dim CUR_QTY As Double
		Dim CUR_TAMT As Double
		Dim N As Integer
		Dim T_BLRE As Long
		Dim SQL As String
		Dim mtime As String
		Dim CUR_TOTAL As Double
		Dim CUR_SIZWQTY1 As Double
		Dim CUR_SIZWQTY2 As Double
		
		Dim rssby As New ADODB.Recordset
		
		' A letterformat of 0 shows the form; any other value builds the grid on a hidden form.
		If letterformat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		
		
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		
		myform.Text = "|| Sale Order Bill Wise Report ||"
		
		myform.Label3.Text = "Sale Order Bill Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " AS ON : " & Format(VB.Now.Date, "dd/MM/yy")
		
		' Row 0 is the fixed header and row 1 stays blank, since N starts at 2. From then on Rows
		' is kept at N + 1, so a spare row always exists at N before it is written.
		myform.MSHFlexGrid1.Rows = 3
		myform.MSHFlexGrid1.Fixedrows = 1
		
		myform.MSHFlexGrid1.set_Cols(10)
		
		I = 0
		' Alignment 1 is left-centre and 7 is right-centre, and widths are in twips. Columns 2 to
		' 5 hold numbers and are right-aligned.
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "ORD NO")
		myform.MSHFlexGrid1.set_ColWidth(I, 900)
		myform.MSHFlexGrid1.set_ColAlignment(I, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 1)
		
		I = I + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "PARTY / ORD DATE")
		myform.MSHFlexGrid1.set_ColWidth(I, 2500)
		myform.MSHFlexGrid1.set_ColAlignment(I, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 1)
		
		I = I + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "ITEMS")
		myform.MSHFlexGrid1.set_ColWidth(I, 1000)
		myform.MSHFlexGrid1.set_ColAlignment(I, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 7)
		
		I = I + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "AMT")
		myform.MSHFlexGrid1.set_ColWidth(I, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(I, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 7)
		
		I = I + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "OTHER ADJ")
		myform.MSHFlexGrid1.set_ColWidth(I, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(I, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 7)
		
		I = I + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "GROSS AMT")
		myform.MSHFlexGrid1.set_ColWidth(I, 1600)
		myform.MSHFlexGrid1.set_ColAlignment(I, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 7)
		
		I = I + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "REMARKS")
		myform.MSHFlexGrid1.set_ColWidth(I, 2500)
		myform.MSHFlexGrid1.set_ColAlignment(I, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 1)
		
		I = I + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "HEADER")
		myform.MSHFlexGrid1.set_ColWidth(I, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(I, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 1)
		
		I = I + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "FOOTER")
		myform.MSHFlexGrid1.set_ColWidth(I, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(I, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 1)
		
		I = I + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, I, "M ORDER NO")
		myform.MSHFlexGrid1.set_ColWidth(I, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(I, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 1)
		
		I = I + 1
		I = 0
		
		
		' The LEFT JOIN keeps orders whose pcode has no party row. Sorting by pname first is what
		' lets the loop detect a new party by comparing names.
		SQL = "SELECT OrderIn.*,party.pname FROM (OrderIn LEFT JOIN party ON party.pcode=OrderIn.pcode)WHERE ORDERIN.PCODE IN (" & P_TPROD1 & ")AND ORDERIN.[DATE]between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ORDER BY pname, ORDERIN.[DATE],ORDERIN.SNO"
		
        Dim cnt As Long
		Dim ggcnt As Long
		Dim cur_prdesc As String
		Dim mnarr As String
		Dim pmsProcess As Integer
		Dim superscript As String
		
		rssby = Nothing
		rssby = New ADODB.Recordset
		' A static cursor makes RecordCount available before the loop starts.
		rssby.Open(SQL, newconnect, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		
		If rssby.RecordCount > 0 Then

			rssby.MoveFirst()

			N = 2

            Dim tRows As Long

            tRows = rssby.RecordCount

			Do While rssby.EOF = False
				
				' AbsolutePosition is 1-based, so cnt equals 1 only on the first record, which is
				' when the progress dialog opens.
				superscript = CStr(rssby.AbsolutePosition)
                
				cnt = CLng(superscript)
				
				cur_prdesc = "Sale Order Bill Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				If Val(cnt) = 1 Then
					pmsProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", cur_prdesc)
				Else
					' A True status means the user cancelled. The method then returns with a
					' partial grid, no grand total and no log entry.
					If pmsProcessStatus(pmsProcess, "") = True Then
						rssby.Close()
						rssby = Nothing
						newconnect.Close()
						Exit Sub
					End If
				End If
				
				mtime = "Gathering Information....."

                mnarr = rssby.Fields("pname").Value

				' On the first record CUR_PARTY is still empty, so a party row is written. ggcnt
				' is 0 at that point, so no subtotal comes before it.
				If mnarr <> CUR_PARTY Then

					' A subtotal row appears only for parties with two or more orders; a single
					' order still flows into the grand sums below. For example, orders of 100 and
					' 250 give "TOTAL : 2" with 350.00 under AMT.
					If ggcnt > 1 Then

						' Row and col must be set first because CellFontBold styles only the
						' current cell, while set_TextMatrix takes explicit coordinates.
						myform.MSHFlexGrid1.Row = N
						myform.MSHFlexGrid1.col = 1
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(N, 1, "TOTAL : " & Val(ggcnt))
						
						myform.MSHFlexGrid1.col = 3
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(CUR_PROD), "#######0.00"))
						
						
						myform.MSHFlexGrid1.col = 4
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(N, 4, Format(Val(CUR_QTY), "#######0.00"))
						
						
						myform.MSHFlexGrid1.col = 5
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(CUR_TAMT), "#######0.00"))
						
						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						N = N + 1
					End If
					
					
					' Folds the finished party into the grand sums and resets it. CUR_PROD holds
					' the total column, CUR_QTY holds otheradj and CUR_TAMT holds gross.
					T_BLRE = T_BLRE + ggcnt
					ggcnt = 0
					CUR_TOTAL = CUR_TOTAL + CUR_PROD
					CUR_PROD = 0
					CUR_SIZWQTY1 = CUR_SIZWQTY1 + CUR_QTY
					CUR_QTY = 0
					CUR_SIZWQTY2 = CUR_SIZWQTY2 + CUR_TAMT
					CUR_TAMT = 0
					
					
					myform.MSHFlexGrid1.Row = N
					myform.MSHFlexGrid1.col = 1
					myform.MSHFlexGrid1.CellFontBold = True
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					myform.MSHFlexGrid1.set_TextMatrix(N, 1, rssby.Fields("pname").Value)
					
					' CellAlignment 7 right-aligns the party name cell.
					myform.MSHFlexGrid1.CellAlignment = 7
					
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
					N = N + 1
					
				End If
				
				CUR_PARTY = rssby.Fields("pname").Value
				
				' On a detail row, column 1 holds the order date because the party name sits on
				' its own row.
				I = 0
				myform.MSHFlexGrid1.set_TextMatrix(N, I, rssby.Fields("sno").Value)
				
				I = I + 1
				myform.MSHFlexGrid1.set_TextMatrix(N, I, Format(rssby.Fields("date").Value, "dd/MM/yy"))
				
				I = I + 1
				myform.MSHFlexGrid1.set_TextMatrix(N, I, Format(rssby.Fields("noofitem").Value, ""))
				I = I + 1
				myform.MSHFlexGrid1.set_TextMatrix(N, I, Format(rssby.Fields("total").Value, "######0.00"))
				
				I = I + 1
				' Each amount is added to its party sum right after its cell is written, so the
				' subtotals in columns 3, 4 and 5 match the detail columns.
				CUR_PROD = CUR_PROD + rssby.Fields("total").Value
				myform.MSHFlexGrid1.set_TextMatrix(N, I, Format(rssby.Fields("otheradj").Value, "#####0.00"))
				I = I + 1
				CUR_QTY = CUR_QTY + rssby.Fields("otheradj").Value
				myform.MSHFlexGrid1.set_TextMatrix(N, I, Format(rssby.Fields("gross").Value, "#####0.00"))
				I = I + 1
				CUR_TAMT = CUR_TAMT + rssby.Fields("gross").Value
				myform.MSHFlexGrid1.set_TextMatrix(N, I, rssby.Fields("narration").Value)
				
				I = I + 1
				myform.MSHFlexGrid1.set_TextMatrix(N, I, rssby.Fields("header").Value)
				
				I = I + 1
				myform.MSHFlexGrid1.set_TextMatrix(N, I, rssby.Fields("footer").Value)
				I = I + 1
				
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				N = N + 1
				' ggcnt counts the current party's orders and feeds both the subtotal test and
				' T_BLRE.
				ggcnt = ggcnt + 1
				
				
				rssby.MoveNext()
			Loop 
			' The loop flushes a party only when the next one starts, so the last party's subtotal
			' and fold-in are repeated here.
			If ggcnt > 1 Then
				
				
				myform.MSHFlexGrid1.Row = N
				myform.MSHFlexGrid1.col = 1
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(N, 1, "TOTAL : " & Val(ggcnt))
				
				myform.MSHFlexGrid1.col = 3
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(CUR_PROD), "#######0.00"))
				
				
				myform.MSHFlexGrid1.col = 4
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(N, 4, Format(Val(CUR_QTY), "#######0.00"))
				
				
				myform.MSHFlexGrid1.col = 5
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(CUR_TAMT), "#######0.00"))
				
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				N = N + 1
			End If
			
			
			T_BLRE = T_BLRE + ggcnt
			ggcnt = 0
			CUR_TOTAL = CUR_TOTAL + CUR_PROD
			CUR_PROD = 0
			CUR_SIZWQTY1 = CUR_SIZWQTY1 + CUR_QTY
			CUR_QTY = 0
			CUR_SIZWQTY2 = CUR_SIZWQTY2 + CUR_TAMT
			CUR_TAMT = 0
			
			
			'<Total>
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			' Together with the Rows increment above, this leaves one empty row between the last
			' party and the grand total.
			N = N + 1
			
			myform.MSHFlexGrid1.Row = N
			myform.MSHFlexGrid1.col = 1
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			' G TOTAL shows the count of all orders. Columns 3 to 5 show the grand sums of total,
			' otheradj and gross.
			myform.MSHFlexGrid1.set_TextMatrix(N, 1, "G TOTAL : " & Val(T_BLRE))
			
			myform.MSHFlexGrid1.col = 3
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(CUR_TOTAL), "#######0.00"))
			
			
			myform.MSHFlexGrid1.col = 4
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(N, 4, Format(Val(CUR_SIZWQTY1), "#######0.00"))
			
			
			myform.MSHFlexGrid1.col = 5
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(CUR_SIZWQTY2), "#######0.00"))
			
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			N = N + 1
			' Logs the caption and the first 200 characters of the heading; this happens only when
			' records were found.
			WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
			
			Call pmsCloseProcess(pmsProcess)
		End If
		
		' Cleanup runs for both empty and filled results. A recordset still open (State 1) is
		' closed before it is released.
		If Not IsNothing(rssby) = True Then
			If rssby.State = 1 Then rssby.Close()
			rssby = Nothing
		End If
		newconnect.Close()
		rssby = Nothing
		
		GC.Collect()
		
	End Sub
End Class
