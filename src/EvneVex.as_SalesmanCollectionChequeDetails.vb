' Adds up one salesman's cheque activity for one month and returns it as six values joined by
' "::". forWhat picks the scope: "SM" for the salesman alone, "HQTR" for one district and "PARTY"
' for one party, with SecondValue holding that district or party code. The flags cb, cr and cBr
' choose which of three grouped sub-queries are built. The chosen sub-queries are joined with
' UNION ALL, totalled by an outer query, and only the first row of that result is read. The
' connection is opened and closed within the call.
Option Strict Off
Option Explicit On


Imports ADODB
Partial Public Class EvneVex

    Private Function as_SalesmanCollectionChequeDetails(ByVal sm As Long, ByVal SecondValue As Long, ByVal forWhat As String, ByVal cb As Boolean, ByVal cr As Boolean, ByVal cBr As Boolean, ByVal mName As String, ByVal constring As String, Optional ByVal p_Dt1 As String = "", Optional ByVal p_Dt2 As String = "") As String
        ' A failing statement is skipped rather than raised, so the caller sees only the returned
        ' string.
        On Error Resume Next

        Dim l_ErrorLog As New clsPmsErrorLog
        Dim p_newCon As New ADODB.Connection
        p_newCon.Open(constring)
        ' The result starts as six zeros, the same shape a filled result has.
        as_SalesmanCollectionChequeDetails = "0::0::0::0::0::0"
        Dim drSql As String = ""
        Dim crSql As String = ""
        Dim cbrSql As String = ""
        Dim RSD As New ADODB.Recordset

        ' Doubling each quote keeps a quote in the month label from ending the SQL string literal
        ' it is placed in.
        mName = Replace(mName, "'", "''")
        ' The dates are wrapped in # delimiters below, so any # already in the text would break
        ' the date literal.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' Each branch sets up to three SQL strings. A flag left False leaves its string empty, and
        ' that part is then left out of the union.
        If forWhat = "SM" Then
            If cb Then
                ' Matches journals with a debit line to an accounttype 1 party and a credit line
                ' (jd1) to an accounttype 16 or 17 party. It sums that credit line and counts the
                ' journal numbers. The zero columns keep the nine-column layout the union needs.
                drSql = "SELECT Format(journal.mdate,'MMM yy') AS MName, DRParty.pcode AS PartyCode, DRParty.partydistrict,Sum(jd1.cramount) AS cb, 0 AS cr, 0 AS cbr,count(journal.mno) as ChequeBounce,0 as ChequeReturn,0 as ChequeBounceReturn FROM ((((journal INNER JOIN journaldetail ON journal.mno = journaldetail.mno) INNER JOIN journaldetail jd1 ON journal.mno = jd1.mno) LEFT OUTER JOIN party CRParty ON jd1.pcode = CRParty.pcode) LEFT OUTER JOIN party DRParty ON journaldetail.pcode = DRParty.pcode)  WHERE journal.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and journal.salespersonno=" & sm & " and  (CRParty.accounttype IN (16, 17)) AND (journaldetail.dramount > 0) AND (jd1.acctype = 'CR') AND (DRParty.accounttype = 1) AND format(journal.mdate ,'MMM yy')='" & mName & "'  GROUP BY Format(journal.mdate,'MMM yy'), DRParty.pcode, DRParty.accounttype, DRParty.partydistrict"

            End If
            If cr Then
                ' This is the reverse of the query above: a credit line to an accounttype 1 party
                ' and a debit line to an accounttype 16 or 17 party. In this branch, PartyCode and
                ' district come from DRParty, the side on the 16/17 account.
                crSql = "SELECT Format(journal.mdate,'MMM yy') AS MName, DRParty.pcode AS PartyCode, DRParty.partydistrict,0 AS cb, Sum(journaldetail.cramount) AS cr, 0 AS cbr,0 as ChequeBounce,count(journal.mno) as ChequeReturn,0 as ChequeBounceReturn FROM  ((((journal INNER JOIN journaldetail ON journal.mno = journaldetail.mno) INNER JOIN journaldetail jd1 ON journal.mno = jd1.mno) LEFT OUTER JOIN party CRParty ON journaldetail.pcode = CRParty.pcode) LEFT OUTER JOIN party DRParty ON jd1.pcode = DRParty.pcode) WHERE journal.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and journal.salespersonno=" & sm & " and  (CRParty.accounttype = 1) AND (journaldetail.cramount > 0) AND (jd1.acctype = 'DR') AND (DRParty.accounttype IN (16, 17)) AND format(journal.mdate ,'MMM yy')='" & mName & "'  GROUP BY Format(journal.mdate,'MMM yy'), DRParty.pcode, DRParty.accounttype, DRParty.partydistrict"

            End If
            If cBr Then

                ' Uses the voucher tables. The salesman is matched through msr.pcode, reached via
                ' the debit party's msrno, rather than through journal.salespersonno.
                cbrSql = "SELECT Format(voucher.mdate,'MMM yy') AS MName, DRParty.pcode AS PartyCode, DRParty.partydistrict,0 AS cb, 0 AS cr, Sum(voucherdetail.dramount) AS cbr, 0 as ChequeBounce,0 as ChequeReturn,count(voucher.mno) as ChequeBounceReturn  FROM ((msr RIGHT OUTER JOIN party DRParty ON msr.msrno = DRParty.msrno) RIGHT OUTER JOIN (((voucher INNER JOIN voucherdetail ON voucher.mno = voucherdetail.mno) INNER JOIN voucherdetail jd1 ON voucher.mno = jd1.mno) LEFT OUTER JOIN party CRParty ON jd1.pcode = CRParty.pcode) ON DRParty.pcode = voucherdetail.pcode) WHERE voucher.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and  (CRParty.accounttype IN (16, 17)) AND (DRParty.accounttype = 1) AND (voucherdetail.dramount > 0) AND (jd1.acctype = 'CR') AND format(voucher.mdate ,'MMM yy')='" & mName & "' AND msr.pcode= " & sm & "  GROUP BY Format(voucher.mdate,'MMM yy'), DRParty.pcode, DRParty.accounttype, DRParty.partydistrict"

            End If

        ElseIf forWhat = "HQTR" Then

            If cb Then

                ' The same as the "SM" query, with the debit party's district fixed to
                ' SecondValue.
                drSql = "SELECT Format(journal.mdate,'MMM yy') AS MName, DRParty.pcode AS PartyCode, DRParty.partydistrict,Sum(jd1.cramount) AS cb, 0 AS cr, 0 AS cbr,count(journal.mno) as ChequeBounce,0 as ChequeReturn,0 as ChequeBounceReturn FROM ((((journal INNER JOIN journaldetail ON journal.mno = journaldetail.mno) INNER JOIN journaldetail jd1 ON journal.mno = jd1.mno) LEFT OUTER JOIN party CRParty ON jd1.pcode = CRParty.pcode) LEFT OUTER JOIN party DRParty ON journaldetail.pcode = DRParty.pcode)  WHERE journal.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and journal.salespersonno=" & sm & " and  (CRParty.accounttype IN (16, 17)) AND (journaldetail.dramount > 0) AND (jd1.acctype = 'CR') AND (DRParty.accounttype = 1) AND format(journal.mdate ,'MMM yy')='" & mName & "'  AND drParty.partydistrict=" & SecondValue & " GROUP BY Format(journal.mdate,'MMM yy'), DRParty.pcode, DRParty.accounttype, DRParty.partydistrict"

            End If
            If cr Then
                ' Unlike the "SM" version, PartyCode, district and grouping come from CRParty, the
                ' accounttype 1 side, and that party's district must equal SecondValue.
                crSql = "SELECT Format(journal.mdate,'MMM yy') AS MName, CRParty.pcode AS PartyCode, CRParty.partydistrict,0 AS cb, Sum(journaldetail.cramount) AS cr, 0 AS cbr,0 as ChequeBounce,count(journal.mno) as ChequeReturn,0 as ChequeBounceReturn FROM  ((((journal INNER JOIN journaldetail ON journal.mno = journaldetail.mno) INNER JOIN journaldetail jd1 ON journal.mno = jd1.mno) LEFT OUTER JOIN party CRParty ON journaldetail.pcode = CRParty.pcode) LEFT OUTER JOIN party DRParty ON jd1.pcode = DRParty.pcode) WHERE journal.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and journal.salespersonno=" & sm & " and  (CRParty.accounttype = 1) AND (journaldetail.cramount > 0) AND (jd1.acctype = 'DR') AND (DRParty.accounttype IN (16, 17)) AND format(journal.mdate ,'MMM yy')='" & mName & "'   AND crParty.partydistrict=" & SecondValue & " GROUP BY Format(journal.mdate,'MMM yy'), CRParty.pcode, CRParty.accounttype, CRParty.partydistrict"

            End If
            If cBr Then

                ' The voucher query is limited to debit parties in district SecondValue.
                cbrSql = "SELECT Format(voucher.mdate,'MMM yy') AS MName, DRParty.pcode AS PartyCode, DRParty.partydistrict,0 AS cb, 0 AS cr, Sum(voucherdetail.dramount) AS cbr,0 as ChequeBounce,0 as ChequeReturn,count(voucher.mno) as ChequeBounceReturn FROM ((msr RIGHT OUTER JOIN party DRParty ON msr.msrno = DRParty.msrno) RIGHT OUTER JOIN (((voucher INNER JOIN voucherdetail ON voucher.mno = voucherdetail.mno) INNER JOIN voucherdetail jd1 ON voucher.mno = jd1.mno) LEFT OUTER JOIN party CRParty ON jd1.pcode = CRParty.pcode) ON DRParty.pcode = voucherdetail.pcode) WHERE voucher.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and (CRParty.accounttype IN (16, 17)) AND (DRParty.accounttype = 1) AND (voucherdetail.dramount > 0) AND (jd1.acctype = 'CR') AND format(voucher.mdate ,'MMM yy')='" & mName & "' AND msr.pcode = " & sm & "   AND drParty.partydistrict=" & SecondValue & " GROUP BY Format(voucher.mdate,'MMM yy'), DRParty.pcode, DRParty.accounttype, DRParty.partydistrict"
            End If

        ElseIf forWhat = "PARTY" Then

            If cb Then
                ' Here SecondValue is a party code, matched against the debit party.
                drSql = "SELECT Format(journal.mdate,'MMM yy') AS MName, DRParty.pcode AS PartyCode, DRParty.partydistrict,Sum(jd1.cramount) AS cb, 0 AS cr, 0 AS cbr,count(journal.mno) as ChequeBounce,0 as ChequeReturn,0 as ChequeBounceReturn FROM ((((journal INNER JOIN journaldetail ON journal.mno = journaldetail.mno) INNER JOIN journaldetail jd1 ON journal.mno = jd1.mno) LEFT OUTER JOIN party CRParty ON jd1.pcode = CRParty.pcode) LEFT OUTER JOIN party DRParty ON journaldetail.pcode = DRParty.pcode)  WHERE journal.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and journal.salespersonno=" & sm & " and  (CRParty.accounttype IN (16, 17)) AND (journaldetail.dramount > 0) AND (jd1.acctype = 'CR') AND (DRParty.accounttype = 1) AND format(journal.mdate ,'MMM yy')='" & mName & "'  AND drparty.pcode=" & SecondValue & " GROUP BY Format(journal.mdate,'MMM yy'), DRParty.pcode, DRParty.accounttype, DRParty.partydistrict"

            End If
            If cr Then

                ' The party filter and grouping use CRParty, the accounttype 1 side of the
                ' reversed entry.
                crSql = "SELECT Format(journal.mdate,'MMM yy') AS MName, CRParty.pcode AS PartyCode, CRParty.partydistrict,0 AS cb, Sum(journaldetail.cramount) AS cr, 0 AS cbr,0 as ChequeBounce,count(journal.mno) as ChequeReturn,0 as ChequeBounceReturn FROM  ((((journal INNER JOIN journaldetail ON journal.mno = journaldetail.mno) INNER JOIN journaldetail jd1 ON journal.mno = jd1.mno) LEFT OUTER JOIN party CRParty ON journaldetail.pcode = CRParty.pcode) LEFT OUTER JOIN party DRParty ON jd1.pcode = DRParty.pcode) WHERE journal.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and journal.salespersonno=" & sm & " and  (CRParty.accounttype = 1) AND (journaldetail.cramount > 0) AND (jd1.acctype = 'DR') AND (DRParty.accounttype IN (16, 17)) AND format(journal.mdate ,'MMM yy')='" & mName & "'   AND Crparty.pcode=" & SecondValue & " GROUP BY Format(journal.mdate,'MMM yy'), CRParty.pcode, CRParty.accounttype, CRParty.partydistrict"

            End If
            If cBr Then

                ' The voucher query is limited to the single debit party SecondValue.
                cbrSql = "SELECT Format(voucher.mdate,'MMM yy') AS MName, DRParty.pcode AS PartyCode, DRParty.partydistrict,0 AS cb, 0 AS cr, Sum(voucherdetail.dramount) AS cbr, 0 as ChequeBounce,0 as ChequeReturn,count(voucher.mno) as ChequeBounceReturn  FROM ((msr RIGHT OUTER JOIN party DRParty ON msr.msrno = DRParty.msrno) RIGHT OUTER JOIN (((voucher INNER JOIN voucherdetail ON voucher.mno = voucherdetail.mno) INNER JOIN voucherdetail jd1 ON voucher.mno = jd1.mno) LEFT OUTER JOIN party CRParty ON jd1.pcode = CRParty.pcode) ON DRParty.pcode = voucherdetail.pcode) WHERE voucher.mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and (CRParty.accounttype IN (16, 17)) AND (DRParty.accounttype = 1) AND (voucherdetail.dramount > 0) AND (jd1.acctype = 'CR') AND format(voucher.mdate ,'MMM yy')='" & mName & "' AND msr.pcode= " & sm & "  AND DRParty.pcode = " & SecondValue & " GROUP BY Format(voucher.mdate,'MMM yy'), DRParty.pcode, DRParty.accounttype, DRParty.partydistrict"

            End If

        End If



        Dim SQuery As String

        ' The union is built in the fixed order cb, cr, cbr. For example, with cb and cBr set and
        ' cr clear, it is drSql followed by " union all " and then cbrSql.
        Dim unionSql As String = ""

        If drSql <> "" Then
            unionSql = drSql
        End If

        If crSql <> "" Then
            If unionSql = "" Then
                unionSql = crSql
            Else
                ' UNION ALL keeps rows that are identical across parts, so matching amounts from
                ' different sources are not merged away.
                unionSql = unionSql & " union all " & crSql
            End If

        End If

        If cbrSql <> "" Then
            If unionSql = "" Then
                unionSql = cbrSql
            Else
                unionSql = unionSql & " union all " & cbrSql
            End If
        End If


        Dim ss As String = ""
        If forWhat = "SM" Then
            ' Every part already filters to one month label, so grouping by MName gives at most
            ' one row. The iif turns a null sum into 0 for the amounts, while the three counts are
            ' summed as they are.
            SQuery = "select iif(sum(cb) is null,0,sum(cb)) as cb, iif(sum(cr) is null,0,sum(cr)) as cr, iif(sum(cbr) is null,0,sum(cbr)) as cbr,sum(ChequeBounce) as ChequeBounce,sum(ChequeReturn) as ChequeReturn,sum(ChequeBounceReturn) as ChequeBounceReturn from (" & unionSql & ") group by MName"
        ElseIf forWhat = "HQTR" Then
            ' Rows are grouped by month and district. The district filter in the sub-queries
            ' normally leaves a single group.
            SQuery = "select iif(sum(cb) is null,0,sum(cb)) as cb, iif(sum(cr) is null,0,sum(cr)) as cr, iif(sum(cbr) is null,0,sum(cbr)) as cbr,sum(ChequeBounce) as ChequeBounce,sum(ChequeReturn) as ChequeReturn,sum(ChequeBounceReturn) as ChequeBounceReturn from (" & unionSql & ") group by MName,partydistrict"
        ElseIf forWhat = "PARTY" Then
            ' Rows are grouped by month and party code, and the party filter in each part normally
            ' leaves a single group.
            SQuery = "select iif(sum(cb) is null,0,sum(cb)) as cb, iif(sum(cr) is null,0,sum(cr)) as cr, iif(sum(cbr) is null,0,sum(cbr)) as cbr,sum(ChequeBounce) as ChequeBounce,sum(ChequeReturn) as ChequeReturn,sum(ChequeBounceReturn) as ChequeBounceReturn from (" & unionSql & ") group by MName,partycode"
        End If


        ' A static cursor is used so that RecordCount below gives a real count.
        RSD.Open(SQuery, p_newCon, CursorTypeEnum.adOpenStatic)


        ' With no matching rows, the result stays six zeros.
        If RSD.RecordCount > 0 Then
            ' Only the current first row is read, in the order cb, cr, cbr, bounce count, return
            ' count, bounce-return count. For example, totals 1500, 0 and 200 with counts 3, 0 and
            ' 1 give "1500::0::200::3::0::1".
            as_SalesmanCollectionChequeDetails = RSD.Fields("cb").Value & "::" & RSD.Fields("cr").Value & "::" & RSD.Fields("cbr").Value & "::" & RSD.Fields("chequebounce").Value & "::" & RSD.Fields("chequereturn").Value & "::" & RSD.Fields("chequebouncereturn").Value
        Else
            as_SalesmanCollectionChequeDetails = "0::0::0::0::0::0"
        End If

        RSD.Close()

        ' The state is checked so that Close is called only on a connection that is actually open.
        If p_newCon.State = ADODB.ObjectStateEnum.adStateOpen Then
            p_newCon.Close()
        End If
    End Function


End Class
