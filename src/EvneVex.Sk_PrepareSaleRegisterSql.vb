' Builds the SQL text for a sales register and lays out the header row of grid P_Tgt, returning
' the query and reporting where each column landed through the ByRef index parameters. P_RTYPE and
' P_CDT choose which document kinds take part: sales, transfers out and credit notes. The account
' query l_Grp is run here to create one or more columns per tax account. The main query is only
' assembled and returned for the caller to run. The caller then fills rows by the returned
' indices, with fixed columns first, then the per-account block, then trailing totals.
Partial Public Class EvneVex
    ''' <summary>
    ''' P_TParty and P_TBSr are pasted straight into SQL IN lists, so they must arrive already
    ''' quoted and comma-separated, e.g. 'A','B'. p_Dt1 and p_Dt2 go between # delimiters, so they
    ''' must be in a form the provider reads as a date literal.
    ''' </summary>
    Public Function Sk_PrepareSaleRegisterSql(ByVal P_Tgt As Object, ByRef P_Rt1 As Integer, ByRef P_Rt2 As Integer, ByRef P_Rt3 As Integer, ByRef P_Rt4 As Integer, ByRef P_Rt5 As Integer, ByVal P_GPBS As Object, ByVal P_SRET As Integer, ByVal P_CDT As Integer, ByVal P_RTYPE As Integer, ByVal constring As String, ByRef P_TC As Integer, ByRef P_DC As Integer, ByRef P_FC As Integer, ByRef P_LC1 As Integer, ByRef P_LC2 As Integer, ByRef P_LC2A As Integer, ByRef P_LC3 As Integer, ByRef P_LC4 As Integer, ByRef P_LC5 As Integer, ByRef P_LC6 As Integer, ByRef P_LC7 As Integer, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_TParty As String, ByVal P_BL As Object, ByRef P_Acr As Integer, ByRef P_Acr1 As Integer, ByVal P_OPTNAME As Object, ByVal P_ClRt1 As Object, ByVal P_ClRt2 As Integer, ByVal P_ClRt3 As Integer, ByVal P_DRt As Object, ByVal P_GBDM As Object, ByVal P_TBSr As Object)
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim l_Qry1 As String
        Dim l_Qry2 As String
        Dim l_Qry3 As String
        Dim l_Qry4 As String
        Dim l_Qry5 As String
        Dim l_Qry6 As String
        Dim l_Qry7 As String
        Dim l_Qry9 As String
        Dim l_Qry10 As String
        Dim l_Qry11 As String
        Dim l_Qry12 As String
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
		Dim l_Cols, l_Clm1, l_Clm2, l_Tf, l_Td As Integer
		Dim l_qry, l_Grp, l_GSelect As String
		Dim l_Qtype1, l_Qtype2, l_cro, l_SRDesc, l_TOQDesc As String
		Dim l_Rs As New ADODB.Recordset
		' The filter Party.Pcode = (0) matches only a party whose code is 0, so this branch lets a
		' single real account query still form a UNION.
		l_Qry1 = "SELECT Distinct party.pname As Accname,Party.Pcode As Accno FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN taxplan ON saledetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode Where Party.Pcode = (0)"
		' This and the next two queries list the distinct tax accounts (taxplan.account mapped to
		' a party) that appear on sale, transfer-out or credit-note lines in the date range; each
		' account found becomes a column group later.
		l_Qry2 = "SELECT Distinct party.pname As Accname,Party.Pcode As Accno FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN taxplan ON saledetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		l_Qry3 = "SELECT Distinct party.pname As Accname,Party.Pcode As Accno FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN taxplan ON Transferoutdetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		l_Qry4 = "SELECT Distinct party.pname As Accname,Party.Pcode As Accno FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN taxplan ON Creditdetail.taxtype = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

		l_Grp = l_Qry2 & " Union " & l_Qry3 & " Order By Accname"
		' P_RTYPE 1 means sales only, 2 transfers only and 3 both. For example, P_RTYPE = 2 gives
		' l_Qry1 UNION l_Qry3.
		If Val(P_RTYPE) = 1 Then
			l_Grp = l_Qry1 & " UNION " & l_Qry2
		Else
			If Val(P_RTYPE) = 2 Then
				l_Grp = l_Qry1 & " UNION " & l_Qry3
			Else
				If Val(P_RTYPE) = 3 Then
					l_Grp = l_Qry2 & " Union " & l_Qry3
				End If
			End If
		End If
		' Credit notes add their own tax accounts only when P_CDT is 1.
		If P_CDT = 1 Then
			If l_Grp = "" Then
				l_Grp = l_Qry1 & " UNION " & l_Qry4
			Else
				l_Grp = l_Grp & " UNION " & l_Qry4
			End If
		End If
		' Sorting by account name fixes the left-to-right order of the per-account columns.
		l_Grp = l_Grp & " order By Accname"

		l_Rs = Nothing
		l_Rs = New ADODB.Recordset
		' Only the current record of Parameter is read; appending "" turns a Null word into an
		' empty string before the test.
		l_Rs.Open("Select * From Parameter", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' A report word such as SR becomes the SQL literal 'SR-', so invoice 123 is shown as
		' SR-123; an empty word gives '' and leaves numbers unchanged.
		If l_Rs.Fields("SaleReportWord").Value & "" <> "" Then
			l_SRDesc = "'" & l_Rs.Fields("SaleReportWord").Value & "-'"
		Else
			l_SRDesc = "''"
		End If
		If l_Rs.Fields("ToutReportWord").Value & "" <> "" Then
			l_TOQDesc = "'" & l_Rs.Fields("ToutReportWord").Value & "-'"
		Else
			l_TOQDesc = "''"
		End If
		If Not IsNothing(l_Rs) Then
			If l_Rs.State = 1 Then
				l_Rs.Close()
			End If
			l_Rs = Nothing
		End If
		' Layout 3 is party-wise, so every document kind is also limited to the chosen party
		' names.
		If Val(P_Rt1) = 3 Then
			' When a series list is given, only sales are limited to invoices whose first P_BL
			' characters are in P_TBSr; transfers and credit notes ignore it.
			If LTrim(RTrim(P_TBSr)) <> "" Then
				l_Qtype1 = "Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pname In (" & P_TParty & ") And Left(Sale.Invno,'" & P_BL & "') In (" & P_TBSr & ")"
			Else
				l_Qtype1 = "Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pname In (" & P_TParty & ")"
			End If
			l_Qtype2 = "Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pname In (" & P_TParty & ")"
			l_cro = "Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pname In (" & P_TParty & ")"
		Else
			If LTrim(RTrim(P_TBSr)) <> "" Then
				l_Qtype1 = "Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Left(Sale.Invno,'" & P_BL & "') In (" & P_TBSr & ")"
			Else
				l_Qtype1 = "Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
			End If
			l_Qtype2 = "Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
			l_cro = "Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		End If

		' This branch always comes first in the UNION and fixes the column list, order and
		' aliases. Every later branch must return the same columns in the same order. Its Pcode =
		' (0) and Pno1 = (0) filter matches only records with those codes.
		l_GSelect = "SELECT 'A' As Type2,'1' As Type1,'0' As Type," & l_SRDesc & " + Sale.Invno As Invno,'BLANK' As BSr,Len(Sale.Invno) As Linv,Format(Sale.Invdate,'MMM YY') As SMonth,Sale.Invdate As Invdate,Party.Pname As Party,Saledetail.Pno1 As Pno1,Saledetail.Batchno As Batchno,Saledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Saledetail.Quantity AS Qty, Saledetail.freequantity AS Free, Saledetail.rate As Rate, iif(Saledetail.orgmrp<>0,saledetail.orgmrp,Saledetail.mrp) As Mrp, Saledetail.discount AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,Saledetail.RecPos As RecPos,Sale.Total As InvTotal,Sale.ProdWisediscount As InvDis,Sale.cashdiscount As InvCDis  ,Sale.frieght As Frieght,Sale.OtherAdj As OtherAdj,Sale.Roundedoff As Rndoff,Sale.Gross As Gross,Saledetail.discountper As Disper,Saledetail.Amount As NAmt, taxplanstructure.GSTTYPE FROM ((((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN Taxplan ON Saledetail.taxper = Taxplan.taxname)INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo Where Sale.Pcode = (0) And Saledetail.Pno1 = (0)"

		' Sale lines are tagged Type2 'A' and Type1 '2'. BSr is the first P_BL characters of the
		' invoice, or 'BLANK' when that is Null. Mrp takes orgmrp when it is non-zero.
		l_Qry5 = "SELECT 'A' As Type2,'2' As Type1,'1' As Type," & l_SRDesc & " + Sale.Invno As Invno,iif(Left(Sale.Invno,'" & P_BL & "')Is Not Null,Left(Sale.Invno,'" & P_BL & "'),'BLANK') As BSr,Len(Sale.Invno) As Linv,Format(Sale.Invdate,'MMM YY') As SMonth,Sale.Invdate As Invdate,Party.Pname As Party,Saledetail.Pno1 As Pno1,Saledetail.Batchno As Batchno,Saledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Saledetail.Quantity AS Qty, Saledetail.freequantity AS Free, Saledetail.rate As Rate, iif(saledetail.orgmrp<>0,saledetail.orgmrp,Saledetail.mrp) As Mrp, Saledetail.discount AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,Saledetail.RecPos As RecPos " & _
			" ,Sale.Total As InvTotal,Sale.ProdWisediscount As InvDis,Sale.cashdiscount As InvCDis,Sale.frieght As Frieght,Sale.OtherAdj As OtherAdj,Sale.Roundedoff As Rndoff,Sale.Gross As Gross,Saledetail.discountper As Disper,Saledetail.Amount As NAmt, taxplanstructure.GSTTYPE FROM ((((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN Taxplan ON Saledetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo Where " & l_Qtype1 & ""

		' Sales returns are read from the Sale header joined to salesreturndetail on Creditno, and
		' they take the header's c-prefixed credit totals. NAmt and InvCDis are fixed at '0', and
		' RecPos is filled from Pno1.
		l_Qry6 = "SELECT 'SALES RETURN' As Type2,'3' As Type1,'2' As Type," & l_SRDesc & " + Sale.Invno As Invno,iif(Left(Sale.Invno,'" & P_BL & "')Is Not Null,Left(Sale.Invno,'" & P_BL & "'),'BLANK') As BSr,Len(Sale.Invno) As Linv,Format(Sale.Invdate,'MMM YY') As SMonth,Sale.Invdate As Invdate,Party.Pname As Party,salesreturndetail.Pno1 As Pno1,salesreturndetail.Batchno As Batchno,salesreturndetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, salesreturndetail.Quantity AS Qty, salesreturndetail.quantityfree AS Free,salesreturndetail.rate1 As Rate,salesreturndetail.mrp As Mrp,salesreturndetail.discount AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,salesreturndetail.Pno1 As RecPos " & _
			" ,Sale.camount As InvTotal,Sale.cproddiscount As InvDis,'0' As InvCDis,Sale.frieght As Frieght,Sale.OtherAdj As OtherAdj,Sale.croundedoff As Rndoff,Sale.cgross As Gross,salesreturndetail.discountper As Disper,'0' As NAmt, taxplanstructure.GSTTYPE FROM ((((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN salesreturndetail ON Sale.Invno = salesreturndetail.Creditno) INNER JOIN Taxplan ON salesreturndetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo Where " & l_Qtype1 & ""
		' Returns join the sales part only when P_SRET is 1.
		If P_SRET = 1 Then
			l_Qry7 = l_Qry5 & " UNION " & l_Qry6
		Else
			l_Qry7 = l_Qry5
		End If

		' Transfer lines reuse the sale tag 'A' but carry Type1 '4'. They get the ToutReportWord
		' prefix, and BSr is always 'BLANK', so series grouping never splits them.
		l_Qry9 = "SELECT 'A' As Type2,'4' As Type1,'1' As Type," & l_TOQDesc & " + Transferout.Invno As Invno,'BLANK' As BSr,Len(Transferout.Invno) As Linv,Format(Transferout.Invdate,'MMM YY') As SMonth,Transferout.Invdate As Invdate,Party.Pname As Party,Transferoutdetail.Pno1 As Pno1,Transferoutdetail.Batchno As Batchno,Transferoutdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Transferoutdetail.Quantity AS Qty, Transferoutdetail.freequantity AS Free, Transferoutdetail.rate As Rate, iif(Transferoutdetail.Orgmrp<>0,Transferoutdetail.Orgmrp,Transferoutdetail.mrp) As Mrp, Transferoutdetail.discount AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,Transferoutdetail.RecPos As RecPos  ,Transferout.Total As InvTotal,Transferout.ProdWisediscount As InvDis,Transferout.cashdiscount As InvCDis,Transferout.frieght As Frieght,Transferout.OtherAdj As OtherAdj,Transferout.Roundedoff As Rndoff,Transferout.Gross As Gross,Transferoutdetail.discountper As Disper,Transferoutdetail.Amount As NAmt, taxplanstructure.GSTTYPE FROM ((((Transferout INNER JOIN party ON Transferout.pcode = party.pcode) INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Taxplan ON Transferoutdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo Where " & l_Qtype2 & " "
		' Transfer returns mirror the sales-return branch. They carry Type1 '5', take the transfer
		' header's credit totals, and have NAmt and InvCDis set to '0'.
		l_Qry10 = "SELECT 'SALES RETURN' As Type2,'5' As Type1,'2' As Type," & l_TOQDesc & " + Transferout.Invno As Invno,'BLANK' As BSr,Len(Transferout.Invno) As Linv,Format(Transferout.Invdate,'MMM YY') As SMonth,Transferout.Invdate As Invdate,Party.Pname As Party,toutreturndetail.Pno1 As Pno1,toutreturndetail.Batchno As Batchno,toutreturndetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, toutreturndetail.Quantity AS Qty, toutreturndetail.quantityfree AS Free, toutreturndetail.rate1 As Rate, toutreturndetail.mrp As Mrp, toutreturndetail.discount AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,toutreturndetail.Pno1 As RecPos  ,Transferout.camount As InvTotal,Transferout.cproddiscount As InvDis,'0' As InvCDis,Transferout.frieght As Frieght,Transferout.OtherAdj As OtherAdj,Transferout.roundedoff As Rndoff,Transferout.CGross As Gross,toutreturndetail.discountper As Disper,'0' As NAmt, taxplanstructure.GSTTYPE FROM ((((Transferout INNER JOIN party ON Transferout.pcode = party.pcode) INNER JOIN toutreturndetail ON Transferout.Invno = toutreturndetail.Creditno) INNER JOIN Taxplan ON toutreturndetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo Where " & l_Qtype2 & ""
		If P_SRET = 1 Then
			l_Qry11 = l_Qry9 & " UNION " & l_Qry10
		Else
			l_Qry11 = l_Qry9
		End If

		' Credit notes carry the fixed prefix CDT- and an empty BSr rather than 'BLANK'. OtherAdj
		' is fixed at '0', and they are filtered by l_cro on Creditdate.
		l_Qry12 = "SELECT 'CREDIT NOTE' As Type2,'6' As Type1,'3' As Type,'CDT-' + Credit.Creditno As Invno,'' As BSr,Len(Credit.Creditno) As Linv,Format(Credit.Creditdate,'MMM YY') As SMonth,Credit.Creditdate As Invdate,Party.Pname As Party,Creditdetail.Pno1 As Pno1,Creditdetail.Batchno As Batchno,Creditdetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Creditdetail.Quantity AS Qty, Creditdetail.quantityfree AS Free,Creditdetail.rate1 As Rate, Creditdetail.mrp As Mrp, Creditdetail.discount AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,Creditdetail.AutoInc As RecPos  ,Credit.amount As InvTotal,Credit.lessdiscount As InvDis,Credit.cashdiscountamt As InvCDis,Credit.freight As Frieght,'0' As OtherAdj,Credit.Roundedoff As Rndoff,Credit.Gross As Gross,Creditdetail.discountper As Disper,Creditdetail.Amount As NAmt, taxplanstructure.GSTTYPE FROM (((((Credit INNER JOIN party ON Credit.pcode = party.pcode) INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN Taxplan ON Creditdetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode) LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo)Left Join district On Party.Partydistrict = District.Districtno Where " & l_cro & ""

		' UNION drops rows that match in every column. Each branch carries RecPos and its own
		' Type1, which keeps distinct lines apart. P_RTYPE = 3, for example, yields l_GSelect
		' UNION sales(+returns) UNION transfers(+returns).
		If Val(P_RTYPE) = 1 Then
			l_qry = l_GSelect & " UNION " & l_Qry7
		Else
			If Val(P_RTYPE) = 2 Then
				l_qry = l_GSelect & " UNION " & l_Qry11
			Else
				If Val(P_RTYPE) = 3 Then
					l_qry = l_GSelect & " UNION " & l_Qry7 & " UNION " & l_Qry11
				End If
			End If
		End If
		If P_CDT = 1 Then
			l_qry = l_qry & " UNION " & l_Qry12
		End If

		' P_Rt1 picks the layout: 1 date-wise, 2 invoice-wise, 3 party-wise. P_Rt2 1, 2 and 3
		' label the first column for date, week or month grouping. Alignment 1 left-aligns and 7
		' right-aligns.
		If Val(P_Rt1) = 1 Then
			P_Tgt.Clear
			P_Tgt.Rows = 1
			P_Tgt.Cols = 1
			If Val(P_Rt2) = 1 Then
				P_Tgt.TextMatrix(0, 0) = "DATE"
				P_Tgt.ColWidth(0) = 1700
				P_Tgt.ColAlignment(0) = 1
				P_Tgt.ColAlignmentFixed(0) = 1
			End If
			If Val(P_Rt2) = 2 Then
				P_Tgt.TextMatrix(0, 0) = "WEEK"
				P_Tgt.ColWidth(0) = 1800
				P_Tgt.ColAlignment(0) = 1
				P_Tgt.ColAlignmentFixed(0) = 1
			End If
			If Val(P_Rt2) = 3 Then
				P_Tgt.TextMatrix(0, 0) = "MONTH"
				P_Tgt.ColWidth(0) = 1700
				P_Tgt.ColAlignment(0) = 1
				P_Tgt.ColAlignmentFixed(0) = 1
			End If
			' Linv sorts before Invno so invoice 9 (length 1) comes before 10 (length 2), although
			' plain text order would put 10 first.
			l_qry = l_qry & " Order By Invdate,Linv,Invno,Taxper,Slno"
		Else
			If Val(P_Rt1) = 2 Then
				' Sale Reg summary on
				P_Tgt.Clear
				P_Tgt.Rows = 2
				P_Tgt.Cols = 2
				If Val(P_Rt2) = 1 Then
					P_Tgt.TextMatrix(0, 0) = "INV NO"
					P_Tgt.ColWidth(0) = 2000
					P_Tgt.ColAlignment(0) = 1
					P_Tgt.ColAlignmentFixed(0) = 1
				End If
				If Val(P_Rt2) = 2 Then
					P_Tgt.TextMatrix(0, 0) = "WEEK/INV NO"
					P_Tgt.ColWidth(0) = 2000
					P_Tgt.ColAlignment(0) = 1
					P_Tgt.ColAlignmentFixed(0) = 1
				End If
				If Val(P_Rt2) = 3 Then
					P_Tgt.TextMatrix(0, 0) = "MONTH/INV NO"
					P_Tgt.ColWidth(0) = 2000
					P_Tgt.ColAlignment(0) = 1
					P_Tgt.ColAlignmentFixed(0) = 1
				End If
				P_Tgt.TextMatrix(0, 1) = "INV DATE"
				P_Tgt.ColWidth(1) = 1200
				P_Tgt.ColAlignment(1) = 1
				P_Tgt.ColAlignmentFixed(1) = 1

				' Type2 leads so that 'A' rows (sales and transfers) sort before 'CREDIT NOTE' and
				' then 'SALES RETURN'. A non-zero P_Rt5 puts the series BSr ahead of the date,
				' grouping invoices by series first.
				If Val(P_Rt5) = 0 Then
					l_qry = l_qry & " Order By "
					l_qry = l_qry & "Type2,Invdate,SMonth,BSr,Linv,Invno,Taxper,Slno"
				Else
					l_qry = l_qry & " Order By "
					l_qry = l_qry & "Type2,BSr,Invdate,SMonth,Linv,Invno,Taxper,Slno"
				End If
			Else
				If Val(P_Rt1) = 3 Then
					' P_Rt4 = 2 gives a two-column party/invoice layout; any other value gives
					' party, city and TIN columns.
					If P_Rt4 = 2 Then
						P_Tgt.Clear
						P_Tgt.Rows = 2
						P_Tgt.Cols = 2
						P_Tgt.TextMatrix(0, 0) = "PARTY NAME / INVNO"
						P_Tgt.ColWidth(0) = 3000
						P_Tgt.ColAlignment(0) = 1
						P_Tgt.ColAlignmentFixed(0) = 1
						P_Tgt.TextMatrix(0, 1) = "INV DATE"
						P_Tgt.ColWidth(1) = 1100
						P_Tgt.ColAlignment(1) = 1
						P_Tgt.ColAlignmentFixed(1) = 1
						' A positive P_GBDM sorts by date before party; a non-zero P_GPBS adds BSr
						' so invoices of one party are grouped by series.
						If Val(P_GBDM) > 0 Then
							' On DT then No Blank
							If Val(P_GPBS) = 0 Then
								l_qry = l_qry & " Order By "
								l_qry = l_qry & "Type2,Invdate,SMonth,Party,Linv,Invno,Taxper,Slno"
							Else
								l_qry = l_qry & " Order By "
								l_qry = l_qry & "Type2,Invdate,SMonth,Party,BSr,Linv,Invno,Taxper,Slno"
							End If
						Else
							If Val(P_GPBS) = 0 Then
								l_qry = l_qry & " Order By "
								l_qry = l_qry & "Type2,Party,Invdate,SMonth,Linv,Invno,Taxper,Slno"
							Else
								l_qry = l_qry & " Order By "
								l_qry = l_qry & "Type2,Party,Invdate,SMonth,BSr,Linv,Invno,Taxper,Slno"
							End If
						End If
					Else
						P_Tgt.Clear
						P_Tgt.Rows = 2
						P_Tgt.Cols = 3
						P_Tgt.TextMatrix(0, 0) = "PARTY NAME"
						P_Tgt.ColWidth(0) = 3000
						P_Tgt.ColAlignment(0) = 1
						P_Tgt.ColAlignmentFixed(0) = 1
						P_Tgt.TextMatrix(0, 1) = "CITY"
						P_Tgt.ColWidth(1) = 1300
						P_Tgt.ColAlignment(1) = 1
						P_Tgt.ColAlignmentFixed(1) = 1
						P_Tgt.TextMatrix(0, 2) = "TIN NO"
						P_Tgt.ColWidth(2) = 1500
						P_Tgt.ColAlignment(2) = 1
						P_Tgt.ColAlignmentFixed(2) = 1

						' These orders have no Type2 key, so returns and credit notes interleave
						' with sales. The first order groups by month, then TIN number.
						If Val(P_GBDM) > 0 Then
							' On DT then No Blank
							If Val(P_GPBS) = 0 Then
								l_qry = l_qry & " Order By SMonth, bstno,Invdate,Party,Linv,Invno,Taxper,Slno"
							Else
								l_qry = l_qry & " Order By Invdate,SMonth,Party,BSr,Linv,Invno,Taxper,Slno"
							End If
						Else
							If Val(P_GPBS) = 0 Then
								l_qry = l_qry & " Order By Party,Invdate,SMonth,Linv,Invno,Taxper,Slno"
							Else
								l_qry = l_qry & " Order By Party,Invdate,SMonth,BSr,Linv,Invno,Taxper,Slno"
							End If
						End If
					End If
				End If
			End If
		End If

		' Each column below is appended at the current count, so its index is the old Cols value.
		' In the two-column layouts TOTAL lands at 2, DISC at 3 and FREE at 4; in the three-column
		' party layout they land at 3, 4 and 5.
		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "TOTAL"
		P_Tgt.ColWidth(l_Cols) = 1500
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7

		P_TC = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "DISC"
		P_Tgt.ColWidth(l_Cols) = 1500
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7

		P_DC = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "FREE"
		P_Tgt.ColWidth(l_Cols) = 1500
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7

		P_FC = l_Cols
		' P_Acr is the first column of the per-account block, one past FREE, e.g. 5 in a
		' two-column layout.
		P_Acr = l_Cols + 1
		l_Rs = Nothing
		l_Rs = New ADODB.Recordset
		' Err is cleared so the check below reflects only the account query, since On Error Resume
		' Next leaves earlier errors in Err.
		Err.Clear()
		l_Rs.Open(l_Grp, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' On failure the message is shown and the function returns with no query. Only the indices
		' set so far (P_TC, P_DC, P_FC, P_Acr) are updated.
		If Err.Number <> 0 Then
			MsgBox(Err.Description)
			If Cn.State = 1 Then Cn.Close()
			Exit Function
		End If
		' Each account adds the optional ON AMT, NET AMT and SALE AMT columns, then its name
		' column and a P_OPTNAME + name column. Every one is tagged with the account code in
		' ColData, so amounts can be matched by Accno. With only P_ClRt1 set and accounts X and Y
		' from column 5, they land at 5 to 10.
		Do While Not l_Rs.EOF
			If P_ClRt1 = 1 Then
				l_Cols = P_Tgt.Cols
				P_Tgt.Cols = l_Cols + 1
				P_Tgt.TextMatrix(0, l_Cols) = "ON AMT"
				P_Tgt.ColWidth(l_Cols) = 1500
				P_Tgt.ColAlignment(l_Cols) = 7
				P_Tgt.ColAlignmentFixed(l_Cols) = 7
				P_Tgt.ColData(l_Cols) = l_Rs.Fields("Accno").Value
			End If
			If P_ClRt2 = 1 Then
				l_Cols = P_Tgt.Cols
				P_Tgt.Cols = l_Cols + 1
				P_Tgt.TextMatrix(0, l_Cols) = "NET AMT"
				P_Tgt.ColWidth(l_Cols) = 1500
				P_Tgt.ColAlignment(l_Cols) = 7
				P_Tgt.ColAlignmentFixed(l_Cols) = 7
				P_Tgt.ColData(l_Cols) = l_Rs.Fields("Accno").Value
			End If
			If P_ClRt3 = 1 Then
				l_Cols = P_Tgt.Cols
				P_Tgt.Cols = l_Cols + 1
				P_Tgt.TextMatrix(0, l_Cols) = "SALE AMT"
				P_Tgt.ColWidth(l_Cols) = 1500
				P_Tgt.ColAlignment(l_Cols) = 7
				P_Tgt.ColAlignmentFixed(l_Cols) = 7
				P_Tgt.ColData(l_Cols) = l_Rs.Fields("Accno").Value
			End If

			l_Cols = P_Tgt.Cols
			P_Tgt.Cols = l_Cols + 1
			P_Tgt.TextMatrix(0, l_Cols) = l_Rs.Fields("Accname").Value
			P_Tgt.ColWidth(l_Cols) = 1500
			P_Tgt.ColAlignment(l_Cols) = 7
			P_Tgt.ColAlignmentFixed(l_Cols) = 7
			P_Tgt.ColData(l_Cols) = l_Rs.Fields("Accno").Value

			l_Cols = P_Tgt.Cols
			P_Tgt.Cols = l_Cols + 1
			P_Tgt.TextMatrix(0, l_Cols) = P_OPTNAME & "+" & l_Rs.Fields("Accname").Value
			P_Tgt.ColWidth(l_Cols) = 2000
			P_Tgt.ColAlignment(l_Cols) = 7
			P_Tgt.ColAlignmentFixed(l_Cols) = 7
			P_Tgt.ColData(l_Cols) = l_Rs.Fields("Accno").Value

			l_Rs.MoveNext()
		Loop

		If Not IsNothing(l_Rs) Then
			If l_Rs.State = 1 Then
				l_Rs.Close()
			End If
			l_Rs = Nothing
		End If

		' P_Acr1 is the last column of the account block. With no accounts it equals P_FC, i.e.
		' P_Acr - 1.
		P_Acr1 = P_Tgt.Cols - 1
		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "CASH DISC"
		P_Tgt.ColWidth(l_Cols) = 1500
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		' P_LC1 to P_LC7 record the trailing summary columns in a fixed order, each one past the
		' previous.
		P_LC1 = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "FRIEGHT"
		P_Tgt.ColWidth(l_Cols) = 1500
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		P_LC2 = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "OTHER ADJ"
		P_Tgt.ColWidth(l_Cols) = 1500
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		P_LC2A = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "R OFF"
		P_Tgt.ColWidth(l_Cols) = 1000
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		P_LC3 = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "GROSS"
		P_Tgt.ColWidth(l_Cols) = 1500
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		P_LC4 = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = P_OPTNAME & "(T)"
		P_Tgt.ColWidth(l_Cols) = 1500
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		P_LC5 = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "TAX(T)"
		P_Tgt.ColWidth(l_Cols) = 1500
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		P_LC6 = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = P_OPTNAME & " + TAX"
		P_Tgt.ColWidth(l_Cols) = 1700
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		P_LC7 = l_Cols


		' The CGST, SGST, IGST and CESS columns follow P_LC7 directly, at P_LC7 + 1 to P_LC7 + 4.
		' Their indices stay in locals and are not passed back.
		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "CGST"
		P_Tgt.ColWidth(l_Cols) = 1300
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		l_Tf = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "SGST"
		P_Tgt.ColWidth(l_Cols) = 1300
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		l_Td = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "IGST"
		P_Tgt.ColWidth(l_Cols) = 1300
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		l_Clm1 = l_Cols

		l_Cols = P_Tgt.Cols
		P_Tgt.Cols = l_Cols + 1
		P_Tgt.TextMatrix(0, l_Cols) = "CESS"
		P_Tgt.ColWidth(l_Cols) = 1300
		P_Tgt.ColAlignment(l_Cols) = 7
		P_Tgt.ColAlignmentFixed(l_Cols) = 7
		l_Clm2 = l_Cols

		' The main query has not been run; only the account query used the connection, which is
		' closed before the query text is returned.
		If Cn.State = 1 Then
			Cn.Close()
		End If

		Return l_qry
	End Function
End Class
