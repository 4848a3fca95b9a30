' Builds Jet SQL text for salesman month-wise reports and reads outstanding invoice totals from
' it. as_SqlQuery271012 only assembles text: forWhat, compared in upper case, picks one query, and
' an unknown key returns an empty string. The ASTREXP, ASTRTAR and ASTRREM keys give full
' eight-column queries. ASTRS and ASTRT give full sale and transfer-out queries, and the other
' keys give " UNION ALL" tails to append to them. as_DueDetails271012 opens its own connection
' from constring, builds unpaid-invoice queries inline, runs them, and returns a "bills:amount"
' string.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.io
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

	''' <summary>
	''' sn and mn are placed into the SQL as they stand, with no quotes added, so the caller must
	''' pass them in literal form. p_Dt1 and p_Dt2 go between # delimiters as Jet date literals. The
	''' aliases asTag, asTag1, asTagNo and asTagNo1 name the district and party columns of the union
	''' queries.
	''' </summary>
	Private Function as_SqlQuery271012(ByVal forWhat As String, Optional ByVal sn As String = "", Optional ByVal mn As String = "", Optional ByVal asTag As String = "", Optional ByVal asTag1 As String = "", Optional ByVal asTagNo As String = "", Optional ByVal asTagNo1 As String = "", Optional ByVal groupName As String = "", Optional ByVal p_Dt1 As String = "", Optional ByVal p_Dt2 As String = "") As String
		On Error Resume Next
		Dim logF As New clsPmsErrorLog
		Dim ass_SqlQuery As String = ""
        ' The five keys from here to ASTRREM2 all return the same eight columns in the same order:
        ' sName, MonthNm, MonthNo, MonthYear, ExpAmt, TarAmt, RemBill and RemAmt. Each key fills
        ' only its own measure and sets the others to 0. Here ExpAmt is the debit total of voucher
        ' lines, and the iif turns a null sum into 0.
        If UCase(forWhat) = "ASTREXP1" Then

            ass_SqlQuery = "SELECT party.pname as sName,format(voucherdetail.mdate,'MMM yy') as MonthNm,val(format(voucherdetail.mdate,'MM')) as MonthNo,val(format(voucherdetail.mdate,'yyyy')) as MonthYear, " _
                & "iif(Sum(voucherdetail.dramount) is null,0,Sum(voucherdetail.dramount)) AS ExpAmt,0 as TarAmt,0 as RemBill,0 as RemAmt " _
                & "FROM ((voucher INNER JOIN voucherdetail ON voucher.mno = voucherdetail.mno) Left join party on voucherdetail.pcode=party.pcode) WHERE voucherdetail.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and party.pname =" & sn & " AND voucherdetail.acctype='DR' and format(voucherdetail.mdate,'MMM yy') =" & mn & " group by party.pname, format(voucherdetail.mdate,'MMM yy'),val(format(voucherdetail.mdate,'MM')) ,val(format(voucherdetail.mdate,'yyyy')) "

        End If
		' Same shape as ASTREXP1, drawn from journal debit lines. MonthNo and MonthYear stay as
		' formatted text here because Val is not applied.
		If UCase(forWhat) = "ASTREXP2" Then

			ass_SqlQuery = "SELECT party.pname as sName,format(journaldetail.mdate,'MMM yy') as MonthNm,format(journaldetail.mdate,'MM') as MonthNo,format(journaldetail.mdate,'yyyy') as MonthYear, " _
				 & "iif(Sum(journaldetail.dramount) is null,0,Sum(journaldetail.dramount)) AS ExpAmt,0 as TarAmt,0 as RemBill,0 as RemAmt " _
				& "FROM ((journal INNER JOIN journaldetail ON journal.mno = journaldetail.mno) left join party on journaldetail.pcode=party.pcode) WHERE journaldetail.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and party.pname =" & sn & " AND journaldetail.acctype='DR' and format(journal.mdate,'MMM yy') =" & mn & " group by party.pname,format(journaldetail.mdate,'MMM yy'),format(journaldetail.mdate,'MM') ,format(journaldetail.mdate,'yyyy')"

		End If
		' Both joins are INNER, so a target counts only when its msrno matches an msr row and that
		' row's pcode matches a party.
		If UCase(forWhat) = "ASTRTAR" Then
			ass_SqlQuery = "SELECT party.pname as sname,format(target.targetmonth,'MMM yy') as MonthNm,val(format(target.targetmonth,'MM')) as MonthNo,val(format(target.targetmonth,'yyyy')) as MonthYear, " _
		   & "0 AS ExpAmt,iif(Sum(target.amount) is null,0,Sum(target.amount)) as TarAmt,0 as RemBill,0 as RemAmt " _
		   & "FROM party INNER JOIN (msr INNER JOIN target ON msr.msrno = target.msrno) ON party.pcode = msr.pcode  Where target.targetmonth between #" & p_Dt1 & "# and #" & p_Dt2 & "# and party.pname =" & sn & " AND format(target.targetmonth,'MMM yy') =" & mn & " group by party.pname,format(target.targetmonth,'MMM yy'),val(format(target.targetmonth,'MM')) ,val(format(target.targetmonth,'yyyy'))"
		End If


		' Only invoices with paid below gross are kept. RemBill counts them and RemAmt adds up
		' gross minus paid. For example, two invoices of gross 1000 paid 400 and gross 500 paid 0
		' give RemBill 2 and RemAmt 1100.
		If UCase(forWhat) = "ASTRREM1" Then
			ass_SqlQuery = "SELECT party.pname as sname,format(sale.invdate,'MMM yy') as MonthNm,val(format(sale.invdate,'MM')) as MonthNo,val(format(sale.invdate,'yyyy')) as Monthyear, " _
				& "0 as expamt,0 as taramt,count(sale.invno) as RemBill ,sum(sale.gross-sale.paid) as remAmt " _
				& "FROM sale left join party on sale.salespersonno=party.pcode where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and party.pname=" & sn & " AND format(sale.invdate,'MMM yy')=" & mn & " and sale.paid<sale.gross group by " _
				& "party.pname,format(sale.invdate,'MMM yy'),val(format(sale.invdate,'MM')),val(format(sale.invdate,'yyyy'))"

		End If
		' Same as ASTRREM1, but over transferout rows.
		If UCase(forWhat) = "ASTRREM2" Then
			ass_SqlQuery = "SELECT party.pname as sname,format(tr.invdate,'MMM yy') as MonthNm,val(format(tr.invdate,'MM')) as MonthNo,val(format(tr.invdate,'yyyy')) as Monthyear, " _
				& "0 as expamt,0 as taramt,count(tr.invno) as RemBill ,sum(tr.gross-tr.paid) as remAmt " _
				& "FROM transferout as tr left join party on tr.salespersonno=party.pcode where tr.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and party.pname=" & sn & " AND format(tr.invdate,'MMM yy')=" & mn & " and tr.paid<tr.gross group by " _
				& "party.pname,format(tr.invdate,'MMM yy'),val(format(tr.invdate,'MM')),val(format(tr.invdate,'yyyy'))"
		End If

		' Each tail from here to ASTRCRETURN begins with " UNION ALL" and repeats the 14 columns
		' of ASTRS and ASTRT in the same order. It must be built with the same alias arguments as
		' the query it is appended to. SMTotalValue and TaxPer carry the constant 0.0001 in these
		' rows, and tp1 labels the row's source. Money rows come from credit detail lines.
		If UCase(forWhat) = "ASTRMONEY" Then
			ass_SqlQuery = " UNION ALL SELECT distinct " _
				& "'MONEY' as tp1,IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS FirstGroup, IIF([district].[districtname] IS NULL, 'BLANK', [district].[districtname]) AS " & asTag & ", " _
				& " iif([party].[pname] IS NULL, 'BLANK', [party].[pname])  as " & asTag1 & ", " _
				& " Format([money].[mdate],'MMM yy') AS MName, val(format([money].mdate, 'MM')) AS MonthNo, val(format([money].mdate, 'yyyy')) AS MonthYear, [SM].[pcode] AS SMNo, IIF([district].[districtno] IS NULL, 0, [district].[districtno])  AS " & asTagNo & ", " _
				& " iif(party.pcode IS NULL, 0, party.pcode)  AS " & asTagNo1 & ", " _
				& " 0.0001 AS SMTotalValue, 0.0001 AS TaxPer,0 as Expamt,0 as TarAmt " _
				& " FROM  (((([money] INNER JOIN  moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN [party] ON [moneydetail].[pcode] = [party].[pcode]) LEFT JOIN [party] AS SM ON [money].[salespersonno] = [SM].[pcode]) LEFT JOIN  [district] ON [party].[partydistrict] = [district].[districtno]) " _
				& " WHERE [money].mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and  SM.PNAME =" & sn & " AND format([money].mdate,'MMM yy') =" & mn & " AND moneydetail.acctype = 'Cr'"
		End If
		' Bounce rows are journal debit lines posted to parties whose accounttype is 1.
		If UCase(forWhat) = "ASTRCBOUNCE" Then
			ass_SqlQuery = " UNION ALL  SELECT distinct 'BOUNCE' as tp1, IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS FirstGroup, IIF([district].[districtname] IS NULL, 'BLANK', [district].[districtname]) AS " & asTag & ", " _
				& " iif([party].[pname] IS NULL, 'BLANK', [party].[pname]) as " & asTag1 & ", " _
				& " Format([journal].[mdate],'MMM yy') AS MName, val(format([journal].mdate, 'MM')) AS MonthNo, val(format([journal].mdate, 'yyyy')) AS MonthYear, [SM].[pcode] AS SMNo, IIF([district].[districtno] IS NULL, 0, [district].[districtno])  AS " & asTagNo & ", " _
				& " iif(party.pcode IS NULL, 0, party.pcode)  AS " & asTagNo1 & ", " _
				& " 0.0001 AS SMTotalValue, 0.0001 AS TaxPer,0 as Expamt,0 as TarAmt" _
				& " FROM (((([journal] INNER JOIN journaldetail ON [journal].mno = journaldetail.mno) LEFT JOIN [party] ON [journaldetail].[pcode] = [party].[pcode]) LEFT JOIN  [party] AS SM ON [journal].[salespersonno] = [SM].[pcode])" _
				& " LEFT JOIN [district] ON [party].[partydistrict] = [district].[districtno]) left join groupaccount on party.accounttype = groupaccount.groupaccno " _
				& " WHERE [journal].mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and   SM.PNAME =" & sn & " AND format([journal].mdate,'MMM yy') =" & mn & " AND journaldetail.acctype = 'Dr' and party.accounttype =1 "
		End If
		' Recover rows are journal credit lines to accounttype-1 parties. They are limited to
		' journals that also hold a debit line to a party of accounttype 16 or 17.
		If UCase(forWhat) = "ASTRCRECOVER" Then
			ass_SqlQuery = " UNION ALL SELECT distinct 'RECOVER' as tp1,IIf([SM].[pname] IS NULL, 'BLANK', [SM].[pname]) AS FirstGroup, IIF([district].[districtname] IS NULL, 'BLANK', [district].[districtname]) AS " & asTag & ", " _
				& " iif([party].[pname] IS NULL, 'BLANK', [party].[pname])  as " & asTag1 & ", " _
				& " Format([journal].[mdate],'MMM yy') AS MName, val(format([journal].mdate, 'MM')) AS MonthNo, val(format([journal].mdate, 'yyyy')) AS MonthYear, [SM].[pcode] AS SMNo, IIF([district].[districtno] IS NULL, 0, [district].[districtno])  AS " & asTagNo & ", " _
				& " iif(party.pcode IS NULL, 0, party.pcode)  AS " & asTagNo1 & ", " _
				& " 0.0001 AS SMTotalValue, 0.0001 AS TaxPer,0 as Expamt,0 as TarAmt " _
				& " FROM (((([journal] INNER JOIN journaldetail ON [journal].mno = journaldetail.mno) LEFT JOIN [party] ON [journaldetail].[pcode] = [party].[pcode]) LEFT JOIN [party] AS SM ON [journal].[salespersonno] = [SM].[pcode])" _
				& " LEFT JOIN  [district] ON [party].[partydistrict] = [district].[districtno]) left join Groupaccount on party.accounttype = groupaccount.groupaccno " _
				& " WHERE [journal].mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and  SM.PNAME =" & sn & " AND format([journal].mdate,'MMM yy') =" & mn & " AND journaldetail.acctype = 'Cr' and party.accounttype = 1  and journal.mno in" _
				& " (select jl.mno from ((journal as jl inner join journaldetail as jd on jl.mno=jd.mno) inner join party on jd.pcode=party.pcode)" _
				& " where jd.acctype='Dr' and party.accounttype in (16,17))"
		End If
        ' Unlike the other tails, the salesman here is reached through party.msrno, then
        ' msr.pcode, then the SM party, not through a salespersonno column. SM.PNAME = sn
        ' therefore drops rows whose party has no msr link.
        If UCase(forWhat) = "ASTRCRETURN" Then
            ass_SqlQuery = " union all SELECT distinct" _
                & " 'BOUNCE RETURN' as tp1,IIf([SM].[pname] Is Null,'BLANK',[SM].[pname]) AS FirstGroup," _
                & " IIf([district].[districtname] Is Null,'BLANK',[district].[districtname]) AS " & asTag & ", " _
                & " IIf([party].[pname] Is Null,'BLANK',[party].[pname])  as " & asTag1 & ", " _
                & " Format([voucher].[mdate],'MMM yy') AS MName,  Val(Format([voucher].mdate,'MM')) AS MonthNo, Val(Format([voucher].mdate,'yyyy')) AS MonthYear," _
                & " [sm].pcode as SMNo, IIf([district].[districtno] Is Null,0,[district].[districtno])  AS " & asTagNo & ", " _
                & " IIf(party.pcode Is Null,0,party.pcode)  AS " & asTagNo1 & ", " _
                & " 0.0001 AS SMTotalValue, 0.0001 AS TaxPer,0 as Expamt,0 as TarAmt" _
                & " FROM (((((voucher INNER JOIN voucherdetail ON voucher.mno = voucherdetail.mno)" _
                & " LEFT JOIN party ON voucherdetail.pcode = party.pcode)" _
                & " LEFT JOIN district ON party.partydistrict = district.districtno)" _
                & " LEFT JOIN groupaccount ON party.accounttype = groupaccount.groupaccno)" _
                & " LEFT JOIN msr ON party.msrno = msr.msrno) LEFT JOIN party AS sm ON msr.pcode = sm.pcode" _
                & " WHERE [voucher].mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and  SM.PNAME =" & sn & " AND format([voucher].mdate,'MMM yy') =" & mn & " AND voucherdetail.acctype = 'Dr' and party.accounttype =1"
        End If

		' The DISTINCT union tails line up with these 14 columns. SMTotalValue is quantity times
		' rate minus discount for each detail line, so 10 at 50 with 20 off gives 480. TaxPer is
		' prodwisetax*100/(gross-prodwisetax): gross 1180 with tax 180 gives 18. groupName is
		' inserted inside IN ( ), so it must already be a comma-separated list of SQL literals.
		If UCase(forWhat) = "ASTRS" Then

			ass_SqlQuery = "SELECT 'SALE' as tp1,IIf([SM].[pname] Is Null,'BLANK',[SM].[pname]) AS FirstGroup, " _
				& " IIF([district].[districtname] is null,'BLANK',[district].[districtname]) AS " & asTag & ", " _
				& " iif([party].[pname] is null,'BLANK',[party].[pname]) as " & asTag1 & ", " _
				& " Format([sale].[invdate],'MMM yy') AS MName, val(format(sale.invdate,'MM')) as MonthNo, " _
				& " val(format(sale.invdate,'yyyy')) as MonthYear, [SM].[pcode] as SMNo, IIF([district].[districtno] is null,0,[district].[districtno]) " _
				& "AS " & asTagNo & ", " _
				& " iif(party.pcode is null,0,party.pcode) as " & asTagNo1 & ", " _
				& "([saledetail].[quantity]*[saledetail].[rate])-[saledetail].[discount] AS SMTotalValue, (sale.prodwisetax*100/(sale.gross-sale.prodwisetax)) AS TaxPer,0 as Expamt,0 as TarAmt" _
				& " FROM (((([sale] LEFT JOIN [party] ON [sale].[pcode] = [party].[pcode]) LEFT JOIN [saledetail] ON [sale].[invno] = [saledetail].[invno]) LEFT JOIN [party] AS SM ON [sale].[salespersonno] = [SM].[pcode]) LEFT JOIN [district] ON [party].[partydistrict] = [district].[districtno]) LEFT JOIN [product] on [saledetail].[pno1]=[product].[pno1] " _
				& " WHERE [sale].invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and  SM.PNAME =" & sn & " AND format(sale.invdate,'MMM yy') =" & mn & " and [product].[groupname] in (" & groupName & ")"


		End If
		' Same as ASTRS column for column, with transferout and transferoutdetail in place of sale
		' and saledetail, and tp1 set to 'TOUT'.
		If UCase(forWhat) = "ASTRT" Then

            ass_SqlQuery = "SELECT 'TOUT' as tp1,IIf([SM].[pname] Is Null,'BLANK',[SM].[pname]) AS FirstGroup, " _
                & " IIF([district].[districtname] is null,'BLANK',[district].[districtname]) AS " & asTag & ", " _
                & " iif([party].[pname] is null,'BLANK',[party].[pname]) as " & asTag1 & ", " _
                & " Format([transferout].[invdate],'MMM yy') AS MName, val(format(transferout.invdate,'MM')) as MonthNo, " _
                & " val(format(transferout.invdate,'yyyy')) as MonthYear, [SM].[pcode] as SMNo, IIF([district].[districtno] is null,0,[district].[districtno]) " _
                & "AS " & asTagNo & ", " _
                & " iif(party.pcode is null,0,party.pcode) as " & asTagNo1 & ", " _
                & "([transferoutdetail].[quantity]*[transferoutdetail].[rate])-[transferoutdetail].[discount] AS SMTotalValue, (transferout.prodwisetax*100/(transferout.gross-transferout.prodwisetax)) AS TaxPer,0 as Expamt,0 as TarAmt" _
                & " FROM (((([transferout] LEFT JOIN [party] ON [transferout].[pcode] = [party].[pcode]) LEFT JOIN [transferoutdetail] ON [transferout].[invno] = [transferoutdetail].[invno]) LEFT JOIN [party] AS SM ON [transferout].[salespersonno] = [SM].[pcode]) LEFT JOIN [district] ON [party].[partydistrict] = [district].[districtno]) LEFT JOIN [product] on [transferoutdetail].[pno1]=[product].[pno1] " _
                & " WHERE [transferout].invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and  SM.PNAME =" & sn & " AND format(transferout.invdate,'MMM yy') =" & mn & " and [product].[groupname] in (" & groupName & ")"


		End If
		' If no key matched, the string is still the empty value set at its declaration.
		Return ass_SqlQuery
	End Function

	''' <summary>
	''' Tbl picks the source: "DISTRIBUTION" uses sale only, "TRANSFEROUT" uses transferout only,
	''' and any other value uses both joined by UNION ALL. forWhat sets the outer grouping and an
	''' extra filter, and HqtrOrParty supplies the headquarters or party name for that filter.
	''' </summary>
	Private Function as_DueDetails271012(ByVal Tbl As String, ByVal forWhat As String, ByVal sm As String, ByVal monthName As String, ByVal HqtrOrParty As String, ByVal constring As String, Optional ByVal p_Dt1 As String = "", Optional ByVal p_Dt2 As String = "") As String
		On Error Resume Next
		Dim logf As New clsPmsErrorLog
		Dim cnn As New ADODB.Connection
		' Errors are skipped, so a failed open or query leaves s1 and s2 empty, and the result can
		' then be just ":".
		cnn.Open(constring)
		Dim sqlSaleDue As String
		Dim sqlTransferoutDue As String
		Dim rsDue As ADODB.Recordset
		Dim s1, s2, s3 As String
		Dim b As String
		b = ""
		s3 = ""
		' With sm and monthName fixed, MONTH grouping yields one month group. Any forWhat other
		' than the three named here adds no GROUP BY, so the outer sums cover every inner row.
		If forWhat = "MONTH" Then
			s3 = " group by monthnm"
		ElseIf forWhat = "HQTR" Then
			s3 = " group by districtname"
			' A null district name is compared as 'BLANK', matching how the union queries label a
			' missing district. Replace doubles each single quote so that a name containing one
			' stays a valid literal.
			b = " and  iif(district.districtname IS NULL, 'BLANK', district.districtname)='" & Replace(HqtrOrParty, "'", "''") & "'"
		ElseIf forWhat = "PARTY" Then
			s3 = " group by partyname"
			b = " and SaleParty.pname ='" & Replace(HqtrOrParty, "'", "''") & "'"
		End If
		' The salesman is found through salespersonno and the customer through the SaleParty
		' alias, and the district comes from the customer. Only rows with paid below gross count,
		' and each inner row already holds a count and a sum for its own group.
		sqlSaleDue = "SELECT party.pname AS sname, Format(sale.invdate,'MMM yy') AS MonthNm, Val(Format(sale.invdate,'mm')) AS MonthNo, Val(Format(sale.invdate,'yyyy')) AS Monthyear,district.districtname,saleparty.pname as Partyname, Count(sale.invno) AS RemBill, Sum(sale.gross-sale.paid) AS remAmt FROM ((sale LEFT JOIN party ON sale.salespersonno = party.pcode) LEFT JOIN party AS SaleParty ON sale.pcode = SaleParty.pcode) LEFT JOIN district ON SaleParty.partydistrict = district.districtno WHERE sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and (((party.pname)='" & Replace(sm, "'", "''") & "') AND ((Format([sale].[invdate],'MMM yy'))='" & Replace(monthName, "'", "''") & "') AND ((sale.paid)<[sale].[gross]))" & b & " GROUP BY party.pname, Format(sale.invdate,'MMM yy'), Val(Format(sale.invdate,'mm')), Val(Format(sale.invdate,'yyyy')),district.districtname , saleparty.pname"
		sqlTransferoutDue = "SELECT party.pname AS sname, Format(transferout.invdate,'MMM yy') AS MonthNm, Val(Format(transferout.invdate,'mm')) AS MonthNo, Val(Format(transferout.invdate,'yyyy')) AS Monthyear,district.districtname,saleparty.pname as Partyname, Count(transferout.invno) AS RemBill, Sum(transferout.gross-transferout.paid) AS remAmt FROM ((transferout LEFT JOIN party ON transferout.salespersonno = party.pcode) LEFT JOIN party AS SaleParty ON transferout.pcode = SaleParty.pcode) LEFT JOIN district ON SaleParty.partydistrict = district.districtno WHERE transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and (((party.pname)='" & Replace(sm, "'", "''") & "') AND ((Format([transferout].[invdate],'MMM yy'))='" & Replace(monthName, "'", "''") & "') AND ((transferout.paid)<[transferout].[gross]))" & b & " GROUP BY party.pname, Format(transferout.invdate,'MMM yy'), Val(Format(transferout.invdate,'mm')), Val(Format(transferout.invdate,'yyyy')),district.districtname , saleparty.pname"
		' The outer query adds up RemBill and RemAmt across the inner rows. s3 groups by a column
		' the inner query exposes: monthnm, districtname or the Partyname alias.
		If Tbl = "DISTRIBUTION" Then
			s1 = "select sum(RemBill) as RemBill,sum(RemAmt) as RemAmt from" & " (" & sqlSaleDue & ")" & s3
		ElseIf Tbl = "TRANSFEROUT" Then
			s1 = "select sum(RemBill) as RemBill,sum(RemAmt) as RemAmt from" & " (" & sqlTransferoutDue & ") " & s3
		Else
			' UNION ALL keeps a sale row and a transfer-out row even when their values are equal,
			' so both sets of totals are counted.
			s1 = "select sum(RemBill) as RemBill,sum(RemAmt) as RemAmt from" & " (" & sqlSaleDue & " UNION ALL " & sqlTransferoutDue & ")" & s3
		End If
		rsDue = New ADODB.Recordset
		rsDue.Open(s1, cnn, ADODB.CursorTypeEnum.adOpenStatic)
		s1 = ""
		s2 = ""
		' The static cursor makes RecordCount reliable. With a GROUP BY and no matching invoices,
		' no row comes back and both parts stay empty. Only the first row is read.
		If rsDue.RecordCount > 0 Then
			' The bill count is padded to five digits and the amount gets two decimals, so 3 bills
			' totalling 1250.5 become "00003" and "1250.50".
			s1 = Format(rsDue("RemBill").Value, "00000")
			s2 = Format(rsDue("RemAmt").Value, "#######0.00")
		End If
		rsDue.Close()
		' The pieces are joined with a colon, giving "00003:1250.50" for the example above, or ":"
		' when no row was read.
		as_DueDetails271012 = s1 & ":" & s2
		' A State of 1 means the connection is open. The check skips Close when the earlier open
		' failed.
		If cnn.State = 1 Then cnn.Close()
	End Function

End Class
