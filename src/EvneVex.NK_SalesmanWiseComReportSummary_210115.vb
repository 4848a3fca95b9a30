' Builds a salesman commission summary in a form's grid. It opens a progress display, then checks
' COMMISSION to decide whether commission rules are matched by account group or by salesman code.
' It builds per-source queries over MONEY vouchers, plus JOURNAL and MJOURNAL vouchers when
' SIN_TYPE is 1, and re-groups them per salesman. The result is bound to MSHFlexGrid1, a yellow
' total row is added, the captions are set and a user-log entry is written. Finally the progress
' display and the connection are closed.
Partial Public Class EvneVex


    Public Sub NK_SalesmanWiseComReportSummary_210115(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, _
    ByVal P_TParty As Object, ByVal C_TYPE As Object, _
    ByVal M_PARA As Object, ByVal PROD_LEVEL As Object, ByVal W_CHECK As Object, ByVal P_group As Object, ByVal SIN_TYPE As Integer, _
    ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' Any failing statement is skipped and execution continues, so a bad query leaves the grid
        ' unfilled while the later steps still run.
        On Error Resume Next
        Dim vform As New clsPmsErrorLog

        Dim ssql As String
        Dim prname As String
        Dim vRepPath As String
        Dim m As Integer
        Dim ssql1 As String, ssql2 As String, ssql3 As String


        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim PTYPE As Integer
        Dim P_TParty1 As Object
        P_TParty1 = P_TParty
        Dim y As Integer, y1 As Integer

        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset, klno As Integer

        Dim myfrmobj As Object
        Dim heading As String, pstr As String, qstr As String, wstr As String, tmpstr As String, kstr As String, hstr As String, sql11 As String
        Dim DT3 As String, DT4 As String, ssql4 As String

        Dim tpstr As String, tpstr1 As String, tpstr2 As String, tpstr3 As String
        myfrmobj = myform
        ' The heading is only used as the progress window title; for example, 5 January 2021
        ' prints as 05/01/21.
        heading = "Commission Report Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' m is set to 0 and never changed, so the progress window opens here and the form is shown
        ' rather than hidden at the end.
        m = 0

        If m = 0 Then
            klno = pmsSetProcess("Please Wait !!! Preparing Report.....", heading)
        End If

        ' Any COMMISSION row with a nonzero ACGROUP selects the group-based joins below; with no
        ' such rows, rules are matched per salesman code.
        tpstr3 = "SELECT ACGROUP FROM COMMISSION WHERE ACGROUP NOT IN (0) "
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' A static cursor is used so that RecordCount returns the real row count that the branch
        ' below tests.
        rs1.Open(tpstr3, cn, ADODB.CursorTypeEnum.adOpenStatic)

        If rs1.RecordCount > 0 Then

            ' Group mode matches the party's ACCOUNTTYPE to COMMISSION.ACGROUP and counts only
            ' vouchers dated inside both the report range and the rule's FROMDATE to TODATE range.
            ' P_TParty is pasted raw into IN(), so it must already be a quoted, comma-separated
            ' list of names. COMMAMT is gross times the first matching percentage divided by 100;
            ' for example, 20000 at 2.5 gives 500.
            tpstr = "SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, (SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((MONEYDETAIL INNER JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=MONEY.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.ACGROUP=PARTY.ACCOUNTTYPE) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE MONEY.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND MONEY.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME"
            ' Journal and MJOURNAL rows have the same four columns as the cash query, so the three
            ' can be stacked with UNION ALL.
            tpstr1 = "SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, (SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((JOURNALDETAIL INNER JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=JOURNAL.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.ACGROUP=PARTY.ACCOUNTTYPE) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE JOURNAL.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND JOURNAL.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME" & _
                      " union all SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, (SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((MJOURNALDETAIL INNER JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=MJOURNAL.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.ACGROUP=PARTY.ACCOUNTTYPE) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE MJOURNAL.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND MJOURNAL.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME"
        Else

            ' Per-salesman mode joins COMMISSION.SALESMAN directly to the voucher's salesperson
            ' code instead of going through the account group.
            tpstr = "SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, (SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((MONEYDETAIL INNER JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=MONEY.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.SALESMAN=MONEY.SALESPERSONNO) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE MONEY.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND MONEY.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME"
            tpstr1 = "SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, (SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((JOURNALDETAIL INNER JOIN [JOURNAL] ON [JOURNAL].MNO=JOURNALDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=JOURNAL.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.SALESMAN=JOURNAL.SALESPERSONNO) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE JOURNAL.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND JOURNAL.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME" & _
             " union all SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, (SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((MJOURNALDETAIL INNER JOIN [MJOURNAL] ON [MJOURNAL].MNO=MJOURNALDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=MJOURNAL.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.SALESMAN=MJOURNAL.SALESPERSONNO) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE MJOURNAL.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND MJOURNAL.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME"

        End If
        ' The outer query re-sums because one salesman can appear once per source. For example,
        ' 10000 in cash and 5000 in journals at 2% give a gross of 15000 and a commission of 200
        ' plus 100, which is 300. FORMAT returns text with two decimals.
        If SIN_TYPE = 1 Then
            tpstr2 = "SELECT SALESMAN AS [SALES MAN], FORMAT(SUM(GROSS),'########0.00') AS [GROSS AMT],FORMAT(FIRST(COMMPER),'########0.00') AS [COMM PER],FORMAT(SUM(COMMAMT),'########0.00') AS [COMM AMT] FROM (" & tpstr & " UNION ALL " & tpstr1 & ")  GROUP BY SALESMAN ORDER BY SALESMAN"
        Else
            tpstr2 = "SELECT SALESMAN AS [SALES MAN], FORMAT(SUM(GROSS),'########0.00') AS [GROSS AMT],FORMAT(FIRST(COMMPER),'########0.00') AS [COMM PER],FORMAT(SUM(COMMAMT),'########0.00') AS [COMM AMT] FROM (" & tpstr & ") GROUP BY SALESMAN ORDER BY SALESMAN"
        End If
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(tpstr2, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Row 0 holds the header and rows 1 to n hold the salesmen, so y = n + 2 leaves one blank
        ' row before the total. With 3 salesmen, the total goes in row 5.
        y = rs.RecordCount + 2

        myfrmobj.Show()
        If rs.RecordCount > 0 Then

            myfrmobj.MSHFlexGrid1.FixedCols = 0


            ' Captions, widths and alignments are applied after the recordset is attached. Column
            ' 0 is left-aligned (1) and the numeric columns are right-aligned (7).
            myfrmobj.MSHFlexGrid1.Recordset = rs

            myfrmobj.MSHFlexGrid1.TextMatrix(0, 0) = "SALESMAN NAME"
            myfrmobj.MSHFlexGrid1.ColWidth(0) = 2500
            myfrmobj.MSHFlexGrid1.ColAlignment(0) = 1
            myfrmobj.MSHFlexGrid1.ColAlignmentFixed(0) = 1

            myfrmobj.MSHFlexGrid1.TextMatrix(0, 1) = "GROSS"
            myfrmobj.MSHFlexGrid1.ColWidth(1) = 1500
            myfrmobj.MSHFlexGrid1.ColAlignment(1) = 7
            myfrmobj.MSHFlexGrid1.ColAlignmentFixed(1) = 7


            myfrmobj.MSHFlexGrid1.TextMatrix(0, 2) = "COMM %"
            myfrmobj.MSHFlexGrid1.ColWidth(2) = 1500
            myfrmobj.MSHFlexGrid1.ColAlignment(2) = 7
            myfrmobj.MSHFlexGrid1.ColAlignmentFixed(2) = 7

            myfrmobj.MSHFlexGrid1.TextMatrix(0, 3) = "COMM AMT"
            myfrmobj.MSHFlexGrid1.ColWidth(3) = 1500
            myfrmobj.MSHFlexGrid1.ColAlignment(3) = 7
            myfrmobj.MSHFlexGrid1.ColAlignmentFixed(3) = 7

        Else

        End If
        ' State 1 means open; the recordset is closed before the variable is reused for the totals
        ' query.
        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If


        ' The totals query sums the same inner rows without grouping, so the total commission
        ' equals the sum of the per-salesman commissions. An ungrouped SUM returns one row even
        ' when nothing matches.
        If SIN_TYPE = 1 Then
            tpstr = "SELECT  FORMAT(SUM(GROSS),'########0.00') AS GROSSAMT,FORMAT(SUM(COMMAMT),'########0.00') AS COMMAMT1 FROM (" & tpstr & " UNION ALL " & tpstr1 & ") "
        Else
            tpstr = "SELECT  FORMAT(SUM(GROSS),'########0.00') AS GROSSAMT,FORMAT(SUM(COMMAMT),'########0.00') AS COMMAMT1 FROM (" & tpstr & ") "
        End If
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(tpstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs.RecordCount > 0 Then
            ' Three rows are added past the data: the blank spacer, the total row at y, and one
            ' more row after it.
            myfrmobj.MSHFlexGrid1.Rows = myfrmobj.MSHFlexGrid1.Rows + 3
            myfrmobj.MSHFlexGrid1.TextMatrix(y, 0) = "TOTAL "
            ' CellBackColor colours only the current cell, so Row and Col are moved before each
            ' colour is set.
            myfrmobj.MSHFlexGrid1.Row = y
            myfrmobj.MSHFlexGrid1.Col = 0
            myfrmobj.MSHFlexGrid1.CellBackColor = Color.Yellow

            myfrmobj.MSHFlexGrid1.TextMatrix(y, 1) = rs.Fields("GROSSAMT").Value
            myfrmobj.MSHFlexGrid1.Row = y
            myfrmobj.MSHFlexGrid1.Col = 1
            myfrmobj.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Column 2 is left empty in the total row, because summing percentages would not give
            ' a meaningful figure.
            myfrmobj.MSHFlexGrid1.TextMatrix(y, 3) = rs.Fields("COMMAMT1").Value
            myfrmobj.MSHFlexGrid1.Row = y
            myfrmobj.MSHFlexGrid1.Col = 3
            myfrmobj.MSHFlexGrid1.CellBackColor = Color.Yellow

        End If
        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If
        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then
                rs1.Close()
            End If
            rs1 = Nothing
        End If
        ' Label3 is rebuilt with its own name and size but forced to bold.
        myfrmobj.Label3.Font = New Font(myfrmobj.Label3.Font.name.ToString, myfrmobj.Label3.Font.size, FontStyle.Bold)
        myfrmobj.Label3.Text = "SalesMan Collection Commission Summary Report From : " & Format(cdt1, "dd/MM/yy") & " TO " & Format(cdt2, "dd/MM/yy")
        myfrmobj.Text = "|| SalesMan Collection Commission Summary (Other Report) ||"
        ' One more trailing row is appended, only the header row stays fixed, and the selection is
        ' placed on the first data cell.
        y1 = myfrmobj.MSHFlexGrid1.Rows
        myfrmobj.MSHFlexGrid1.Rows = y1 + 1
        myfrmobj.MSHFlexGrid1.FixedRows = 1
        myfrmobj.MSHFlexGrid1.Row = 1
        myfrmobj.MSHFlexGrid1.Col = 1

        If m = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The log receives the window caption and at most the first 200 characters of the label
        ' text.
        WriteUserlog(myfrmobj.Text, Mid((myfrmobj.Label3.Text), 1, 200), constring, LoginOperator)
        ' The handle returned when the progress window opened is used to close that same window.
        Call pmsCloseProcess(klno)
        myfrmobj = Nothing
        ' The connection is closed only after the grid has been filled and the recordsets have
        ' been released.
        cn.Close()

        rs = Nothing

        rs1 = Nothing
        GC.Collect()

    End Sub
End Class
