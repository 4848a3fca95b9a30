' Builds a product-wise shortage and surplus register for a date range in the grid of the form
' passed in, reading through its own ADODB connection. It first gathers the distinct products that
' have shortage or surplus entries in the range. For each product it runs two sum queries and
' writes a row with shortage, surplus and the difference, keeping running column totals. A yellow
' total row is added when more than one product was written. A progress dialog opened on the first
' product can cancel the report on later ones; at the end the action goes to the user log and the
' dialog is closed.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
	
	''' <summary>
	''' cdt1 and cdt2 only feed the displayed titles, while p_Dt1 and p_Dt2 are pasted between #
	''' delimiters in every query, so they must already be date text the database accepts. A
	''' letterformat of 0 shows the form; any other value hides it.
	''' </summary>
	Public Sub Sk_ShortageSurplusProductwisesub(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
				'Variables For Field Qty, Amt & TotalRows....
				
				On Error Resume Next
				
				Dim ErrorLog As New clsPmsErrorLog
				Dim cn As New ADODB.Connection
				cn.Open(constring)
				' d1/d4 hold the current product's shortage quantity and amount, d2/d5 the surplus
				' ones, and d3/d6 shortage minus surplus.
				Dim d1, d2, d3, d4, d5, d6 As Double
				' Running column totals matching d1 to d6: d11 shortage qty, d12 surplus qty, d13
				' qty difference, d14 shortage amt, d15 surplus amt, d16 amt difference. As locals
				' they start at zero on each call.
				Dim d11, d12, d13, d14, d15, d16 As Double
				Dim r, RecCnt As Integer
				Dim i, Cnt As Long
				Dim Rw, StatusMsg, Rowcnt As Integer
				Dim RPN3, RPN, RPN4, Stitle As String
				Dim MyArr(7) As String
				Dim rs2 As New ADODB.Recordset, rs3 As New ADODB.Recordset
				
				If letterformat = 0 Then
					myform.Show()
				Else
					myform.Hide()
				End If
				myform.Label3.Font = New System.Drawing.Font(CStr(myform.Label3.Font.name), CSng(myform.Label3.Font.size), FontStyle.Bold)
				myform.Label3.Text = "Shortage Surplus Register (Product Wise) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				myform.Text = "|| Shortage / Surplus Register (Product Wise) Accounts Special ||"
				
				' Setting rows to 1 drops rows from any earlier run and keeps only the header row.
				myform.MSHFlexGrid1.rows = 1
				myform.MSHFlexGrid1.Set_cols(7)
				myform.MSHFlexGrid1.set_ColWidth(0, 3000)
				myform.MSHFlexGrid1.set_ColWidth(1, 1600)
				myform.MSHFlexGrid1.set_ColWidth(2, 1500)
				myform.MSHFlexGrid1.set_ColWidth(3, 1400)
				myform.MSHFlexGrid1.set_ColWidth(4, 1500)
				myform.MSHFlexGrid1.set_ColWidth(5, 1000)
				myform.MSHFlexGrid1.set_ColWidth(6, 1500)
				myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
				myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
				myform.MSHFlexGrid1.set_ColAlignment(0, 1)
				myform.MSHFlexGrid1.set_TextMatrix(0, 1, "SHORTAGE(Q)")
				myform.MSHFlexGrid1.set_ColAlignment(1, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
				myform.MSHFlexGrid1.set_TextMatrix(0, 2, "AMT")
				myform.MSHFlexGrid1.set_ColAlignment(2, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
				myform.MSHFlexGrid1.set_TextMatrix(0, 3, "SURPLUS(Q)")
				myform.MSHFlexGrid1.set_ColAlignment(3, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
				myform.MSHFlexGrid1.set_TextMatrix(0, 4, "AMT")
				myform.MSHFlexGrid1.set_ColAlignment(4, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
				myform.MSHFlexGrid1.set_TextMatrix(0, 5, "DIFF(Q)")
				myform.MSHFlexGrid1.set_ColAlignment(5, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
				myform.MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")
				myform.MSHFlexGrid1.set_ColAlignment(6, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
				
				' Each query lists products with at least one detail line in the range. The Union
				' removes duplicates, so a product with both shortage and surplus appears once,
				' ordered by name.
				RPN4 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno From Shortage,Shortagedetail,Product Where Shortage.Invno = Shortagedetail.Invno And Shortagedetail.Pno1 = Product.Pno1 And Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
				RPN3 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno From Surplus,Surplusdetail,Product Where Surplus.Invno = Surplusdetail.Invno And Surplusdetail.Pno1 = Product.Pno1 And Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
				
				rs3 = Nothing
				rs3 = New ADODB.Recordset
				' A static cursor gives a real RecordCount and AbsolutePosition, which the row
				' count and the progress logic rely on.
				rs3.Open(RPN4 & " Union " & RPN3 & " Order By Product", cn, ADODB.CursorTypeEnum.adOpenStatic)
				
				Rowcnt = rs3.RecordCount
				
				If Rowcnt > 0 Then
					Do While Not rs3.EOF
						' AbsolutePosition is 1 on the first record, so that pass creates the
						' progress dialog and every later pass polls it.
						Rw = rs3.AbsolutePosition
						Cnt = Rw
						Stitle = "Shortage Surplus Report (Product Wise) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

						If Val(Cnt) = 1 Then
							StatusMsg = pmsSetProcess("Please Wait !!! Preparing Report.....", Stitle)
						Else
							' A True result abandons the report: the recordset and connection are
							' closed and the rows already written stay in the grid.
							If pmsProcessStatus(StatusMsg, "") = True Then
								If rs3.State = 1 Then rs3.Close()
								cn.Close()
								Exit Sub
							End If
						End If
						
						RPN = "Gathering Information....."
						i = rs3.Fields("Pno").Value
						
						rs2 = Nothing
						rs2 = New ADODB.Recordset
						' Sum over no matching rows yields Null, which arrives as DBNull and whose
						' ToString is "", so the checks below turn it into 0.
						rs2.Open("Select Sum(Shortagedetail.Quantity) As Qty , Sum(Shortagedetail.Quantity * Shortagedetail.rate) As Amt From Shortage,Shortagedetail Where Shortage.Invno = Shortagedetail.Invno And Val(Shortagedetail.Pno1) = '" & i & "' And Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
						
						If rs2.Fields("Qty").Value.ToString = "" Then
							d1 = 0
						Else
							d1 = rs2.Fields("Qty").Value
						End If
						If rs2.Fields("Amt").Value.ToString = "" Then
							d4 = 0
						Else
							d4 = rs2.Fields("Amt").Value
						End If
						If Not IsNothing(rs2) Then
							If rs2.State = 1 Then rs2.Close()
							rs2 = Nothing
						End If
						
						rs2 = Nothing
						rs2 = New ADODB.Recordset
						
						rs2.Open("Select Sum(Surplusdetail.Quantity) As Qty , Sum(Surplusdetail.Quantity * Surplusdetail.rate) As Amt From Surplus,Surplusdetail Where Surplus.Invno = Surplusdetail.Invno And Val(Surplusdetail.Pno1) = '" & i & "' And Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
						
						If rs2.Fields("Qty").Value.ToString = "" Then
							d2 = 0
						Else
							d2 = rs2.Fields("Qty").Value
						End If
						If rs2.Fields("Amt").Value.ToString = "" Then
							d5 = 0
						Else
							d5 = rs2.Fields("Amt").Value
						End If
						
						If Not IsNothing(rs2) Then
							If rs2.State = 1 Then rs2.Close()
							rs2 = Nothing
						End If
						
						' Example: a shortage of 10 worth 250 and a surplus of 4 worth 80 give a
						' difference of 6 and 170.
						d3 = Val(d1) - Val(d2)
						d6 = Val(d4) - Val(d5)
						
						r = myform.MSHFlexGrid1.rows
						myform.MSHFlexGrid1.rows = r + 1
						myform.MSHFlexGrid1.set_TextMatrix(r, 0, rs3.Fields("Product").Value)
						myform.MSHFlexGrid1.set_TextMatrix(r, 1, d1)
						' Each total is built by reading back the text just written, so amount
						' totals add the values after Format has rounded them to two decimals.
						d11 = Val(d11) + Val(myform.MSHFlexGrid1.get_TextMatrix(r, 1))
						myform.MSHFlexGrid1.set_TextMatrix(r, 2, Format(Val(d4), "########0.00"))
						d14 = Val(d14) + Val(myform.MSHFlexGrid1.get_TextMatrix(r, 2))
						myform.MSHFlexGrid1.set_TextMatrix(r, 3, d2)
						d12 = Val(d12) + Val(myform.MSHFlexGrid1.get_TextMatrix(r, 3))
						myform.MSHFlexGrid1.set_TextMatrix(r, 4, Format(Val(d5), "########0.00"))
						d15 = Val(d15) + Val(myform.MSHFlexGrid1.get_TextMatrix(r, 4))
						myform.MSHFlexGrid1.set_TextMatrix(r, 5, d3)
						d13 = Val(d13) + Val(myform.MSHFlexGrid1.get_TextMatrix(r, 5))
						myform.MSHFlexGrid1.set_TextMatrix(r, 6, Format(Val(d6), "########0.00"))
						d16 = Val(d16) + Val(myform.MSHFlexGrid1.get_TextMatrix(r, 6))
						RecCnt = RecCnt + 1
						rs3.MoveNext()
					Loop 
					
					' Adding two rows leaves a blank separator row before the total row. A single
					' product gets no total row, since its row would repeat the same figures.
					If RecCnt > 1 Then
						r = myform.MSHFlexGrid1.rows
						myform.MSHFlexGrid1.rows = r + 1
						r = myform.MSHFlexGrid1.rows
						myform.MSHFlexGrid1.rows = r + 1
						myform.MSHFlexGrid1.Set_TextMatrix(r, 0, "TOTAL : ")
						' CellBackColor acts on the current cell, so Row and Col are moved to each
						' total cell before it is coloured.
						myform.MSHFlexGrid1.Row = r
						myform.MSHFlexGrid1.Col = 0
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.Set_TextMatrix(r, 1, d11)
						myform.MSHFlexGrid1.Col = 1
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.Set_TextMatrix(r, 2, Format(Val(d14), "########0.00"))
						myform.MSHFlexGrid1.Col = 2
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.Set_TextMatrix(r, 3, d12)
						myform.MSHFlexGrid1.Col = 3
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.Set_TextMatrix(r, 4, Format(Val(d15), "########0.00"))
						myform.MSHFlexGrid1.Col = 4
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.Set_TextMatrix(r, 5, d13)
						myform.MSHFlexGrid1.Col = 5
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.Set_TextMatrix(r, 6, Format(Val(d16), "########0.00"))
						myform.MSHFlexGrid1.Col = 6
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					End If
				End If
				If Not IsNothing(rs3) Then
					If rs3.State = 1 Then rs3.Close()
					rs3 = Nothing
				End If
				' A trailing empty row is appended after the data or the total.
				r = myform.MSHFlexGrid1.rows
				myform.MSHFlexGrid1.rows = r + 1
				
				If myform.MSHFlexGrid1.rows > 1 Then
					myform.MSHFlexGrid1.FixedRows = 1
				Else
					myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
					myform.MSHFlexGrid1.FixedRows = 1
				End If
				' The form caption and the first 200 characters of the title label are logged
				' against the operator.
				Call WriteUserlog((myform.Text), Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
				Call pmsCloseProcess(StatusMsg)
				cn.Close()
				rs2 = Nothing
				rs3 = Nothing
				
				GC.Collect()
	End Sub
End Class
