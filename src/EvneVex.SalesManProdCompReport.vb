' Fills the report form's grid with one row per product of the chosen companies and two columns
' per salesman: units sold and net amount for the period. The product loop holds the rows and the
' salesman loop inside it holds the column pairs. Each cell comes from one or two aggregate
' queries on sale and transferout lines, chosen by qtype. The ArrH, Arrp and Arrt arrays share the
' salesman order, so the headings, the cells and the totals row all walk one recordset in the same
' sequence.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
	
	
	Public Sub SalesManProdCompReport(ByVal myform As Object, ByVal constring As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal qtype As Integer, ByVal P_TPROD1 As Object, ByVal h_cdt1 As DateTime, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
		
		' Any failing statement is skipped, so a failed query leaves its quantity and amount at
		' the zero set just before it, and the cell shows 0.
		On Error Resume Next
		
		Dim errLog As clsPmsErrorLog = New clsPmsErrorLog()
		
		Dim AuditRecord As New ADODB.Connection
		AuditRecord.Open(constring)
		Dim i, j, k, l, n, m As Integer
		Dim RSchk, XSchk As String
		Dim Amt, Qty, QtyP, Qtyr, Sch2, Sch3, NetAmt, Totp As Double
		Dim upd1 As String
		Dim Pno, QtySSP, QtySSR As Long
		Dim tpc5 As String
		Dim totb, QtySS As Integer
		Dim ii, jj, PPN, Rpn As Integer
		Dim tslcode As String
		Dim tslcode2 As String
		Dim FrmCaption, ppp As String
		Dim Param1, Param2 As String
		Dim PType As String
		Dim XSfld As Object
		Dim RSalesMan, RptP, RptC As New ADODB.Recordset
		Dim Rsinv As New ADODB.Recordset
		Dim FullScreen As Boolean
		Dim ProId
		' LetterFormat 0 shows the form with a progress window; any other value fills the grid
		' while the form stays hidden.
		If LetterFormat = 0 Then
			CType(myform, Object).Show()
		Else
			CType(myform, Object).Hide()
		End If
		'***********************************************************'
		myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		myform.Text = "|| All SalesMan Wise Special Report ||"
		If h_cdt1 = CDate(cdt1) Then
			myform.Label3.Text = "All SalesMan Wise Special Report From : " & Format(CDate(cdt1), "dd/MM/yy") & " To " & Format(CDate(cdt2), "dd/MM/yy")
		Else
			myform.Label3.Text = "All SalesMan Wise Special Report From : " & Format(CDate(cdt1), "dd/MM/yy") & " To " & Format(CDate(cdt2), "dd/MM/yy")
		End If
		
		'------------------------------------------------------------------------------------------'
		With myform
			tslcode = ""
			i = 0
			tslcode = "select party.* from party where accounttype = 30"
			RSalesMan = Nothing
			RSalesMan = New ADODB.Recordset
			RSalesMan.Open(tslcode, AuditRecord, ADODB.CursorTypeEnum.adOpenStatic)
			' A static cursor gives a real RecordCount. Slots 1 to 3 are the fixed headings and
			' each salesman takes two slots after them, so the last index used is count*2+3.
			Dim ArrH(((RSalesMan.RecordCount * 2) + 4)) As Object
			' Per-salesman totals are indexed from 2 to count+1, which matches the ii counter used
			' below.
			Dim Arrp(RSalesMan.RecordCount + 2) As Double
			Dim Arrt(RSalesMan.RecordCount + 2) As Double
			j = 0
			tslcode = "SELECT PRODUCT.* FROM PRODUCT WHERE PRODUCT.COMPANY IN (" & P_TPROD1 & ") ORDER BY PRODUCT.PNAME"
			RptP = Nothing
			RptP = New ADODB.Recordset
			RptP.Open(tslcode, AuditRecord, ADODB.CursorTypeEnum.adOpenStatic)
			Totp = 0
			ArrH(1) = "PNO"
			ArrH(2) = "PRODUCT NAME"
			ArrH(3) = "PACKING"
			' Each pass writes two slots and then raises l itself, so l runs 4, 6, 8 and so on.
			' With two salesmen this gives name1, AMT, name2, AMT in slots 4 to 7.
			For l = 4 To (RSalesMan.RecordCount * 2) + 3
				ArrH(l) = RSalesMan.Fields("pname").Value
				l = l + 1
				ArrH(l) = "AMT"
				RSalesMan.MoveNext()
			Next
			
			' There is one row for the headings and one per product, plus spare rows for the
			' totals row and the blank row kept at the end.
			myform.MSHFlexGrid1.Rows = RptP.RecordCount + 4
			myform.MSHFlexGrid1.set_Cols((RSalesMan.RecordCount * 2) + 3)
			myform.MSHFlexGrid1.Fixedrows = 1
			myform.MSHFlexGrid1.set_ColWidth(0, 800)
			myform.MSHFlexGrid1.set_ColWidth(1, 3000)
			myform.MSHFlexGrid1.set_ColWidth(2, 1000)
			myform.MSHFlexGrid1.set_TextMatrix(0, 0, ArrH(1)) 'PNO
			myform.MSHFlexGrid1.set_TextMatrix(0, 1, ArrH(2)) 'P NAME
			myform.MSHFlexGrid1.set_TextMatrix(0, 2, ArrH(3)) 'P PACK
			
			myform.MSHFlexGrid1.set_ColAlignment(0, 1)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
			myform.MSHFlexGrid1.set_ColAlignment(1, 1)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
			myform.MSHFlexGrid1.set_ColAlignment(2, 1)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
			
			For l = 4 To (RSalesMan.RecordCount * 2) + 3
				' Heading slot l goes to grid column l-1. With two salesmen, columns 3 to 6 hold
				' name1, AMT, name2, AMT.
				myform.MSHFlexGrid1.set_TextMatrix(0, l - 1, ArrH(l))
				myform.MSHFlexGrid1.set_ColAlignment(l - 1, 7)
				myform.MSHFlexGrid1.set_ColWidth(l - 1, 1700)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(l - 1, 7)
			Next
			
			QtySS = 0
			l = 1
			
			
			If RptP.RecordCount > 0 Then RptP.MoveFirst()
			If LetterFormat = 0 Then
				Param2 = "Sales Man Wise All SalesMan From : " & Format(CDate(cdt1), "dd/MM/yy") & " To " & Format(CDate(cdt2), "dd/MM/yy")
				' No progress window is opened for letter format, and totb keeps 0 for the close
				' call at the end.
				totb = pmsSetProcess("Please Wait !!! Preparing Report.....", Param2)
			End If
			
			Do While RptP.EOF = False ' Loop for Each Items
				Pno = RptP.Fields("pno1").Value
				myform.MSHFlexGrid1.set_TextMatrix(l, 0, Str(RptP.Fields("pno1").Value))
				myform.MSHFlexGrid1.set_TextMatrix(l, 1, RptP.Fields("pname").Value)
				myform.MSHFlexGrid1.set_TextMatrix(l, 2, LTrim(RTrim(Str(RptP.Fields("pack1").Value))) & " X " & LTrim(RTrim(Str(RptP.Fields("pack2").Value))))
				
				' The salesman cursor is rewound for every product, so each row's column pairs
				' follow the same order as the headings.
				If RSalesMan.RecordCount > 0 Then RSalesMan.MoveFirst()
				' ii indexes the totals arrays and PPN is the current quantity column. Salesman s,
				' counted from 0, uses columns 3+2s and 4+2s.
				ii = 2
				PPN = 3
				Do While RSalesMan.EOF = False
					
					tpc5 = RSalesMan.Fields("pcode").Value
					Qty = 0 : QtyP = 0 : Qtyr = 0 : NetAmt = 0 : XSchk = ""
					
					
					' qtype 1 reads sales, 2 reads transfers out and 3 adds both. The caller in
					' this document passes MM/dd/yyyy text in p_Dt1 and p_Dt2 for the date
					' literals.
					If qtype = 1 Or qtype = 3 Then 'Complete Retail Transaction Also In The Report
						tslcode = "select sum(SALEDETAIL.quantity) as ss,sum(SALEDETAIL.freequantity) as ssfree,sum(SALEDETAIL.repqty) as ssrepl,sum(SALEDETAIL.amount-SALEDETAIL.discount) as ss1 FROM " & _
							"SALEDETAIL LEFT JOIN sale ON sale.invno=saledetail.invno WHERE sale.salespersonNO IN(" & tpc5 & ") AND saledetail.pno1 IN(" & Pno & ") AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
						RptC = Nothing
						RptC = New ADODB.Recordset
						RptC.Open(tslcode, AuditRecord, ADODB.CursorTypeEnum.adOpenStatic)
						If Not IsDBNull(RptC.Fields("ss").Value) Then
							Qty = RptC.Fields("ss").Value
						End If
						If Not IsDBNull(RptC.Fields("ssfree").Value) Then
							QtyP = RptC.Fields("ssfree").Value
						End If
						If Not IsDBNull(RptC.Fields("ssrepl").Value) Then
							Qtyr = RptC.Fields("ssrepl").Value
						End If
						If Not IsDBNull(RptC.Fields("ss1").Value) Then
							NetAmt = RptC.Fields("ss1").Value
						End If
						If Not IsNothing(RptC) Then
							If RptC.State = ADODB.ObjectStateEnum.adStateOpen Then
								RptC.Close()
							End If
							RptC = Nothing
						End If
					End If
					'Transfer Out From Field Forces Sales
					If qtype = 2 Or qtype = 3 Then
						tslcode = "select sum(transferoutDETAIL.quantity) as ss,sum(transferoutDETAIL.freequantity) as ssfree,sum(transferoutDETAIL.repqty) as ssrepl,sum(transferoutDETAIL.amount-transferoutDETAIL.discount) as ss1 FROM " & _
							"transferoutDETAIL LEFT JOIN transferout ON transferout.invno=transferoutdetail.invno WHERE transferout.SALEspersonNO IN(" & tpc5 & ") AND transferoutdetail.pno1 IN(" & Pno & ") AND transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
						Rsinv = Nothing
						Rsinv = New ADODB.Recordset
						Rsinv.Open(tslcode, AuditRecord, ADODB.CursorTypeEnum.adOpenStatic)
						
						If Not IsDBNull(Rsinv.Fields("ss").Value) Then
							Qty = Qty + Rsinv.Fields("ss").Value
						End If
						If Not IsDBNull(Rsinv.Fields("ssfree").Value) Then
							QtyP = QtyP + CDbl(Rsinv.Fields("ssfree").Value)
						End If
						If Not IsDBNull(Rsinv.Fields("ssrepl").Value) Then
							Qtyr = Qtyr + CDbl(Rsinv.Fields("ssrepl").Value)
						End If
						If Not IsDBNull(Rsinv.Fields("ss1").Value) Then
							NetAmt = NetAmt + Rsinv.Fields("ss1").Value
						End If
						
						If Not IsNothing(Rsinv) Then
							If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
								Rsinv.Close()
							End If
							Rsinv = Nothing
						End If
					End If
					' The cell shows sold, free and replacement units joined by plus signs,
					' dropping zero parts from the end. For example, 10, 2 and 0 give "10+2",
					' while 10, 0 and 1 give "10+0+1".
					If Qtyr > 0 Then
						XSchk = LTrim(RTrim(Str(Qty))) & "+" & LTrim(RTrim(Str(QtyP))) & "+" & LTrim(RTrim(Str(Qtyr)))
					Else
						If QtyP > 0 Then
							XSchk = LTrim(RTrim(Str(Qty))) & "+" & LTrim(RTrim(Str(QtyP)))
						Else
							XSchk = LTrim(RTrim(Str(Qty)))
						End If
					End If
					myform.MSHFlexGrid1.set_TextMatrix(l, PPN, XSchk)
					
					' The quantity total mixes sold, free and replacement units, so it can exceed
					' the first number shown in the cells.
					Arrp(ii) = Arrp(ii) + Qty + QtyP + Qtyr
					
					myform.MSHFlexGrid1.set_TextMatrix(l, PPN + 1, Format(NetAmt, "########0.00"))
					Arrt(ii) = Arrt(ii) + NetAmt
					
					PPN = PPN + 2
					ii = ii + 1
					RSalesMan.MoveNext()
				Loop
				' The cursor moves to the next product row only after all salesmen are written.
				l = l + 1
				RptP.MoveNext()
			Loop
			If Not IsNothing(RptP) Then
				If RptP.State = ADODB.ObjectStateEnum.adStateOpen Then
					RptP.Close()
				End If
				RptP = Nothing
			End If
			' After the loop, l is the row just below the last product, and l-1 is the product
			' count.
			myform.MSHFlexGrid1.set_TextMatrix(l, 1, "TOTAL : " & LTrim(Str(l - 1)))
			myform.MSHFlexGrid1.Row = l
			myform.MSHFlexGrid1.Col = 1
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			
			Rpn = 3
			' Quantity totals use one decimal and amount totals two. CellBackColor colours only
			' the current cell, so Row and Col are set before each colour change.
			For k = 2 To RSalesMan.RecordCount + 1
				myform.MSHFlexGrid1.set_TextMatrix(l, Rpn, Format(Arrp(k), "########0.0"))
				myform.MSHFlexGrid1.Row = l
				myform.MSHFlexGrid1.Col = Rpn
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				Rpn = Rpn + 1
				myform.MSHFlexGrid1.set_TextMatrix(l, Rpn, Format(Arrt(k), "########0.00"))
				myform.MSHFlexGrid1.Row = l
				myform.MSHFlexGrid1.Col = Rpn
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				Rpn = Rpn + 1
			Next
			' The totals row sits at index product count + 1, so removing one row leaves a single
			' empty row below it.
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows - 1
			l = l - 1
			' The form title and the first 200 characters of the caption are logged for this
			' operator.
			WriteUserlog((myform.Text), Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
			pmsCloseProcess(totb)
			If Not IsNothing(RSalesMan) Then
				If RSalesMan.State = ADODB.ObjectStateEnum.adStateOpen Then
					RSalesMan.Close()
				End If
				RSalesMan = Nothing
			End If
		End With
		'------------------------------------------------------------------------------------------'
		AuditRecord.Close()
		RSalesMan = Nothing
		RptP = Nothing
		RptC = Nothing
		Rsinv = Nothing
		System.GC.Collect()
	End Sub
	
End Class
