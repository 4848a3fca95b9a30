' Builds a month-by-month gross value grid for each party (with its town), grouped under a rep or
' salesperson name, for a chosen period and set of reps. One of several Access SQL texts is picked
' from three switches: whether reps come from the msr table or from a salesperson field, whether
' monthly credits are subtracted, and whether sales, transfers out or both are counted. A first
' pass writes one row per party, placing each query row's value under the header whose short month
' name matches. A second pass walks the same months again to fill the quarter (Q), half-year (HF,
' SF) and FY columns from those month cells. Headers and totals rely on both passes stepping
' through the months in the same order.
Partial Public Class EvneVex
    Public Sub nk_SD_RS_MONTH_SR(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal msrn As Object, ByVal hqtr As Object, ByVal IN_CD As Integer, ByVal h_cdt1 As Date, ByVal cc As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any step that fails is skipped and the sub goes on with the next statement, so a failed
        ' query or field read leaves the grid as far as it got.
        On Error Resume Next
        Dim ER_Log As New clsPmsErrorLog()
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        Dim sssq As String
        Dim SSSSQ_RS As String
        Dim ssssq As String
        Dim sq As String
        Dim S1sq As String
        Dim v1sq As String
        Dim S_C As String
        Dim n As Integer
        Dim ctr As Integer
        Dim ctr1 As Integer
        Dim total As Double, total1 As Double, amt As Double, amt1 As Double
        Dim cnt As Long
        Dim SS As New ADODB.Recordset
        Dim cdate1 As Date, cdate2 As Date
        ' letterformat 0 shows the form; any other value builds the grid on a hidden form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "|| SD-RS Month SR Srwise Val Report (Special Report) ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, (FontStyle.Bold))
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "SD-RS Month SR Srwise Val Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "SD-RS Month SR Srwise Val Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        myform.MSHFlexGrid1.set_Cols(3)
        ' Setting Rows to 0 and then adding one leaves only the header row, so each data row is
        ' added later by growing Rows by one.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        n = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "SL")
        myform.MSHFlexGrid1.set_ColWidth(n, 800)
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)

        n = n + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "RS / SR NAME")
        myform.MSHFlexGrid1.set_ColWidth(n, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)

        n = n + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "TOWN")
        myform.MSHFlexGrid1.set_ColWidth(n, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        ' Cols is raised one step ahead of n throughout, so there is always a spare column at
        ' index n for the next header, and FY lands in the last column.
        n = n + 1
        cdate1 = cdt1
        cdate2 = cdt2
        ctr = 0
        ctr1 = 0
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
        ' One month column per month from cdt1 to cdt2, with extra columns after quarter months.
        ' For April to March the headers run Apr May Jun Q1 Jul Aug Sep Q2 HF Oct Nov Dec Q3 Jan
        ' Feb Mar Q4 SF, then FY: 22 columns with the three fixed ones.
        Do While cdate1 <= cdate2
            myform.MSHFlexGrid1.set_TextMatrix(0, n, Format(cdate1, "MMM"))
            myform.MSHFlexGrid1.set_ColWidth(n, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(n, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
            n = n + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            'Monthly Q
            If (Month(cdate1) = 6 Or (Month(cdate1) = 9 Or (Month(cdate1) = 12 Or Month(cdate1) = 3))) Then
                ' Quarters are numbered in the order their months are met, so a period starting in
                ' January calls the March quarter Q1.
                ctr = ctr + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, n, "Q" & Val(ctr))
                myform.MSHFlexGrid1.set_ColWidth(n, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(n, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
                n = n + 1
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
                ' September also closes a half, so HF follows its quarter column.
                If Month(cdate1) = 9 Then
                    myform.MSHFlexGrid1.set_TextMatrix(0, n, "HF")
                    myform.MSHFlexGrid1.set_ColWidth(n, 1500)
                    myform.MSHFlexGrid1.set_ColAlignment(n, 7)
                    myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
                    n = n + 1
                    myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
                End If
                ' March also closes a half, so SF follows its quarter column.
                If Month(cdate1) = 3 Then
                    myform.MSHFlexGrid1.set_TextMatrix(0, n, "SF")
                    myform.MSHFlexGrid1.set_ColWidth(n, 1500)
                    myform.MSHFlexGrid1.set_ColAlignment(n, 7)
                    myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
                    n = n + 1
                    myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
                End If
            End If
            'Monthly Q
            cdate1 = DateAdd(DateInterval.Month, 1, cdate1)
        Loop

        ' A period with none of the quarter months gets one plain Q column, which the totals pass
        ' fills with the sum of all months.
        If ctr = 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, n, "Q")
            myform.MSHFlexGrid1.set_ColWidth(n, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(n, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
            n = n + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
        End If

        ' n is not followed by a Cols increase here, because FY is the last column.
        myform.MSHFlexGrid1.set_TextMatrix(0, n, "FY")
        myform.MSHFlexGrid1.set_ColWidth(n, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        n = n + 1
        ' With cc above 0, the codes in msrn are matched against msr.msrno through each party's
        ' msrno; otherwise they are matched against the salesperson code stored on credit, sale or
        ' transfer out.
        If (cc > 0) Then
            ' P_SC holds one row per party per month (grouped by YYMM), summing that month's
            ' credit amounts, so it can be joined to sales by party code and the same YYMM.
            S_C = "" & _
            " (SELECT party.pname AS party1,party.pcode as pcode, sum(IIF(CREDIT.AMOUNT IS NULL,0,CREDIT.AMOUNT)) AS CAMT, format(CREDIT.CREDITDATE,'MMM') AS mdate1, FORMAT(CREDIT.CREDITDATE,'YYMM') AS m_date1 FROM (CREDIT " & _
            "LEFT JOIN party ON party.pcode=CREDIT.pcode) LEFT JOIN msr ON party.msrno=msr.msrno " & _
            "WHERE MSR.MSRNO IN(" & msrn & ") AND CREDIT.CREDITDATE " & _
            "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
            "GROUP BY msr.msrname, party.pname,party.pcode, format(CREDIT.CREDITDATE,'MMM'), FORMAT(CREDIT.CREDITDATE,'YYMM')) AS P_SC"
        Else
            S_C = "" & _
            " (SELECT party.pname AS party1,party.pcode as pcode, sum(IIF(CREDIT.AMOUNT IS NULL,0,CREDIT.AMOUNT)) AS CAMT, format(CREDIT.CREDITDATE,'MMM') AS mdate1, FORMAT(CREDIT.CREDITDATE,'YYMM') AS m_date1 FROM (CREDIT " & _
            "LEFT JOIN party ON party.pcode=CREDIT.pcode) LEFT JOIN party as salesman ON salesman.pcode=credit.salespersonno " & _
            "WHERE credit.salespersonno IN(" & msrn & ") AND CREDIT.CREDITDATE " & _
            "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
            "GROUP BY party.pname,party.pcode, format(CREDIT.CREDITDATE,'MMM'), FORMAT(CREDIT.CREDITDATE,'YYMM')) AS P_SC"
        End If
        ' p_Dt1 and p_Dt2 go straight into #...# literals, so they must be month-first strings;
        ' msrn goes inside IN(...) as a comma list.
        If (cc > 0) Then
            ' IN_CD 1 subtracts the month's credits from gross. MAX is used because the single
            ' P_SC row repeats on every sale row of that party and month: three sales with a 200
            ' credit give 200, where SUM would give 600.
            If IN_CD = 1 Then 'IN CALCULATION OF MSR/PSR/DP
                ' P_RTYPE 1 counts sales, 2 counts transfers out, and any other value counts both.
                If P_RTYPE = 1 Then
                    sssq = "" & _
                    "SELECT msr.msrname, party.pname AS party,party.pcode, party.city AS city, sum(sale.gross)-IIF(max(p_sc.camt) is null,0,max(p_sc.camt)) AS gross, " & _
                    "format(sale.invdate,'MMM') AS mdate, FORMAT(sale.invdate,'YYMM') AS m_date FROM ((sale LEFT JOIN party ON " & _
                    "party.pcode=sale.pcode) LEFT JOIN msr ON party.msrno=msr.msrno)LEFT JOIN " & S_C & " ON (P_SC.Pcode=PARTY.Pcode AND P_SC.m_date1=FORMAT(sale.invdate,'YYMM')) " & _
                    " WHERE MSR.MSRNO IN(" & msrn & ") AND SALE.INVDATE " & _
                    "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "GROUP BY msr.msrname, party.pname,party.pcode, format(sale.invdate,'MMM'), FORMAT(sale.invdate,'YYMM'), party.city " & _
                    "ORDER BY msr.msrname, party.pname, FORMAT(sale.invdate,'YYMM')"
                Else
                    If P_RTYPE = 2 Then
                        sssq = "" & _
                        "SELECT msr.msrname, party.pname AS party,party.pcode, party.city AS city, sum(TRANSFEROUT.gross)-IIF(max(p_sc.camt) is null,0,max(p_sc.camt)) AS gross, " & _
                        "format(TRANSFEROUT.invdate,'MMM') AS mdate, FORMAT(TRANSFEROUT.invdate,'YYMM') AS m_date FROM ((TRANSFEROUT LEFT JOIN party ON " & _
                        "party.pcode=TRANSFEROUT.pcode) LEFT JOIN msr ON party.msrno=msr.msrno)LEFT JOIN " & S_C & " ON (P_SC.Pcode=PARTY.Pcode AND P_SC.m_date1=FORMAT(TRANSFEROUT.invdate,'YYMM')) " & _
                        " WHERE MSR.MSRNO IN(" & msrn & ") AND TRANSFEROUT.INVDATE " & _
                        "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                        "GROUP BY msr.msrname, party.pname,party.pcode, format(TRANSFEROUT.invdate,'MMM'), FORMAT(TRANSFEROUT.invdate,'YYMM'), party.city " & _
                        "ORDER BY msr.msrname, party.pname, FORMAT(TRANSFEROUT.invdate,'YYMM')"
                    Else
                        ' For the combined case each half carries its gross and the month's credit
                        ' separately, so the credit can be taken off once after the two are
                        ' merged.
                        SSSSQ_RS = "" & _
                         "SELECT msr.msrname AS msrname, party.pname AS party1,party.pcode as pcode, party.city AS city, sum(sale.gross) AS gross1, max(p_sc.camt) AS camt1, " & _
                         "format(sale.invdate,'MMM') AS mdate, FORMAT(sale.invdate,'YYMM') AS m_date FROM ((sale LEFT JOIN party ON " & _
                         "party.pcode=sale.pcode) LEFT JOIN msr ON party.msrno=msr.msrno)LEFT JOIN " & S_C & " ON (P_SC.Pcode=PARTY.Pcode AND P_SC.m_date1=FORMAT(sale.invdate,'YYMM'))" & _
                         " WHERE MSR.MSRNO IN(" & msrn & ") AND SALE.INVDATE " & _
                         "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                         "GROUP BY msr.msrname, party.pname,PARTY.PCODE, format(sale.invdate,'MMM'), FORMAT(sale.invdate,'YYMM'), party.city "
                        ssssq = "" & _
                         "SELECT msr.msrname AS  msrname, party.pname AS party1,party.pcode as pcode, party.city AS city, sum(TRANSFEROUT.gross) AS gross1, max(p_sc.camt) AS camt1, " & _
                         "format(TRANSFEROUT.invdate,'MMM') AS mdate, FORMAT(TRANSFEROUT.invdate,'YYMM') AS m_date FROM ((TRANSFEROUT LEFT JOIN party ON " & _
                         "party.pcode=TRANSFEROUT.pcode) LEFT JOIN msr ON party.msrno=msr.msrno)LEFT JOIN " & S_C & " ON (P_SC.Pcode=PARTY.Pcode AND P_SC.m_date1=FORMAT(TRANSFEROUT.invdate,'YYMM'))" & _
                         " WHERE MSR.MSRNO IN(" & msrn & ") AND TRANSFEROUT.INVDATE " & _
                         "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                         "GROUP BY msr.msrname, party.pname,PARTY.PCODE, format(TRANSFEROUT.invdate,'MMM'), FORMAT(TRANSFEROUT.invdate,'YYMM'), party.city "
                        ' UNION ALL keeps equal rows from both sources. The outer query sums gross
                        ' and subtracts MAX of the credit once: sale 1000 plus transfer 500 with a
                        ' 200 credit gives 1300, not 1100.
                        sssq = " SELECT msrname, party1 AS PARTY, city, sum(GROSS1)-IIF(max(camt1) is null,0,max(camt1)) AS gross,  mdate,  m_date FROM (" & SSSSQ_RS & " UNION ALL " & _
                         ssssq & ") GROUP BY msrname, party1, city ,  mdate,  m_date ORDER BY msrname, party1,  m_date"
                    End If
                End If
            Else
                ' Without credits, only gross is summed per rep, party, town and month.
                If P_RTYPE = 1 Then
                    sssq = "" & _
                    "SELECT msr.msrname, party.pname AS party, party.city AS city, sum(sale.gross) AS gross, format(sale.invdate,'MMM') AS mdate, " & _
                    "FORMAT(sale.invdate,'YYMM') AS m_date FROM ((sale LEFT JOIN party ON party.pcode=sale.pcode) " & _
                    "LEFT JOIN msr ON party.msrno=msr.msrno) WHERE MSR.MSRNO IN(" & msrn & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY msr.msrname, party.pname, format(sale.invdate,'MMM'), FORMAT(sale.invdate,'YYMM'), party.city ORDER BY msr.msrname, " & _
                    "party.pname, " & _
                    "FORMAT(sale.invdate,'YYMM')"
                Else
                    If P_RTYPE = 2 Then
                        sssq = "" & _
                        "SELECT msr.msrname, party.pname AS party, party.city AS city, sum(TRANSFEROUT.gross) AS gross, format(TRANSFEROUT.invdate,'MMM') AS mdate, " & _
                        "FORMAT(TRANSFEROUT.invdate,'YYMM') AS m_date FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) " & _
                        "LEFT JOIN msr ON party.msrno=msr.msrno WHERE MSR.MSRNO IN(" & msrn & ")" & _
                        " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                        "  GROUP BY msr.msrname, party.pname, format(TRANSFEROUT.invdate,'MMM'), FORMAT(TRANSFEROUT.invdate,'YYMM'), party.city ORDER BY " & _
                        "msr.msrname, party.pname, " & _
                        "FORMAT(TRANSFEROUT.invdate,'YYMM')"
                    Else
                        S1sq = "" & _
                        "SELECT msr.msrname AS msrname, party.pname AS party, party.city AS city, sum(sale.gross) AS gross1, format(sale.invdate,'MMM') AS mdate, " & _
                        "FORMAT(sale.invdate,'YYMM') AS m_date FROM (sale LEFT JOIN party ON party.pcode=sale.pcode) " & _
                        "LEFT JOIN msr ON party.msrno=msr.msrno WHERE MSR.MSRNO IN(" & msrn & ")" & _
                        " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY msr.msrname, party.pname, format(sale.invdate,'MMM'), FORMAT(sale.invdate,'YYMM'), party.city "
                        v1sq = "" & _
                        "SELECT msr.msrname AS  msrname, party.pname AS party, party.city AS city, sum(TRANSFEROUT.gross) AS gross1, format(TRANSFEROUT.invdate,'MMM') AS mdate, " & _
                        "FORMAT(TRANSFEROUT.invdate,'YYMM') AS m_date FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) " & _
                        "LEFT JOIN msr ON party.msrno=msr.msrno WHERE MSR.MSRNO IN(" & msrn & ")" & _
                        " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY msr.msrname, party.pname, format(TRANSFEROUT.invdate,'MMM'), FORMAT(TRANSFEROUT.invdate,'YYMM'), party.city "
                        ' Sales and transfers out are added per month here; UNION ALL keeps a sale
                        ' and a transfer of equal amount from merging into one.
                        sssq = " SELECT msrname,  PARTY, city, sum(GROSS1) AS gross, " & _
                         " mdate,  m_date FROM (" & S1sq & " UNION ALL " & v1sq & _
                         ") GROUP BY msrname, party, city , " & _
                         " mdate,  m_date ORDER BY msrname, party, " & _
                         " m_date"
                    End If
                End If
            End If
        Else
            ' Salesperson variant: the rep name comes from the party table joined a second time as
            ' SALESMAN on the salesperson code, and the queries are otherwise built the same way.
            If IN_CD = 1 Then 'IN CALCULATION OF MSR/PSR/DP
                If P_RTYPE = 1 Then
                    sssq = "" & _
                    "SELECT SALESMAN.PNAME AS msrname, party.pname AS party,party.pcode, party.city AS city, sum(sale.gross)-IIF(max(p_sc.camt) is null,0,max(p_sc.camt)) AS gross, " & _
                    "format(sale.invdate,'MMM') AS mdate, FORMAT(sale.invdate,'YYMM') AS m_date FROM ((sale LEFT JOIN party ON " & _
                    "party.pcode=sale.pcode) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=SALE.salespersonno)LEFT JOIN " & S_C & " ON (P_SC.Pcode=PARTY.Pcode AND P_SC.m_date1=FORMAT(sale.invdate,'YYMM')) " & _
                    " WHERE SALE.salespersonno IN(" & msrn & ") AND SALE.INVDATE " & _
                    "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "GROUP BY SALESMAN.PNAME, party.pname,party.pcode, format(sale.invdate,'MMM'), FORMAT(sale.invdate,'YYMM'), party.city " & _
                    "ORDER BY SALESMAN.PNAME, party.pname, FORMAT(sale.invdate,'YYMM')"
                Else
                    If P_RTYPE = 2 Then
                        sssq = "" & _
                        "SELECT SALESMAN.PNAME AS msrname, party.pname AS party,party.pcode, party.city AS city, sum(TRANSFEROUT.gross)-IIF(max(p_sc.camt) is null,0,max(p_sc.camt)) AS gross, " & _
                        "format(TRANSFEROUT.invdate,'MMM') AS mdate, FORMAT(TRANSFEROUT.invdate,'YYMM') AS m_date FROM ((TRANSFEROUT LEFT JOIN party ON " & _
                        "party.pcode=TRANSFEROUT.pcode) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=TRANSFEROUT.salespersonno)LEFT JOIN " & S_C & " ON (P_SC.Pcode=PARTY.Pcode AND P_SC.m_date1=FORMAT(TRANSFEROUT.invdate,'YYMM')) " & _
                        " WHERE SALESMAN.PCODE IN(" & msrn & ") AND TRANSFEROUT.INVDATE " & _
                        "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                        "GROUP BY SALESMAN.PNAME, party.pname,party.pcode, format(TRANSFEROUT.invdate,'MMM'), FORMAT(TRANSFEROUT.invdate,'YYMM'), party.city " & _
                        "ORDER BY SALESMAN.PNAME, party.pname, FORMAT(TRANSFEROUT.invdate,'YYMM')"
                    Else
                        sq = "" & _
                        "SELECT SALESMAN.PNAME AS msrname, party.pname AS party1,PARTY.PCODE, party.city AS city, sum(SALE.gross) AS gross1, max(p_sc.camt) AS camt1, " & _
                        "format(sale.invdate,'MMM') AS mdate, FORMAT(sale.invdate,'YYMM') AS m_date FROM ((sale LEFT JOIN party ON " & _
                        "party.pcode=sale.pcode) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=SALE.salespersonno)LEFT JOIN " & S_C & " ON (P_SC.Pcode=PARTY.Pcode AND P_SC.m_date1=FORMAT(sale.invdate,'YYMM'))" & _
                        " WHERE SALESMAN.PCODE IN(" & msrn & ") AND SALE.INVDATE " & _
                        "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                        "GROUP BY SALESMAN.PNAME, party.pname,PARTY.PCODE, format(sale.invdate,'MMM'), FORMAT(sale.invdate,'YYMM'), party.city "
                        ssssq = "" & _
                         "SELECT SALESMAN.PNAME AS msrname, party.pname AS party1,PARTY.PCODE, party.city AS city, sum(TRANSFEROUT.gross) AS gross1, max(p_sc.camt) AS camt1, " & _
                         "format(TRANSFEROUT.invdate,'MMM') AS mdate, FORMAT(TRANSFEROUT.invdate,'YYMM') AS m_date FROM ((TRANSFEROUT LEFT JOIN party ON " & _
                         "party.pcode=TRANSFEROUT.pcode) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=TRANSFEROUT.salespersonno)LEFT JOIN " & S_C & " ON (P_SC.Pcode=PARTY.Pcode AND P_SC.m_date1=FORMAT(TRANSFEROUT.invdate,'YYMM'))" & _
                         " WHERE SALESMAN.PCODE IN(" & msrn & ") AND TRANSFEROUT.INVDATE " & _
                         "between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                         "GROUP BY SALESMAN.PNAME, party.pname,PARTY.PCODE, format(TRANSFEROUT.invdate,'MMM'), FORMAT(TRANSFEROUT.invdate,'YYMM'), party.city "
                        ' As in the msr case, the credit is taken once from the merged sale and
                        ' transfer-out rows.
                        sssq = " SELECT msrname,PARTY1 AS party, city, sum(GROSS1)-IIF(max(camt1) is null,0,max(camt1)) AS gross, " & _
                         " mdate,  m_date FROM (" & sq & " UNION ALL " & ssssq & _
                         ") GROUP BY msrname, party1, city , " & _
                         " mdate,  m_date ORDER BY msrname, party1, " & _
                         " m_date"
                    End If
                End If
            Else
                If P_RTYPE = 1 Then
                    sssq = "" & _
                    "SELECT SALESMAN.PNAME AS msrname, party.pname AS party, party.city AS city, sum(sale.gross) AS gross, format(sale.invdate,'MMM') AS mdate, " & _
                    "FORMAT(sale.invdate,'YYMM') AS m_date FROM ((sale LEFT JOIN party ON party.pcode=sale.pcode) " & _
                    "LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=SALE.salespersonno) WHERE SALESMAN.PCODE IN(" & msrn & ")" & _
                    " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY SALESMAN.PNAME, party.pname, format(sale.invdate,'MMM'), FORMAT(sale.invdate,'YYMM'), party.city ORDER BY SALESMAN.PNAME, " & _
                    "party.pname, " & _
                    "FORMAT(sale.invdate,'YYMM')"
                Else
                    If P_RTYPE = 2 Then
                        sssq = "" & _
                        "SELECT SALESMAN.PNAME AS msrname, party.pname AS party, party.city AS city, sum(TRANSFEROUT.gross) AS gross, format(TRANSFEROUT.invdate,'MMM') AS mdate, " & _
                        "FORMAT(TRANSFEROUT.invdate,'YYMM') AS m_date FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) " & _
                        "LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=TRANSFEROUT.salespersonno WHERE SALESMAN.PCODE IN(" & msrn & ")" & _
                        " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY SALESMAN.PNAME, party.pname, format(TRANSFEROUT.invdate,'MMM'), FORMAT(TRANSFEROUT.invdate,'YYMM'), party.city ORDER BY " & _
                        "SALESMAN.PNAME, party.pname, " & _
                        "FORMAT(TRANSFEROUT.invdate,'YYMM')"
                    Else
                        S1sq = "" & _
                        "SELECT SALESMAN.PNAME AS msrname, party.pname AS party, party.city AS city, sum(sale.gross) AS gross1, format(sale.invdate,'MMM') AS mdate, " & _
                        "FORMAT(sale.invdate,'YYMM') AS m_date FROM (sale LEFT JOIN party ON party.pcode=sale.pcode)" & _
                        "LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=SALE.salespersonno WHERE SALESMAN.PCODE IN(" & msrn & ")" & _
                        " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY SALESMAN.PNAME, party.pname, format(sale.invdate,'MMM'), FORMAT(sale.invdate,'YYMM'), party.city "
                        v1sq = "" & _
                        "SELECT SALESMAN.PNAME AS msrname, party.pname AS party, party.city AS city, sum(TRANSFEROUT.gross) AS gross1, format(TRANSFEROUT.invdate,'MMM') AS mdate, " & _
                        "FORMAT(TRANSFEROUT.invdate,'YYMM') AS m_date FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) " & _
                        "LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=TRANSFEROUT.salespersonno WHERE SALESMAN.PCODE IN(" & msrn & ")" & _
                        " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY SALESMAN.PNAME, party.pname, format(TRANSFEROUT.invdate,'MMM'), FORMAT(TRANSFEROUT.invdate,'YYMM'), party.city "
                        sssq = " SELECT msrname, party, city, sum(GROSS1) AS gross,  mdate,  m_date FROM (" & S1sq & " UNION ALL " & v1sq & _
                         ") GROUP BY msrname, party, city , " & _
                         " mdate,  m_date ORDER BY msrname, party,  m_date"
                    End If
                End If
            End If
        End If
        SS = Nothing
        SS = New ADODB.Recordset
        ' Every variant orders by rep, then party, then YYMM, which the row-building loop below
        ' needs to break groups and fill months left to right.
        SS.Open(sssq, Cn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim CUR_ROW, sl_no As Integer
        CUR_ROW = 0
        n = 0
        sl_no = 0
        Dim drpnm1 As String
        Dim drpnm As String
        ' drpnm is seeded from the first row so that the first record does not count as a rep
        ' change. With no rows this read fails and is skipped, and the loop does not run.
        drpnm = SS.Fields("MSRNAME").Value
        Dim rn As Integer
        Dim cur_Party As String
        Dim prev_Party As String
        Dim ProcKey As Integer

        Do While Not SS.EOF
            ' AbsolutePosition is 1 for the first record, which is when the progress window is
            ' opened.
            rn = SS.AbsolutePosition
            cnt = rn
            Dim rpt_title As String
            Dim DISP_MSG As String
            rpt_title = "SD-RS Month SR Srwise Val Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(cnt) = 1 Then
                ProcKey = pmsSetProcess("Please Wait !!! Preparing Report.....", rpt_title)
            Else
                ' A true status closes the recordset and connection and leaves the sub, with the
                ' grid holding whatever rows were already written.
                If (pmsProcessStatus(ProcKey, "")) Then
                    SS.Close()
                    Cn.Close()
                    Exit Sub
                End If

            End If
            DISP_MSG = "Gathering Information....."

            drpnm1 = SS.Fields("MSRNAME").Value
            ' On a change of rep, a row labelled with the previous rep is added after that rep's
            ' parties, and the serial count restarts.
            If (drpnm1 <> drpnm) Then
                n = 0
                CUR_ROW = CUR_ROW + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, 1, "SR: " & drpnm)
                myform.MSHFlexGrid1.Row = CUR_ROW
                myform.MSHFlexGrid1.Col = 1
                sl_no = 0
            End If
            drpnm = SS.Fields("MSRNAME").Value
            cur_Party = SS.Fields("PARTY").Value
            ' A change of party name starts a new grid row with serial, party and town, and n
            ' restarts after the three fixed columns.
            If (cur_Party <> prev_Party) Then
                n = 0
                sl_no = sl_no + 1
                total = 0.0#
                CUR_ROW = CUR_ROW + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, sl_no)
                n = n + 1
                myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, SS.Fields("pARTY").Value)
                n = n + 1
                myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, SS.Fields("city").Value)
                n = n + 1
            End If
            prev_Party = SS.Fields("PARTY").Value
            ' n scans right from where the last match left off, putting 0 into each column it
            ' passes until it reaches the header equal to this row's month name. Later months of
            ' the same party continue the scan in the same row.
            Do While n <= myform.MSHFlexGrid1.get_Cols() - 1
                If myform.MSHFlexGrid1.get_TextMatrix(0, n) = SS.Fields("MDATE").Value Then
                    ' The value is written with two decimals; the totals pass reads it back with
                    ' Val.
                    myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, Format(SS.Fields("GROSS").Value, "######0.00"))
                    n = n + 1
                    Exit Do
                Else
                    ' Zeros also land in Q, HF and SF columns passed over; the totals pass
                    ' overwrites those.
                    myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, 0)
                    n = n + 1
                End If
            Loop
            SS.MoveNext()
        Loop
        CUR_ROW = CUR_ROW + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        If CUR_ROW < myform.MSHFlexGrid1.Rows - 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, 1, "SR: " & drpnm)
            myform.MSHFlexGrid1.Row = CUR_ROW
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        End If
        sl_no = 0
        CUR_ROW = CUR_ROW + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        n = 0
        CUR_ROW = 0
        ctr = 0
        ctr1 = 0
        CUR_ROW = 2
        ' Second pass: party rows are recognised by a serial in column 0, since rep label rows
        ' write only column 1.
        For CUR_ROW = 1 To myform.MSHFlexGrid1.Rows - 1
            ' Month values start at column 3, right after SL, name and town.
            n = 3
            cdate1 = cdt1
            cdate2 = cdt2
            If myform.MSHFlexGrid1.get_TextMatrix(CUR_ROW, 0) <> "" Then
                ctr = 0
                total1 = 0
                amt = 0
                amt1 = 0
                ' The months are walked exactly as in the header loop, so n moves over month, Q,
                ' HF and SF columns in the same order they were created.
                Do While cdate1 <= cdate2
                    ' total1 gathers the months of the current quarter.
                    total1 = total1 + Val(myform.MSHFlexGrid1.get_TextMatrix(CUR_ROW, n))
                    n = n + 1
                    'Monthly Q
                    If (Month(cdate1) = 6 Or (Month(cdate1) = 9 Or (Month(cdate1) = 12 Or Month(cdate1) = 3))) Then
                        ' At a quarter month the running total1 goes into that quarter's Q column.
                        ctr = ctr + 1
                        myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, total1)
                        n = n + 1
                        ' June and September quarters add to amt, the first half; December and
                        ' March add to amt1, the second.
                        If (Month(cdate1) = 6 Or Month(cdate1) = 9) Then
                            amt = amt + total1
                            total1 = 0
                        End If
                        If (Month(cdate1) = 12 Or Month(cdate1) = 3) Then
                            amt1 = amt1 + total1
                            total1 = 0
                        End If
                        ' After September, HF gets amt and it is added to the FY total: with 100 a
                        ' month from April, Q1=300, Q2=300 and HF=600.
                        If (Month(cdate1) = 9) Then
                            myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, amt)
                            n = n + 1
                            total = total + amt
                            amt = 0
                        End If
                        ' After March, SF gets amt1 and it is added as well, so a full April to
                        ' March year at 100 a month gives SF=600 and FY=1200.
                        If (Month(cdate1) = 3) Then
                            myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, amt1)
                            n = n + 1
                            total = total + amt1
                            amt1 = 0
                        End If
                    End If
                    'Monthly Q
                    cdate1 = DateAdd("M", 1, cdate1)
                Loop
                ' With no quarter month, the single Q column and FY both get the sum of all
                ' months.
                If ctr = 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, total1)
                    n = n + 1
                    total = total1
                    total1 = 0
                End If
                ' FY receives what the HF and SF steps added to total, and total is then reset for
                ' the next party row.
                myform.MSHFlexGrid1.set_TextMatrix(CUR_ROW, n, total)
                n = n + 1
                total = 0
            End If
        Next
        ' Making the first row fixed keeps the headers in place while scrolling.
        myform.MSHFlexGrid1.FixedRows = 1
        ' The title and at most 200 characters of the caption are written to the user log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(ProcKey)
        ' The recordset is closed only when its state is open (1), and then released before the
        ' connection is closed.
        If Not IsNothing(SS) Then
            If SS.State = 1 Then SS.Close()
            SS = Nothing
        End If
        Cn.Close()
        SS = Nothing
        GC.Collect()
    End Sub
End Class
