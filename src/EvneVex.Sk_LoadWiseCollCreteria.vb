' Lets the user pick company orders and then the sale and transfer-out invoices billed against
' them, using two passes of the shared SK_FrmCusparty selection grid. A first query lists orders
' in the date range, optionally for named salesmen, and Sk_LoadCusparty fills the grid with them.
' The chosen order numbers feed correlated subqueries that find the invoices linked to those
' orders. Those invoice numbers, or a plain date-range filter when none are found, build the
' second grid of invoices. After each grid the code reads the tick column of MSHFlexGrid1,
' collects quoted number lists and closes the form.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
    ''' <summary>
    ''' P_RTYPE chooses the invoice kind: 1 is sales, 2 is transfers out and 3 is both. P_TSalesman
    ''' is pasted straight into SQL In (...) lists, so it must already be a comma-separated list of
    ''' quoted names, or blank for all salesmen. p_Dt1 and p_Dt2 go between # delimiters as date
    ''' literals. The function opens its own connection from constring and never assigns a return
    ''' value.
    ''' </summary>
    Public Function Sk_LoadWiseCollCreteria(ByVal P_RTYPE As Object, ByVal P_TSalesman As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal constring As String)
        ' Any failing statement is skipped and execution continues at the next one, so a failed
        ' query shows up only as later checks finding no rows.
        On Error Resume Next
        Dim mErrObj As New clsPmsErrorLog()
        Dim Minvdate1, Minvdate2, Cnt As Integer, OrdSno As String, ZRecord, ZQuery As String, TCap, TColWid, TColAlign As String, srl, MCN, ItemGrp, ZDistCode1, ZDistCode2, ZDistName1, ZDistName2, ZStr, ZStr1 As String, TRow, TR, TQty As Integer, TAmt1, Gross, Txsamt1, Txn1, gTaxper1, Pcgrosspercent, TAmt2, Txsamt2, Txn2, gTaxper12, Pcgrosspercent1 As Double
        Dim Sno, SubTot, SubTot1, SubQty As Double, TAmt, TTAmt, gTAmt, gTTAmt As Double, Pcgross, Pctaxable, Pctax1, Pctax2 As Double
        Dim RecFlag As Integer
        Dim L_SCon As ADODB.Connection
        L_SCon = New ADODB.Connection
        L_SCon.Open(constring)
        Dim minvdate, maxvdate, ZFlag As Integer
        Dim CollQuery, InvQuery As String, DBCreditSno, RBCreditSno As String, InvSno As String, EntrySno As String
        Dim MTempSno, TempSno As String
        Dim RecordValue As String
        Dim TRecordValue As String
        Dim Condi, TCondi, Remarks As String
        Dim Alldistrict As Object
        Dim Conditioninv, Conditioninv2 As String
        Dim TSalesman() As Object
        Dim CountRecord As Integer
        Dim NRecordValue As Object

        Dim NewCond, CountCond, NewCond2, CountCond2, DbSno, RbSno, InvType3, InvType4, InvType, InvType1, STRI As String
        Dim MRs As New ADODB.Recordset
        Dim TSalesType As String
        Dim Rno As Object
        Dim cntFlag As Integer

        ' Built as a quoted SQL list so it can go straight into Type In (...); a P_RTYPE other
        ' than 1, 2 or 3 leaves it empty.
        If P_RTYPE = 1 Then
            TSalesType = "'SALE'"
        End If

        If P_RTYPE = 2 Then
            TSalesType = "'TOUT'"
        End If

        If P_RTYPE = 3 Then
            TSalesType = "'SALE','TOUT'"
        End If


        ' Cnt counts the invoices linked to the chosen orders, and later decides between the
        ' invoice-number filter and the plain date-range filter.
        Cnt = 0

        ' With salesmen named, Party is INNER JOINed and filtered by name; otherwise a LEFT JOIN
        ' keeps orders whose Salespersonno matches no party.
        If LTrim(RTrim(P_TSalesman)) <> "" Then
            MRs = Nothing
            MRs = New ADODB.Recordset
            MRs.Open("SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode Where Party.Pname In (" & P_TSalesman & ") And companyorder.date Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And CompanyOrderbilldetails.Type In (" & TSalesType & ") Order BY companyorder.sno", L_SCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Else
            MRs = Nothing
            MRs = New ADODB.Recordset
            MRs.Open("SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode Where companyorder.date Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And CompanyOrderbilldetails.Type In (" & TSalesType & ") Order BY companyorder.sno", L_SCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        ' The static cursor makes RecordCount the true row count; zero orders skips the first grid
        ' entirely and leaves Cnt at 0.
        CountRecord = MRs.RecordCount
        If CountRecord > 0 Then
            If LTrim(RTrim(P_TSalesman)) <> "" Then
                ' One grid row per order: GROUP BY collapses the bill-detail rows and CountOfInvno
                ' gives the number of bills linked to the order. Party is the salesman and party_1
                ' is the order's customer.
                ZQuery = "SELECT companyorder.sno, Format(companyorder.date,'dd/MM/yy'), Party.Pname,party_1.pname, district.districtname, companyorder.noofitem, Count(CompanyOrderbilldetails.Invno) AS CountOfInvno, companyorder.narration FROM (((companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode) LEFT JOIN party As party_1 ON companyorder.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where Party.Pname In (" & P_TSalesman & ") And companyorder.date Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And CompanyOrderbilldetails.Type In (" & TSalesType & ") GROUP BY companyorder.sno, companyorder.date,party.pname, party_1.pname, district.districtname, companyorder.noofitem, companyorder.narration ORDER BY companyorder.sno, companyorder.date"
            Else
                ZQuery = "SELECT companyorder.sno, Format(companyorder.date,'dd/MM/yy'), Party.Pname,party_1.pname, district.districtname, companyorder.noofitem, Count(CompanyOrderbilldetails.Invno) AS CountOfInvno, companyorder.narration FROM (((companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode) LEFT JOIN party As party_1 ON companyorder.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where companyorder.date Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And CompanyOrderbilldetails.Type In (" & TSalesType & ") GROUP BY companyorder.sno, companyorder.date,party.pname, party_1.pname, district.districtname, companyorder.noofitem, companyorder.narration ORDER BY companyorder.sno, companyorder.date"
            End If
            ' Captions, widths and alignments are comma lists matched in order to the query's
            ' eight columns.
            RecordValue = "NO,DATE,SALESMAN,PARTY NAME,HQtr,N.ITEM,N.BILLS,NARRATION"
            TColWid = "1000,1000,3000,3000,2000,1000,1000,4000"
            TColAlign = "1,1,1,1,1,1,1,1"
            Remarks = "Select Invoice Wise Report"
            ' After this returns, the choices are read from MSHFlexGrid1 on SK_FrmCusparty: grid
            ' column 1 holds the tick mark, and query field k (counting from 0) appears in grid
            ' column k+2.
            Call Sk_ModCusparty.Sk_LoadCusparty(ZQuery, 0, RecordValue, TColWid, TColAlign, 1, L_SCon, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Remarks, "", "", False)
            ' Rows = 1 means only the header row is present, so the function stops without
            ' collecting anything.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
            cntFlag = 0
            ' If any row is ticked (column 1 equals 1), cntFlag becomes 5 and only ticked rows are
            ' used; with nothing ticked, every row is taken.
            For Rno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rno, 1) = 1 Then
                    cntFlag = 5
                    Exit For
                End If
            Next Rno
            ' Column 2 holds companyorder.sno, so orders 12 and 15 give MTempSno "12,15", which is
            ' pasted unquoted into the In lists below.
            For Rno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cntFlag = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rno, 1) = 1 Then
                    If MTempSno = "" Then
                        MTempSno = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rno, 2)
                    Else
                        MTempSno = MTempSno & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rno, 2)
                    End If
                End If
            Next Rno
            If Not IsNothing(MRs) Then
                If MRs.State = 1 Then
                    MRs.Close()
                End If
                MRs = Nothing
            End If
            ' '0' seeds each quoted list so it is never empty; invoice numbers are appended after
            ' it, giving for example "'0','S101','S102'".
            DBCreditSno = "'0'"
            RBCreditSno = "'0'"
            ' Correlated count of bill-detail rows that tie the outer Sale.Invno to a chosen
            ' order. Because And binds tighter than Or, it matches either an invoice date inside
            ' the order's fromdate to todate window or one equal to the order date, both with type
            ' SALE.
            InvType4 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & MTempSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & MTempSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
            ' Same test for Transferout invoices, using type TOUT.
            InvType3 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & MTempSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & MTempSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"
            ' The iif turns a Null count into 0, so an invoice qualifies only when at least one
            ' linking row exists; each branch tags its rows with a literal Type.
            InvType1 = "SELECT 'SALE' As Type, sale.invno As Invno, sale.invdate As Invdate FROM sale Where iif((" & InvType4 & ")Is Not Null,(" & InvType4 & "),0) > (0)"
            InvType = "SELECT 'TOUT' As Type, Transferout.invno As Invno, Transferout.invdate As Invdate FROM Transferout Where iif((" & InvType3 & ")Is Not Null,(" & InvType3 & "),0) > (0)"
            MRs = Nothing
            MRs = New ADODB.Recordset
            ' Both kinds are queried here whatever P_RTYPE is. UNION drops duplicate rows, and
            ' ordering by date, then number, fixes the order in which the lists are built.
            MRs.Open(InvType1 & " UNION " & InvType & " Order By Invdate,Invno", L_SCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            CountRecord = MRs.RecordCount
            If CountRecord > 0 Then
                Do While MRs.State = 1 AndAlso Not MRs.EOF
                    ' Sale numbers go to DBCreditSno and transfer-out numbers go to RBCreditSno,
                    ' each quoted for use in an In list.
                    If MRs.Fields("Type").Value = "SALE" Then
                        If DBCreditSno = "" Then
                            DBCreditSno = "'" & MRs.Fields("Invno").Value & "'"
                        Else
                            DBCreditSno = DBCreditSno & ",'" & MRs.Fields("Invno").Value & "'"
                        End If
                    ElseIf MRs.Fields("Type").Value = "TOUT" Then
                        If RBCreditSno = "" Then
                            RBCreditSno = "'" & MRs.Fields("Invno").Value & "'"
                        Else
                            RBCreditSno = RBCreditSno & ",'" & MRs.Fields("Invno").Value & "'"
                        End If
                    End If
                    MRs.MoveNext()
                    ' Cnt ends as the number of linked invoices of either kind.
                    Cnt = Val(Cnt) + 1
                Loop
            End If
            ' The first grid is closed before the second pass reuses the same form.
            SK_FrmCusparty.Close()
        End If

        If Not IsNothing(MRs) Then
            If MRs.State = 1 Then
                MRs.Close()
            End If
            MRs = Nothing
        End If

        Dim TempTSales, STR, STRI1, MCN1 As String
        ' When linked invoices were found, rows are limited to those invoice numbers rather than
        ' to a date range.
        If Val(Cnt) > 0 Then
            If LTrim(RTrim(TempSno)) <> "" Then
                ' Each comma-separated entry becomes an Invno prefix pattern (the entry plus %),
                ' and the per-entry conditions are joined with OR.
                TSalesman = Split(TempSno, ",")
                For Rno = LBound(TSalesman) To UBound(TSalesman)
                    MCN = TSalesman(Rno) & "%"
                    If LTrim(RTrim(P_TSalesman)) <> "" Then
                        ' TempTSales filters the Sale branch and STRI filters the Transferout
                        ' branch; the salesman test is repeated inside each OR'd term because And
                        ' binds tighter than Or.
                        TCondi = "Sale.Invno In (" & DBCreditSno & ") And Sale.Invno Like '" & MCN & "' And Party.Pname In (" & P_TSalesman & ")"
                        TRecordValue = "Transferout.Invno In (" & RBCreditSno & ") And Transferout.Invno Like '" & MCN & "' And Party.Pname In (" & P_TSalesman & ")"
                    Else
                        TCondi = "Sale.Invno In (" & DBCreditSno & ") And Sale.Invno Like '" & MCN & "'"
                        TRecordValue = "Transferout.Invno In (" & RBCreditSno & ") And Transferout.Invno Like '" & MCN & "'"
                    End If

                    If TempTSales = "" Then
                        TempTSales = TCondi
                    Else
                        TempTSales = TempTSales & " OR " & TCondi
                    End If
                    If STRI = "" Then
                        STRI = TRecordValue
                    Else
                        STRI = STRI & " OR " & TRecordValue
                    End If

                Next Rno
            Else
                If LTrim(RTrim(P_TSalesman)) <> "" Then
                    TempTSales = "Sale.Invno In (" & DBCreditSno & ") And Party.Pname In (" & P_TSalesman & ")"
                    STRI = "Transferout.Invno In (" & RBCreditSno & ") And Party.Pname In (" & P_TSalesman & ")"
                Else
                    ' The lists alone decide the rows here, with no test on the invoice's own
                    ' date.
                    TempTSales = "Sale.Invno In (" & DBCreditSno & ")"
                    STRI = "Transferout.Invno In (" & RBCreditSno & ")"
                End If
            End If
        Else
            ' Reached when no orders were found or none had linked invoices, so the invoice date
            ' itself now bounds the rows.
            If LTrim(RTrim(TempSno)) <> "" Then
                TSalesman = Split(TempSno, ",")
                For Rno = LBound(TSalesman) To UBound(TSalesman)
                    MCN = TSalesman(Rno) & "%"
                    If LTrim(RTrim(P_TSalesman)) <> "" Then
                        TCondi = "Sale.Invno Like '" & MCN & "' And Party.Pname In (" & P_TSalesman & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                        TRecordValue = "Transferout.Invno Like '" & MCN & "' And Party.Pname In (" & P_TSalesman & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    Else
                        TCondi = "Sale.Invno Like '" & MCN & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                        TRecordValue = "Transferout.Invno Like '" & MCN & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    End If

                    If TempTSales = "" Then
                        TempTSales = TCondi
                    Else
                        TempTSales = TempTSales & " OR " & TCondi
                    End If
                    If STRI = "" Then
                        STRI = TRecordValue
                    Else
                        STRI = STRI & " OR " & TRecordValue
                    End If

                Next Rno
            Else

                ' Plain fallback: the salesman names, if any, plus the invoice date range.
                If LTrim(RTrim(P_TSalesman)) <> "" Then
                    TempTSales = "Party.Pname In (" & P_TSalesman & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    STRI = "Party.Pname In (" & P_TSalesman & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                Else
                    TempTSales = "Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    STRI = "Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                End If
            End If
        End If
        ' Reset to the seed so the second pass rebuilds both lists only from the invoices the user
        ' picks.
        DBCreditSno = "'0'"
        RBCreditSno = "'0'"
        ' P_RTYPE picks the Sale query, the Transferout query, or both joined by UNION. Party is
        ' the salesman and Party_1 is the customer, and district is LEFT JOINed so customers
        ' without a district still appear.
        If P_RTYPE = 1 Then
            ' Ordering by date, then Len(Invno), then Invno sorts numbers with the same prefix
            ' numerically within a day: S9 (length 2) comes before S10 (length 3), which plain
            ' text order would reverse.
            ZQuery = "Select " & ZStr1 & "+ Sale.Invno As Invno,Format(Sale.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Sale.Gross,'########0.00') As Gross,Sale.Invno As Invno1,'SALE' AS Type,Len(Sale.Invno) As Linv,Sale.Invdate As Invdate1 From ((Sale INNER JOIN Party On Sale.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & TempTSales & " Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno"
        ElseIf P_RTYPE = 2 Then
            ZQuery = "Select " & ZStr & "+ Transferout.Invno As Invno,Format(Transferout.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Transferout.Gross,'########0.00') As Gross,Transferout.Invno As Invno1,'TOUT' AS Type,Len(Transferout.Invno) As Linv,Transferout.Invdate As Invdate1 From ((Transferout INNER JOIN Party On Transferout.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & STRI & " Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno"
        ElseIf P_RTYPE = 3 Then
            STR = "Select " & ZStr1 & "+ Sale.Invno As Invno,Format(Sale.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Sale.Gross,'########0.00') As Gross,Sale.Invno As Invno1,'SALE' AS Type,Len(Sale.Invno) As Linv,Sale.Invdate As Invdate1 From ((Sale INNER JOIN Party On Sale.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & TempTSales & ""
            STRI1 = "Select " & ZStr & "+ Transferout.Invno As Invno,Format(Transferout.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Transferout.Gross,'########0.00') As Gross,Transferout.Invno As Invno1,'TOUT' AS Type,Len(Transferout.Invno) As Linv,Transferout.Invdate As Invdate1 From ((Transferout INNER JOIN Party On Transferout.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & STRI & ""
            ' The combined rows are ordered by the output names Invdate1, Linv and Invno, keeping
            ' the same date-then-length rule across both kinds.
            ZQuery = STR & " UNION " & STRI1 & " Order By Invdate1,Linv,Invno"
        End If
        ' Only the first four columns are meant to be seen. The last four get width 1 and carry
        ' the raw Invno1, Type, length and date values that the selection loop reads back.
        RecordValue = "INV NO,DATE,PARTY NAME,GROSS,INVNO1,TYPE,LINV,INVDATE"
        TColWid = "1800,1000,3000,1500,1,1,1,1"
        TColAlign = "1,1,1,7,1,1,1,1"
        Remarks = "Select Invoice Wise Report"
        Call Sk_ModCusparty.Sk_LoadCusparty(ZQuery, 0, RecordValue, TColWid, TColAlign, 1, L_SCon, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Remarks, "", "", False)
        ' With no invoice rows, the function stops before reading any selections.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        cntFlag = 0
        DBCreditSno = "'0'"
        RBCreditSno = "'0'"
        ' The same tick rule applies as in the first grid: any ticked row restricts collection to
        ' the ticked rows.
        For Rno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rno, 1) = 1 Then
                cntFlag = 5
                Exit For
            End If
        Next Rno
        For Rno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If cntFlag = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rno, 1) = 1 Then
                ' Grid column 7 is the Type field and column 6 is the unformatted Invno1, so a
                ' ticked SALE row S101 turns DBCreditSno into "'0','S101'".
                DbSno = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rno, 7)
                RbSno = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rno, 6)
                If DbSno = "SALE" Then
                    If DBCreditSno = "" Then
                        DBCreditSno = "'" & RbSno & "'"
                    Else
                        DBCreditSno = DBCreditSno & ",'" & RbSno & "'"
                    End If
                ElseIf DbSno = "TOUT" Then
                    If RBCreditSno = "" Then
                        RBCreditSno = "'" & RbSno & "'"
                    Else
                        RBCreditSno = RBCreditSno & ",'" & RbSno & "'"
                    End If
                End If
            End If
        Next Rno
        ' Check1's state is captured as 1 or 0 before the form is closed.
        If SK_FrmCusparty.Check1.Checked Then
            RecFlag = 1
        Else
            RecFlag = 0
        End If
        SK_FrmCusparty.Close()
        ' The recordset is closed only when open (State 1), then released.
        If Not IsNothing(MRs) Then
            If MRs.State = 1 Then
                MRs.Close()
            End If
            MRs = Nothing
        End If
    End Function
End Class
