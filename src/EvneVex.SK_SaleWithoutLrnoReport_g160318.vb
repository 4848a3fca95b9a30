' Lists invoices that have no LR number within a date range in a grid on the form passed in,
' taking rows from Sale, Transferout or both depending on P_RTYPE. It builds a UNION query in
' which each SELECT catches either a null Lrno or one that is blank after trimming. The two date
' strings are bound once per SELECT as positional parameters, and the rows are read through a
' static recordset. One grid row is written per record while case counts and gross are summed, and
' a highlighted grand total row is added when more than one record was read. On Error Resume Next
' is in force throughout, so a failing statement is skipped and the rest still runs.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Math
Partial Public Class EvneVex
	
	''' <summary>
	''' myform is late-bound and must expose MSHFlexGrid1, Label3 and Show. cdt1 and cdt2 only feed
	''' the caption, while p_Dt1 and p_Dt2 are what the query filters on.
	''' </summary>
	Public Sub SK_SaleWithoutLrnoReport_g160318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Object, ByVal LoginOperator As String)
		' Any failing step is passed over. If P_RTYPE is not 1, 2 or 3, no query text or
		' parameters are set, and the grid ends up holding only its header layout.
		On Error Resume Next
		Dim Mysql As Object
		Dim Mysql1 As Object
		Dim Mysql2 As Object
		Dim Mysql3 As Object
		Dim k As Object
		Dim cn As New ADODB.Connection
		cn.Open(constring)
		' Clearing rows and columns first means nothing from an earlier run survives the rebuild
		' below.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		' The caption shows the Date pair, but the query uses the string pair, so callers must
		' pass the same range in both forms.
		myform.Label3.Text = "Bill wise Report for Not Having Lr No. from :" & cdt1 & " To :" & cdt2
		Dim CNT As New ADODB.Recordset
		Dim CNT1 As New ADODB.Recordset
		Dim CNT2 As New ADODB.Recordset
		With myform
			' Two rows means header row 0 plus an empty row 1. Data is appended from row 2 onward,
			' so row 1 stays blank.
			.MSHFlexGrid1.Rows = 2
			.MSHFlexGrid1.set_Cols(12)
			.MSHFlexGrid1.set_TextMatrix(0, 0, "INV. NO")
			.MSHFlexGrid1.set_ColWidth(0, 2000)
			' Alignment 1 is left-centre for the header cell and the body cells alike.
			.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
			.MSHFlexGrid1.set_ColAlignment(0, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 1, "INV. DATE")
			.MSHFlexGrid1.set_ColWidth(1, 1200)
			.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
			.MSHFlexGrid1.set_ColAlignment(1, 1)
			
			.MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY NAME")
			.MSHFlexGrid1.set_ColWidth(2, 3000)
			.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
			.MSHFlexGrid1.set_ColAlignment(2, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 3, "CITY")
			.MSHFlexGrid1.set_ColWidth(3, 2000)
			.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
			.MSHFlexGrid1.set_ColAlignment(3, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 4, "HEAD QTR.")
			.MSHFlexGrid1.set_ColWidth(4, 2000)
			.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
			.MSHFlexGrid1.set_ColAlignment(4, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 5, "CHALLAN NO.")
			.MSHFlexGrid1.set_ColWidth(5, 2000)
			.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
			.MSHFlexGrid1.set_ColAlignment(5, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 6, "CH. DATE")
			.MSHFlexGrid1.set_ColWidth(6, 1100)
			.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
			.MSHFlexGrid1.set_ColAlignment(6, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 7, "N. CASES")
			.MSHFlexGrid1.set_ColWidth(7, 1100)
			' Alignment 7 is right-centre, used for the numeric columns (cases here and gross at
			' column 11).
			.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
			.MSHFlexGrid1.set_ColAlignment(7, 7)
			.MSHFlexGrid1.set_TextMatrix(0, 8, "ROAD PERMIT")
			.MSHFlexGrid1.set_ColWidth(8, 2000)
			.MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
			.MSHFlexGrid1.set_ColAlignment(8, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 9, "TRANSPORT")
			.MSHFlexGrid1.set_ColWidth(9, 2000)
			.MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
			.MSHFlexGrid1.set_ColAlignment(9, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 10, "PVT. MARK")
			.MSHFlexGrid1.set_ColWidth(10, 2000)
			.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
			.MSHFlexGrid1.set_ColAlignment(10, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 11, "GROSS")
			.MSHFlexGrid1.set_ColWidth(11, 1500)
			.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
			.MSHFlexGrid1.set_ColAlignment(11, 7)

			' Holds the number of SELECT branches in the final query. Each branch has two ?
			' placeholders, so this drives how many parameter pairs get appended.
			Dim dtPairs As Integer
			If P_RTYPE = 1 Then
				' A null Lrno is caught by this branch. len(null) is null, so such rows never
				' match the blank-Lrno branch that follows.
				Mysql = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR," & "Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases," & "Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark," & "Sale.Gross As Gross " & " From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno)" & " On Sale.Pcode = Party.Pcode Where Sale.invdate between ? And ? And Sale.Lrno is Null "
				' Catches an Lrno that is present but made only of spaces or empty. The length is
				' compared with the text '0', which leans on the database converting it.
				Mysql2 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR," & "Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases," & "Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark," & "Sale.Gross As Gross " & " From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno)" & " On Sale.Pcode = Party.Pcode Where Sale.invdate between ? And ? And len(ltrim(rtrim(Sale.Lrno))) = '0'"
				' UNION also drops any rows that are exactly identical across the branches.
				' Ordering is by invoice date, then invoice number.
				k = "" & Mysql & " Union " & Mysql2 & " Order By Invdate,invno"
				dtPairs = 2
			ElseIf P_RTYPE = 2 Then 
				Mysql = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR," & "Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases," & "Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark," & "Transferout.Gross As Gross " & " From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno)" & " On Transferout.Pcode = Party.Pcode Where Transferout.invdate between ? And ? And Transferout.Lrno is Null"
				Mysql2 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR," & "Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases," & "Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark," & "Transferout.Gross As Gross " & " From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno)" & " On Transferout.Pcode = Party.Pcode Where Transferout.invdate between ? And ? And len(ltrim(rtrim(Transferout.Lrno))) = '0'"
				k = "" & Mysql & " Union " & Mysql2 & " Order By Invdate,invno"
				dtPairs = 2
			ElseIf P_RTYPE = 3 Then 
				Mysql = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR," & "Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases," & "Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark," & "Sale.Gross As Gross " & " From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno)" & " On Sale.Pcode = Party.Pcode Where Sale.invdate between ? And ? And Sale.Lrno is Null "
				Mysql2 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR," & "Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases," & "Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark," & "Sale.Gross As Gross " & " From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno)" & " On Sale.Pcode = Party.Pcode Where Sale.invdate between ? And ? And len(ltrim(rtrim(Sale.Lrno))) = '0'"
				Mysql1 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR," & "Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases," & "Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark," & "Transferout.Gross As Gross " & " From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno)" & " On Transferout.Pcode = Party.Pcode Where Transferout.invdate between ? And ? And Transferout.Lrno is Null"
				Mysql3 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR," & "Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases," & "Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark," & "Transferout.Gross As Gross " & " From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno)" & " On Transferout.Pcode = Party.Pcode Where Transferout.invdate between ? And ? And len(ltrim(rtrim(Transferout.Lrno))) = '0'"
				' This combined form orders by Invdate only, so the order of Sale and Transferout
				' rows sharing a date is left to the database.
				k = "" & Mysql & " Union " & Mysql2 & " Union " & Mysql1 & " Union " & Mysql3 & " Order By Invdate"
				dtPairs = 4
			End If
			Dim cmd As New ADODB.Command
			cmd.ActiveConnection = cn
			cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
			cmd.CommandText = k
			Dim pi As Integer
			' Parameters are appended as (from, to) pairs, matching the ? markers by position.
			' With dtPairs = 4 that makes eight parameters: p_Dt1, p_Dt2, p_Dt1, p_Dt2 and so on.
			' The size is at least 1, so an empty string still gets a positive length.
			For pi = 1 To dtPairs
				cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, System.Math.Max(1, Len(p_Dt1)), p_Dt1))
				cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, System.Math.Max(1, Len(p_Dt2)), p_Dt2))
			Next
			' A static cursor is used so RecordCount gives the real count; a forward-only cursor
			' reports -1.
			CNT2.Open(cmd, System.Reflection.Missing.Value, ADODB.CursorTypeEnum.adOpenStatic)
			Dim recount As Object
			recount = CNT2.RecordCount
			Dim r As Object
			Dim n As Double
			Dim C As Double
			Dim m As Object
			Dim g As Object
			Dim o As Object
			If (recount > 0) Then
				
				Do While Not CNT2.EOF
					' The current row count is the index of the row about to be added. For
					' example, with Rows = 2 the first record lands in row 2.
					r = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = r + 1
					Dim Invno As Object
					Dim [Type] As Object
					Dim Inv As Object
					Invno = CNT2.Fields("Invno").Value
					[Type] = CNT2.Fields("Type").Value
					' The invoice cell joins type and number with a hyphen, so type A and number
					' 12 show as A-12.
					Inv = [Type] & "-" & Invno
					.MSHFlexGrid1.set_TextMatrix(r, 0, Inv)
					.MSHFlexGrid1.set_TextMatrix(r, 1, Format(CNT2.Fields("Invdate").Value, "dd/MM/yy"))
					If IsDBNull(CNT2.Fields("Party").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 2, CNT2.Fields("Party").Value)
					End If
					If IsDBNull(CNT2.Fields("City").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 3, CNT2.Fields("City").Value)
					End If
					If IsDBNull(CNT2.Fields("HQR").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 4, CNT2.Fields("HQR").Value)
					End If
					If IsDBNull(CNT2.Fields("Challanno").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 5, CNT2.Fields("Challanno").Value)
					End If
					If IsDBNull(CNT2.Fields("Challandate").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 6, Format(CNT2.Fields("Challandate").Value, "dd/MM/yy"))
					End If
					If IsDBNull(CNT2.Fields("nofcases").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 7, CNT2.Fields("nofcases").Value)
					End If
					' m carries the running case total. Val of the still-empty m is 0 on the first
					' pass. The new amount is read back from the grid cell, so a null nofcases
					' leaves the cell blank and adds 0. Previous total 3 plus cell 5 gives m = 8.
					n = Val((m))
					m = n + Val((.MSHFlexGrid1.get_TextMatrix(r, 7)))
					If IsDBNull(CNT2.Fields("rdpermit").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 8, CNT2.Fields("rdpermit").Value)
					End If
					If IsDBNull(CNT2.Fields("transport").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 9, CNT2.Fields("transport").Value)
					End If
					If IsDBNull(CNT2.Fields("Privatemark").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 10, CNT2.Fields("Privatemark").Value)
					End If
					' The gross is formatted without grouping separators, so Val below can read
					' back the whole amount. A comma would stop Val at the first group.
					If IsDBNull(CNT2.Fields("gross").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(r, 11, Format(CNT2.Fields("gross").Value, "########0.00"))
					End If
					' g sums gross the same way m sums cases, for example 100.50 plus 20.00 giving
					' 120.5.
					C = Val((g))
					g = C + Val((.MSHFlexGrid1.get_TextMatrix(r, 11)))
					' o counts the records written and decides below whether a total row is worth
					' adding.
					o = o + 1
					CNT2.MoveNext()
				Loop 
				' Two rows are added here: the first stays blank as a spacer and the second holds
				' GRAND TOTAL.
				If Val(o) > 1 Then
					r = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = r + 1
					r = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = r + 1
					.MSHFlexGrid1.set_TextMatrix(r, 0, "GRAND TOTAL")
					' Selecting a cell through Row and Col makes CellBackColor and CellFontBold
					' apply to that one cell. This is repeated for columns 0, 7 and 11.
					.MSHFlexGrid1.Row = r
					.MSHFlexGrid1.Col = 0
					.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.CellFontBold = True
					.MSHFlexGrid1.set_TextMatrix(r, 7, Val(m))
					.MSHFlexGrid1.Row = r
					.MSHFlexGrid1.Col = 7
					.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.CellFontBold = True
					' The total uses the same separator-free two-decimal format as the data rows.
					.MSHFlexGrid1.set_TextMatrix(r, 11, Format(Val(g), "########0.00"))
					.MSHFlexGrid1.Row = r
					.MSHFlexGrid1.Col = 11
					.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.CellFontBold = True
				End If
			End If
			CNT2.Close()
			' A trailing blank row is always appended, whether or not any records were found.
			r = .MSHFlexGrid1.Rows
			.MSHFlexGrid1.Rows = r + 1
			' FixedRows must stay below Rows, so a row is added first when there are too few; row
			' 0 then stays fixed as the header.
			If .MSHFlexGrid1.Rows > 1 Then
				.MSHFlexGrid1.FixedRows = 1
			Else
				.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
				.MSHFlexGrid1.FixedRows = 1
			End If
			' The first column, holding the invoice label, is frozen when more than one column
			' exists.
			If .MSHFlexGrid1.get_Cols() > 1 Then
				.MSHFlexGrid1.FixedCols = 1
			End If
			.Show()
			' State 1 is adStateOpen. The connection is closed only after the form has been shown,
			' and only if it actually opened.
			If cn.State = 1 Then cn.Close()
		End With
	End Sub
End Class
