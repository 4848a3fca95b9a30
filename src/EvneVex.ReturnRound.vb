' Computes a two-decimal balance for one party account over a date range from an Access-style
' database through ADODB. ReturnRound opens its own connection and checks that the party exists.
' It also returns zero when the period starts before the company's yearfrom date. Otherwise DC
' picks a side: the cramount or the dramount totals of five detail tables for the party, plus
' signed bill-column totals from sale, purchase, transfer, wholesale, credit and debit tables.
' Each total turns NULL into zero, every recordset and the connection are closed, and the result
' is one group of totals minus another.
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' constring opens the connection, acc is the party code, cdtt and cdtt2 bound the range, and
    ''' DC picks the side (1 or 2). With no As clause the function returns Object: a formatted
    ''' string on the full path, the Double 0 on the early-date path, and nothing assigned when the
    ''' party is missing.
    ''' </summary>
    Public Function ReturnRound(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Integer)
        ' With Resume Next, a failing Open, field read or conversion does not raise to the caller;
        ' execution carries on with the next statement.
        On Error Resume Next
        Dim Cn1 As New clsPmsErrorLog
        Dim cn As New Connection
        ' The connection belongs to this call, and each of the three exit paths below closes it if
        ' it is open.
        cn.Open(constring)
        Dim mfromtot, vfromtot, rfromtot, jfromtot, mjfromtot As Double
        Dim mtotot, vtotot, rtotot, jtotot, mjtotot As Double
        Dim dbt As Double
        Dim crt As Double
        Dim totcl As Double
        Dim psb As Double
        Dim pur As Double
        Dim crrecd As Double
        Dim bil As String
        Dim cdat, cdat2 As Date
        Dim ocl As Double
        Dim dbrecd As Double
        Dim dbcreditwscnt As Double
        Dim crcreditwscnt As Double
        Dim dbcreditcnt As Double
        Dim crcreditcnt As Double
        Dim dbfree As Double
        Dim crfree As Double
        Dim dbopn, cropn, dbtot, crtot As Double
        Dim r2 As New Recordset, mtot As New Recordset, vtot As New Recordset, jtot As New Recordset, rtot As New Recordset, mjtot As New Recordset
        Dim rfrom As New Recordset, crsls As New Recordset, deb As New Recordset, crpbr As New Recordset, pursls As New Recordset, sls As New Recordset
        Dim mfrom As New Recordset, vfrom As New Recordset, jfrom As New Recordset, rjfrom As New Recordset, mjfrom As New Recordset, dbpbr As New Recordset, dbsls As New Recordset
        ' ocl is never changed after this, so it is both the early-date return value and a zero
        ' term in the final sum.
        dbtot = 0
        crtot = 0
        dbopn = 0
        cropn = 0
        totcl = 0
        crt = 0
        ocl = 0
        rfrom = Nothing
        rfrom = New Recordset
        ' Only the yearfrom field of the company recordset's current row is read.
        rfrom.Open("select * from company", cn)
        ' The party row is used only to check that it exists; none of its fields are read.
        r2.Open("select * from party where party.pcode=" & acc, cn)
        ' When no party matches acc, the function exits without assigning ReturnRound, so the
        ' caller receives Nothing rather than a number.
        If r2.EOF Then
            If rfrom.State = 1 Then rfrom.Close()
            If r2.State = 1 Then r2.Close()
            If cn.State = 1 Then cn.Close()
            Exit Function
        End If

        cdat2 = cdtt2
        ' cdat briefly holds the company's yearfrom, only for the comparison below.
        cdat = rfrom("yearfrom").Value
        ' A range that starts before yearfrom skips every query. For example, yearfrom 01/04/2024
        ' with cdtt 15/03/2024 returns 0.
        If cdat > cdtt Then
            totcl = ocl
            ReturnRound = totcl
            If rfrom.State = 1 Then rfrom.Close()
            If r2.State = 1 Then r2.Close()
            If cn.State = 1 Then cn.Close()
        Else

            ' From here cdat is the range start. Every query uses between, so both cdtt and cdtt2
            ' are included.
            cdat = cdtt

            ' bil supplies the column name that the bill-table queries below sum and filter on; it
            ' is assigned only when acc is 8.
            If acc = 8 Then
                bil = "roundedoff"
            End If

            ' DC 2 loads the cramount totals and one sign filter for each bill table; DC 1 loads
            ' the dramount totals with the opposite filters. Any other DC opens none of these
            ' recordsets.
            If DC = 2 Then
                mfrom = Nothing
                mfrom = New Recordset
                ' Each date literal takes characters 4-5, 1-2 and 7-10 of the date's string form.
                ' A date that renders as 05/03/2024 becomes #03-05-2024#, month first, and every
                ' query below builds its dates the same way.
                mfrom.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

                vfrom = Nothing
                vfrom = New Recordset
                ' The voucher totals are restricted to the party (pcode = acc) and to voucher
                ' headers dated in the range, like the money totals above.
                vfrom.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

                jfrom = Nothing
                jfrom = New Recordset
                ' The journal total is aliased vfromtot, and it is read back under that name
                ' further down.
                jfrom.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

                rjfrom = Nothing
                rjfrom = New Recordset
                ' Here the mno and mdate filter comes from footerdetail itself rather than from a
                ' separate header table.
                rjfrom.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

                mjfrom = Nothing
                mjfrom = New Recordset
                mjfrom.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

                sls = Nothing
                sls = New Recordset
                ' Unlike the detail-table totals, the bill-table totals have no pcode filter; they
                ' cover every row in the range. On this side, sale keeps values of zero or more.
                sls.Open("select sum(sale." & bil & ") as billtot from sale where invdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " >=0 ", cn)


                pursls = Nothing
                pursls = New Recordset
                ' Purchase keeps values of zero or less here and strictly positive values on DC 1,
                ' so each row with a value falls on exactly one side. A zero counts only on DC 2.
                pursls.Open("select sum(purchase." & bil & ") as billtot from purchase where sdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " <=0 ", cn)

                dbpbr = Nothing
                dbpbr = New Recordset
                ' The transferout and transferin totals include only rows with postinginaccount
                ' set to true.
                dbpbr.Open("select sum(transferout." & bil & ") as billtot from transferout where invdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " >=0 and postinginaccount = true", cn)

                crpbr = Nothing
                crpbr = New Recordset
                crpbr.Open("select sum(transferin." & bil & ") as billtot from transferin where sdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " <=0 and postinginaccount = true", cn)

                dbsls = Nothing
                dbsls = New Recordset
                dbsls.Open("select sum(wholesale." & bil & ") as billtot from wholesale where invdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " >= 0", cn)


                crsls = Nothing
                crsls = New Recordset
                ' The credit total sums the roundedoff column, while its sign filter uses the bil
                ' column.
                crsls.Open("select sum(credit.roundedoff) as purtot from credit where creditdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & "<= 0 and postinginaccount = true", cn)

                deb = Nothing
                deb = New Recordset
                deb.Open("select sum(debit." & bil & ") as purtot from debit where creditdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & "> 0 and postinginaccount = true", cn)

                ' A SUM over no rows gives NULL, which becomes 0. Otherwise Format makes a
                ' two-decimal string that converts back to Double, e.g. 1234.5 becomes "1234.50"
                ' and then 1234.5.
                If IsDBNull(mfrom("mfromtot").Value) Then
                    mfromtot = 0
                Else
                    mfromtot = Format(mfrom("mfromtot").Value, "##########0.00")
                End If

                If IsDBNull(vfrom("vfromtot").Value) Then
                    vfromtot = 0
                Else
                    vfromtot = Format(vfrom("vfromtot").Value, "##########0.00")
                End If
                ' jfrom is read through the vfromtot alias given in its query.
                If IsDBNull(jfrom("vfromtot").Value) Then
                    jfromtot = 0
                Else
                    jfromtot = Format(jfrom("vfromtot").Value, "###########0.00")
                End If

                If IsDBNull(rjfrom("vfromtot").Value) Then
                    rfromtot = 0
                Else
                    rfromtot = Format(rjfrom("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(mjfrom("vfromtot").Value) Then
                    mjfromtot = 0
                Else
                    mjfromtot = Format(mjfrom("vfromtot").Value, "#########0.00")
                End If

            Else


                ' The DC 1 side loads the dramount totals; the cramount totals keep their zero
                ' starting values.
                If DC = 1 Then


                    mtot = Nothing
                    mtot = New Recordset
                    ' This is the same money and party filter as on the DC 2 side, but summing
                    ' dramount.
                    mtot.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

                    vtot = Nothing
                    vtot = New Recordset
                    vtot.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)


                    jtot = Nothing
                    jtot = New Recordset
                    jtot.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

                    rtot = Nothing
                    rtot = New Recordset
                    rtot.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

                    mjtot = Nothing
                    mjtot = New Recordset
                    mjtot.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

                    sls = Nothing
                    sls = New Recordset
                    ' Sale keeps only strictly negative values on this side, the mirror of its
                    ' zero-or-more filter for DC 2.
                    sls.Open("select sum(sale." & bil & ") as billtot from sale where invdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " <0 ", cn)

                    dbpbr = Nothing
                    dbpbr = New Recordset
                    dbpbr.Open("select sum(transferout." & bil & ") as billtot from transferout where invdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " <0 and postinginaccount = true", cn)

                    dbsls = Nothing
                    dbsls = New Recordset
                    dbsls.Open("select sum(wholesale." & bil & ") as billtot from wholesale where invdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " < 0", cn)

                    crsls = Nothing
                    crsls = New Recordset
                    crsls.Open("select sum(credit.roundedoff) as purtot from credit where creditdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & "> 0 and postinginaccount = true", cn)

                    pursls = Nothing
                    pursls = New Recordset
                    pursls.Open("select sum(purchase." & bil & ") as billtot from purchase where sdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " >0 ", cn)

                    crpbr = Nothing
                    crpbr = New Recordset
                    crpbr.Open("select sum(transferin." & bil & ") as billtot from transferin where sdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & " >0 and postinginaccount = true", cn)


                    deb = Nothing
                    deb = New Recordset
                    deb.Open("select sum(debit." & bil & ") as purtot from debit where creditdate between #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "# and #" & Mid(cdat2, 4, 2) & "-" & Mid(cdat2, 1, 2) & "-" & Mid(cdat2, 7, 4) & "# and " & bil & "< 0 and postinginaccount = true", cn)

                    ' Each dramount total follows the same rule as the cramount totals: NULL
                    ' becomes 0, and other values are rounded to two decimals.
                    If IsDBNull(mtot("mtotot").Value) Then
                        mtotot = 0
                    Else
                        mtotot = Format(mtot("mtotot").Value, "##########0.00")
                    End If

                    If IsDBNull(vtot("vtotot").Value) Then
                        vtotot = 0
                    Else
                        vtotot = Format(vtot("vtotot").Value, "#########0.00")
                    End If
                    If IsDBNull(jtot("vtotot").Value) Then
                        jtotot = 0
                    Else
                        jtotot = Format(jtot("vtotot").Value, "########0.00")
                    End If

                    If IsDBNull(rtot("vtotot").Value) Then
                        rtotot = 0
                    Else
                        rtotot = Format(rtot("vtotot").Value, "##########0.00")
                    End If

                    If IsDBNull(mjtot("vtotot").Value) Then
                        mjtotot = 0
                    Else
                        mjtotot = Format(mjtot("vtotot").Value, "#########0.00")
                    End If

                End If
            End If


            ' These reads run after either branch and use the bill-table recordsets that the
            ' chosen DC branch opened. crt holds the sale total.
            If IsDBNull(sls("billtot").Value) Then
                crt = 0
            Else
                crt = Format(sls("billtot").Value, "##########0.00")
            End If

            ' dbt holds the purchase total.
            If IsDBNull(pursls("billtot").Value) Then
                dbt = 0
            Else
                dbt = Format(pursls("billtot").Value, "###########0.00")
            End If

            ' dbfree holds the transferin total.
            If IsDBNull(crpbr("billtot").Value) Then
                dbfree = 0
            Else
                dbfree = Format(crpbr("billtot").Value, "#########0.00")
            End If

            dbcreditwscnt = 0

            ' dbcreditwscnt holds the wholesale total.
            If IsDBNull(dbsls("billtot").Value) Then
                dbcreditwscnt = 0
            Else
                dbcreditwscnt = Format(dbsls("billtot").Value, "#########0.00")
            End If
            crcreditcnt = 0
            ' crcreditcnt holds the credit total.
            If IsDBNull(crsls("purtot").Value) Then
                crcreditcnt = 0
            Else
                crcreditcnt = Format(crsls("purtot").Value, "##########0.00")
            End If


            ' crcreditwscnt holds the debit-table total.
            If IsDBNull(deb("purtot").Value) Then
                crcreditwscnt = 0
            Else
                crcreditwscnt = Format(deb("purtot").Value, "##########0.00")
            End If
            ' crfree stays zero, so its place in the subtracted group changes nothing.
            crfree = 0
            crfree = 0
            ' dbrecd holds the transferout total.
            If IsDBNull(dbpbr("billtot").Value) Then
                dbrecd = 0
            Else
                dbrecd = Format(dbpbr("billtot").Value, "#########0.00")
            End If

            ' Each recordset is closed only if its State is 1 (open) and is then released.
            ' Recordsets from the branch not taken were never opened, so only their release runs.
            If Not IsNothing(sls) Then
                If sls.State = 1 Then sls.Close()
                sls = Nothing
            End If
            If Not IsNothing(mfrom) Then
                If mfrom.State = 1 Then mfrom.Close()
                mfrom = Nothing
            End If
            If Not IsNothing(mtot) Then
                If mtot.State = 1 Then mtot.Close()
                mtot = Nothing
            End If
            If Not IsNothing(vfrom) Then
                If vfrom.State = 1 Then vfrom.Close()
                vfrom = Nothing
            End If
            If Not IsNothing(vtot) Then
                If vtot.State = 1 Then vtot.Close()
                vtot = Nothing
            End If
            If Not IsNothing(jfrom) Then
                If jfrom.State = 1 Then jfrom.Close()
                jfrom = Nothing
            End If
            If Not IsNothing(jtot) Then
                If jtot.State = 1 Then jtot.Close()
                jtot = Nothing
            End If
            If Not IsNothing(rtot) Then
                If rtot.State = 1 Then rtot.Close()
                rtot = Nothing
            End If
            If Not IsNothing(mjtot) Then
                If mjtot.State = 1 Then mjtot.Close()
                mjtot = Nothing
            End If
            If Not IsNothing(crsls) Then
                If crsls.State = 1 Then crsls.Close()
                crsls = Nothing
            End If
            If Not IsNothing(deb) Then
                If deb.State = 1 Then deb.Close()
                deb = Nothing
            End If
            If Not IsNothing(crpbr) Then
                If crpbr.State = 1 Then crpbr.Close()
                crpbr = Nothing
            End If
            If Not IsNothing(rfrom) Then
                If rfrom.State = 1 Then rfrom.Close()
                rfrom = Nothing
            End If
            If Not IsNothing(r2) Then
                If r2.State = 1 Then r2.Close()
                r2 = Nothing
            End If
            If Not IsNothing(pursls) Then
                If pursls.State = 1 Then pursls.Close()
                pursls = Nothing
            End If
            If Not IsNothing(rjfrom) Then
                If rjfrom.State = 1 Then rjfrom.Close()
                rjfrom = Nothing
            End If
            If Not IsNothing(mjfrom) Then
                If mjfrom.State = 1 Then mjfrom.Close()
                mjfrom = Nothing
            End If
            If Not IsNothing(dbpbr) Then
                If dbpbr.State = 1 Then dbpbr.Close()
                dbpbr = Nothing
            End If
            If Not IsNothing(dbsls) Then
                If dbsls.State = 1 Then dbsls.Close()
                dbsls = Nothing
            End If

            ' psb and pur are added to the sum as zeros. dbcreditcnt and crrecd are reset but do
            ' not appear in it.
            psb = 0
            pur = 0
            dbcreditcnt = 0
            crrecd = 0
            ' Added group: the five dramount totals plus the purchase, transferin and credit
            ' totals. Subtracted group: the five cramount totals plus the sale, wholesale,
            ' transferout and debit totals. For example, with DC 1, moneydetail 500, journaldetail
            ' 200, purchase 2.10 and sale -3.40, the result is 500 + 200 + 2.10 - (-3.40) =
            ' 705.50.
            totcl = Val(mtotot) + Val(vtotot) + Val(jtotot) + Val(rtotot) + Val(mjtotot) + Val(psb) + Val(pur) + Val(ocl) + Val(crcreditcnt) + Val(dbt) + Val(dbfree) - (Val(mfromtot) + Val(vfromtot) + Val(jfromtot) + Val(rfromtot) + Val(mjfromtot) + Val(crt) + Val(dbcreditwscnt) + Val(dbrecd) + Val(crfree) + Val(crcreditwscnt))

            ' The connection is closed before returning, after all the recordsets have been
            ' released.
            If cn.State = 1 Then cn.Close()
            ' The result is returned as a two-decimal string, so 705.5 becomes "705.50".
            ReturnRound = Format(totcl, "##########0.00")
        End If
    End Function
End Class
