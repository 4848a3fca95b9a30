' Builds a salesman-wise commission summary on a caller's form. It sums credit amounts per
' salesman from MONEY vouchers, and optionally from JOURNAL and MJOURNAL, within the date range.
' Each salesman's gross is multiplied by the commission percentage in force on the voucher date,
' and the result is bound to the form's MSHFlexGrid1. One ADODB connection serves three queries in
' order: a probe of COMMISSION that decides how rates are matched, the per-salesman report bound
' to the grid, and a grand-total query written as a highlighted row under the data. The form is
' late-bound, so it must expose MSHFlexGrid1, Label3, Show and Text.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.Odbc
Imports System.Data.SqlClient
Partial Public Class EvneVex
	
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are spliced into the SQL between # delimiters, so they must be date text the
    ''' database accepts. cdt1 and cdt2 feed only the captions. P_TParty is spliced into IN(), so it
    ''' must already be a comma-separated list of quoted salesman names. SIN_TYPE 1 adds the journal
    ''' sources.
    ''' </summary>
    Public Sub NK_SalesmanWiseComReportSummary_210115_g140318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TParty As Object, ByVal C_TYPE As Object, ByVal M_PARA As Object, ByVal PROD_LEVEL As Object, ByVal W_CHECK As Object, ByVal P_group As Object, ByVal SIN_TYPE As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
		
        ' Until the On Error Resume Next further down, any error jumps to ERR1, which shows only
        ' the error description and number.
        On Error GoTo ERR1
        Dim SqlStr2 As Object
        Dim Sqlstrn As Object
        Dim SqlStr As String
        Dim rptname As String
        Dim SNO As String
        Dim d As String
        Dim tblamt As String
        Dim Sqlstrc As Object
        Dim h As Object
        Dim values As String
        Dim W_TEXT As String
        Dim J As Integer
        Dim Outpara As String
        Dim paraname As String
        Dim B As Double
        Dim L As Integer
        Dim Check1 As Object
        Dim cn_Systen As ADODB.Connection
        cn_Systen = New ADODB.Connection
        cn_Systen.Open(constring)
        ' Emptying the grid first means no rows from an earlier run remain when the report query
        ' returns nothing and the grid is not rebound.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim RS_REPORT As New ADODB.Recordset
        Dim Rs_Other_Voucher As New ADODB.Recordset
        Dim PROD_CAT As String
        Check1 = P_TParty
        Dim myform1 As Object
        myform1 = myform
        Dim Formtitle As String
        Formtitle = "COMMISSION REPORT " & CDT1 & " To " & CDT2
        Dim sSql2 As String
        ' This probe picks the matching mode: if any COMMISSION row has a non-zero ACGROUP, rates
        ' are looked up by account group; otherwise they are looked up per salesman.
        sSql2 = "SELECT ACGROUP FROM COMMISSION WHERE ACGROUP NOT IN (0) "
        Rs_Other_Voucher.Open(sSql2, cn_Systen, CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If Rs_Other_Voucher.RecordCount > 0 Then
            ' In group mode, a salesman party takes the COMMISSION rows whose ACGROUP equals its
            ' ACCOUNTTYPE, and only vouchers dated inside that row's FROMDATE–TODATE are counted.
            ' For example, a gross of 20000 at 2.5 gives a COMMAMT of 20000*2.5/100 = 500.
            sSql2 = "SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, " & _
                        "(SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((MONEYDETAIL INNER JOIN [MONEY] ON " & _
                        "[MONEY].MNO=MONEYDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=MONEY.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.ACGROUP=PARTY.ACCOUNTTYPE) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE MONEY.MDATE between # " _
                        & p_Dt1 & "# and # " & p_Dt2 & "#" _
                        & " AND MONEY.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME"
            ' The same calculation runs over JOURNAL and MJOURNAL, joined by UNION ALL, so a
            ' salesman can produce one row per table.
            Sqlstrn = "SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, " & _
                        "(SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((JOURNALDETAIL INNER JOIN JOURNAL ON " & _
                        "JOURNAL.MNO=JOURNALDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=JOURNAL.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.ACGROUP=PARTY.ACCOUNTTYPE) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE JOURNAL.MDATE between # " _
                        & p_Dt1 & "# and # " & p_Dt2 & "#" _
                        & " AND JOURNAL.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME" _
                        & " union all SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, " & _
                        "(SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((MJOURNALDETAIL INNER JOIN MJOURNAL ON " & _
                        "MJOURNAL.MNO=MJOURNALDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=MJOURNAL.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.ACGROUP=PARTY.ACCOUNTTYPE) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE MJOURNAL.MDATE between # " _
                        & p_Dt1 & "# and # " & p_Dt2 & "#" _
                        & " AND MJOURNAL.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME"
        Else
            ' In per-salesman mode, COMMISSION.SALESMAN is matched to the voucher's SALESPERSONNO
            ' instead of the party's account type; the date-window rule is unchanged.
            sSql2 = "SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, " & _
                        "(SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((MONEYDETAIL INNER JOIN [MONEY] ON " & _
                       "[MONEY].MNO=MONEYDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=MONEY.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.SALESMAN=MONEY.SALESPERSONNO) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE MONEY.MDATE between # " _
                       & p_Dt1 & "# and # " & p_Dt2 & "#" _
                       & " AND MONEY.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME"
            Sqlstrn = "SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, " & _
                       "(SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((JOURNALDETAIL INNER JOIN [JOURNAL] ON " & _
                       "[JOURNAL].MNO=JOURNALDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=JOURNAL.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.SALESMAN=JOURNAL.SALESPERSONNO) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE JOURNAL.MDATE between # " _
                       & p_Dt1 & "# and # " & p_Dt2 & "#" _
                       & " AND JOURNAL.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME" _
                       & " union all SELECT PARTY.PNAME AS SALESMAN, SUM(CRAMOUNT) AS GROSS, FIRST(COMMISSIONDETAIL.COMMISSIONPER) AS COMMPER, " & _
                       "(SUM(CRAMOUNT)* FIRST(COMMISSIONDETAIL.COMMISSIONPER)/100) AS COMMAMT FROM (((MJOURNALDETAIL INNER JOIN [MJOURNAL] ON " & _
                       "[MJOURNAL].MNO=MJOURNALDETAIL.MNO) INNER JOIN PARTY ON PARTY.PCODE=MJOURNAL.SALESPERSONNO) INNER JOIN COMMISSION ON COMMISSION.SALESMAN=MJOURNAL.SALESPERSONNO) INNER JOIN COMMISSIONDETAIL ON COMMISSIONDETAIL.SNO=COMMISSION.SNO WHERE MJOURNAL.MDATE between # " _
                       & p_Dt1 & "# and # " & p_Dt2 & "#" _
                       & " AND MJOURNAL.MDATE BETWEEN COMMISSION.FROMDATE AND COMMISSION.TODATE and party.pname in(" & P_TParty & ") GROUP BY PARTY.PNAME"
        End If

        ' The outer GROUP BY folds a salesman's rows from all included sources (up to three) into
        ' one. It sums gross and commission but keeps the first percentage seen, and FORMAT turns
        ' each figure into two-decimal text.
        If SIN_TYPE = 1 Then
            SqlStr2 = "SELECT SALESMAN AS [SALES MAN], FORMAT(SUM(GROSS),'########0.00') AS [GROSS AMT]," & _
            "FORMAT(FIRST(COMMPER),'########0.00') AS [COMM PER]," & _
            "FORMAT(SUM(COMMAMT),'########0.00') AS [COMM AMT] " & _
            "FROM (" & sSql2 & " UNION ALL " & Sqlstrn & _
            ")  GROUP BY SALESMAN ORDER BY SALESMAN"
        Else
            SqlStr2 = "SELECT SALESMAN AS [SALES MAN], FORMAT(SUM(GROSS),'########0.00') AS [GROSS AMT]," & _
            "FORMAT(FIRST(COMMPER),'########0.00') AS [COMM PER]," & _
            "FORMAT(SUM(COMMAMT),'########0.00') AS [COMM AMT] " & _
            "FROM (" & sSql2 & _
            ") GROUP BY SALESMAN ORDER BY SALESMAN"
        End If
        ' A static cursor is needed so that RecordCount gives the real row count, which both the
        ' test below and rc rely on.
        RS_REPORT.Open(SqlStr2, cn_Systen, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim rc As Object
        ' rc points two rows past the last record. With 5 records in rows 1–5 under the header,
        ' the total goes in row 7 and row 6 stays blank.
        rc = RS_REPORT.RecordCount + 2
        myform1.Show()
        If RS_REPORT.RecordCount > 0 Then
            myform1.MSHFlexGrid1.FixedCols = 0
            ' Binding gives the grid its rows and columns from the recordset; the header captions
            ' are then overwritten in row 0.
            myform1.MSHFlexGrid1.Recordset = RS_REPORT
            '==========================================================================================================
            myform1.MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN NAME")
            myform1.MSHFlexGrid1.set_ColWidth(0, 3000)
            myform1.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform1.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform1.MSHFlexGrid1.set_TextMatrix(0, 1, "GROSS")
            myform1.MSHFlexGrid1.set_ColWidth(1, 1500)
            myform1.MSHFlexGrid1.set_ColAlignment(1, 7)
            myform1.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            myform1.MSHFlexGrid1.set_TextMatrix(0, 2, "COMM %")
            myform1.MSHFlexGrid1.set_ColWidth(2, 1500)
            myform1.MSHFlexGrid1.set_ColAlignment(2, 7)
            myform1.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            myform1.MSHFlexGrid1.set_TextMatrix(0, 3, "COMM AMT")
            myform1.MSHFlexGrid1.set_ColWidth(3, 1500)
            myform1.MSHFlexGrid1.set_ColAlignment(3, 7)
            myform1.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            '==================================================================================================================
        Else
        End If
        ' The recordset is closed so the same object can be reopened for the totals query.
        RS_REPORT.Close()
        If SIN_TYPE = 1 Then
            ' With no GROUP BY, the totals query returns a single row over all salesmen. It must
            ' mirror the SIN_TYPE choice above so that the totals match the column sums.
            sSql2 = "SELECT  FORMAT(SUM(GROSS),'########0.00') AS GROSSAMT,FORMAT(SUM(COMMAMT),'########0.00') AS COMMAMT1 FROM (" & sSql2 & " UNION ALL " & Sqlstrn & ") "
        Else
            sSql2 = "SELECT  FORMAT(SUM(GROSS),'########0.00') AS GROSSAMT,FORMAT(SUM(COMMAMT),'########0.00') AS COMMAMT1 FROM (" & sSql2 & ") "
        End If
        RS_REPORT.Open(sSql2, cn_Systen, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' From here on, errors are skipped silently, so a failed write leaves a partial or missing
        ' total row rather than raising a message.
        On Error Resume Next
        If RS_REPORT.RecordCount > 0 Then
            ' The three extra rows guarantee that row rc exists (for example, 5 records give 6
            ' rows, then 9, so index 7 is valid).
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 3
            ' Each total cell is made current through Row and Col before CellBackColor is set,
            ' because that property colours only the current cell. The percentage column gets no
            ' total.
            myform1.MSHFlexGrid1.set_TextMatrix(rc, 0, "TOTAL ")
            myform1.MSHFlexGrid1.Row = rc
            myform1.MSHFlexGrid1.Col = 0
            myform1.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform1.MSHFlexGrid1.set_TextMatrix(rc, 1, RS_REPORT.Fields("GROSSAMT").Value)
            myform1.MSHFlexGrid1.Row = rc
            myform1.MSHFlexGrid1.Col = 1
            myform1.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform1.MSHFlexGrid1.set_TextMatrix(rc, 3, RS_REPORT.Fields("COMMAMT1").Value)
            myform1.MSHFlexGrid1.Row = rc
            myform1.MSHFlexGrid1.Col = 3
            myform1.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        Else

        End If
        RS_REPORT.Close()
        ' The probe recordset stays open until here and is closed only after the totals are
        ' written.
        Rs_Other_Voucher.Close()
        ' The captions use cdt1 and cdt2 formatted as dd/MM/yyyy, independently of the p_Dt
        ' strings used in the SQL.
        myform1.Label3.Text = "Salesman Collection Commission Summary Report From " & Format(CDT1, "dd/MM/yyyy") & " TO " & Format(CDT2, "dd/MM/yyyy")
        myform1.Text = "Salesman Collection Commission Summary"
        ' A State of 1 means the connection is open, so it is closed only in that case.
        If cn_Systen.State = 1 Then cn_Systen.Close()
        myform1 = Nothing
        Exit Sub
        '=========================================================================
ERR1:   Call MsgBox(Err.Description & " " & Err.Number)
    End Sub
End Class
