' Builds a per-EMI summary of unadjusted EMI amounts in a date range, next to each party's count
' and sum of unadjusted months from the company's yearfrom date up to just before the range. Two
' queries feed it: a per-party one for the earlier window, opened first and kept open, and a
' per-EMI one for the chosen range that drives the row loop. For each EMI row, the per-party
' recordset is filtered by party code to fill the previous-dues columns. A yellow grand-total row
' then closes the grid. A progress bar check after the queries and on every row can end the sub
' early.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.Marshal
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.SqlClient


Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 bound the current range inside # delimiters, and cdt1 also ends the earlier
    ''' window; pcode is placed inside IN (...), so it must already be a list of codes in SQL form.
    ''' </summary>
    Public Sub MR_EmiDueList_Summary(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, ByVal acpcode As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and execution continues at the next one, so a failed
        ' query simply leaves its recordset closed.
        On Error Resume Next
        Dim s1, rs3, k, lastdt, slctamt1, orderby, i1, cnt, k_CurSrno, k_cnt1, k_cnt As Object
        Dim cndd As ADODB.Connection
        cndd = New ADODB.Connection
        cndd.Open(constring)

        Dim K_Totamt, K_dueamt, g_btotamt, g_bdue, K_prvSrno1, K_CurSrno1 As Double
        Dim k_billdt As Date
        Dim a_todt, p2_cdt1 As String
        Dim k_prvpcode As String = ""
        Dim rs5 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset

        s1 = "select * from company"
        rs3 = Nothing
        rs3 = New ADODB.Recordset
        rs3.Open(s1, cndd, ADODB.CursorTypeEnum.adOpenStatic)
        ' Only the first company record's yearfrom is read; it becomes the start of the earlier
        ' window.
        k_billdt = rs3.Fields("yearfrom").Value
        If rs3.State = 1 Then rs3.Close()

        ' Month-first MM/dd/yy suits the # literals, which read the month first.
        a_todt = VB.Format(k_billdt, "MM/dd/yy")

        ' The earlier window ends the day before cdt1, so with yearfrom 1 Apr and cdt1 15 Jun it
        ' runs from 1 Apr to 14 Jun. When cdt1 is not after yearfrom, cdt1 itself is the end, so a
        ' cdt1 equal to yearfrom gives a one-day window.
        If k_billdt < cdt1 Then
            p2_cdt1 = VB.Format(cdt1.AddDays(-1), "MM/dd/yy")
        Else
            p2_cdt1 = VB.Format(cdt1, "MM/dd/yy")
        End If

        JK_ShowProgressbar("EMI Due List Interest Calculation ", "Preparing...", myform, 0, 0, "")

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| EMI Due List Interest Calculation ||"
        myform.Label3.Text = "EMI Due List From : " & VB.Format(cdt1, "dd/MM/yy") & " To : " & VB.Format(cdt2, "dd/MM/yy")
        myform.Show()

        'show grid heading
        k = 0
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        ' There are nine columns with one fixed heading row, and row 1 is the first data row,
        ' matching k_CurSrno's start of 1.
        myform.MSHFlexGrid1.set_Cols(9)
        myform.mshflexgrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "EMINO")
        myform.MSHFlexGrid1.set_ColWidth(k, 800)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)
        k += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "PARTY ")
        myform.MSHFlexGrid1.set_ColWidth(k, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)
        k += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(k, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)
        k += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "MOBILE")
        myform.MSHFlexGrid1.set_ColWidth(k, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)
        k += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "LOAN AMT")
        myform.MSHFlexGrid1.set_ColWidth(k, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)
        k += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "EMI AMT DUE")
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)
        k += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "COLL AMT")
        myform.MSHFlexGrid1.set_ColWidth(k, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)
        k += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "NO OF PREV DUES")
        myform.MSHFlexGrid1.set_ColWidth(k, 1900)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)
        k += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "PREV DUES")
        myform.MSHFlexGrid1.set_ColWidth(k, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)

        ' The inner two levels match the detail list, giving one row per EMI and month with an
        ' unadjusted amount. The outer level groups them by party name and code, so EMICOUNT
        ' counts unadjusted months, not distinct EMIs. For example, one EMI with 3 open months and
        ' another with 1 give EMICOUNT 4.
        s1 = "select PARTYNAME,PCODE,COUNT(EMINO) AS EMICOUNT,SUM(TOTDUEAMT) AS TOTDUE FROM " & _
                  "(select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT) AS TOTEMIAMT,SUM(PAID) AS TOTPAID, SUM(ADJAMT) AS TOTADJAMT, SUM(DUEAMT) AS TOTDUEAMT  " & _
                  "from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT   " & _
                  "from (((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno  " & _
                  "Where emidetail.emimonth BETWEEN # " & a_todt & "# and # " & p2_cdt1 & " #   " & _
                  "and party.pcode in (" & pcode & ")   GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID   " & _
                  "order by EMI.PARTYNAME)  GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT)>SUM(ADJAMT)  " & _
                  "ORDER BY PARTYNAME) GROUP BY PARTYNAME,PCODE"


        rs4 = Nothing
        rs4 = New ADODB.Recordset
        rs4.Open(s1, cndd, ADODB.CursorTypeEnum.adOpenStatic)

        ' The month-level HAVING first drops fully adjusted months, and then the outer level drops
        ' the month and sums per EMI, with a second HAVING on those sums. For example, an EMI with
        ' one 1000 month unadjusted and one 1000 month fully adjusted appears with 1000 EMI and
        ' 1000 due. Rows come sorted by party name.
        s1 = "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,sum(TOTEMIAMT1) AS TOTEMIAMT,SUM(TOTPAID1) AS TOTPAID, SUM(TOTADJAMT1) AS TOTADJAMT, SUM(TOTDUEAMT1) AS TOTDUEAMT " & _
                  "FROM (select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT2) AS TOTEMIAMT1,SUM(PAID2) AS TOTPAID1, SUM(ADJAMT2) AS TOTADJAMT1, SUM(DUEAMT2) AS TOTDUEAMT1  " & _
                  "from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT AS EMIAMOUNT2,EMIDETAIL.PAID as PAID2,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT2,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT2  " & _
                  "from (((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno " & _
                  "Where emidetail.emimonth BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & " #   " & _
                  "and party.pcode in (" & pcode & ")  " & _
                  " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID   " & _
                  "order by EMI.PARTYNAME) GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT2)>SUM(ADJAMT2)  " & _
                  "ORDER BY PARTYNAME) GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT HAVING sum(TOTEMIAMT1)>SUM(TOTADJAMT1)  " & _
                  "ORDER BY PARTYNAME "

        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open(s1, cndd, ADODB.CursorTypeEnum.adOpenStatic)

        ' The check follows both queries, so a True result closes both recordsets and the
        ' connection before any row is written.
        If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) Then
            If rs4.State = 1 Then rs4.Close()
            If rs5.State = 1 Then rs5.Close()
            If cndd.State = 1 Then cndd.Close()
            Exit Sub
        End If

        lastdt = ""
        slctamt1 = ""
        orderby = ""
        orderby = ""
        i1 = 0
        cnt = 0
        k_CurSrno = 1

        Do While rs5.State = 1 AndAlso Not rs5.EOF
            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) Then
                If rs4.State = 1 Then rs4.Close()
                If rs5.State = 1 Then rs5.Close()
                If cndd.State = 1 Then cndd.Close()
                Exit Sub
            End If
            k = 0
            myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, k, rs5.Fields("emino").Value)
            k += 1
            myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, k, rs5.Fields("partyname").Value)
            k += 1
            myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, k, rs5.Fields("invno").Value)
            k += 1
            myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, k, rs5.Fields("mobileno").Value)
            k += 1
            ' Column 4 gets the EMI's summed instalment amount and column 5 its summed due amount.
            myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, k, VB.Format(rs5.Fields("TOTEMIAMT").Value, "########0.00"))
            k += 1
            K_Totamt = K_Totamt + Val(rs5.Fields("TOTEMIAMT").Value.ToString)
            g_btotamt = g_btotamt + Val(rs5.Fields("TOTEMIAMT").Value.ToString)
            myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, k, VB.Format(rs5.Fields("TOTDUEAMT").Value, "########0.00"))
            ' Stepping by 2 leaves column 6 blank and lands on column 7 for the previous-dues
            ' count.
            k += 2

            K_dueamt = K_dueamt + Val(rs5.Fields("TOTDUEAMT").Value.ToString)
            g_bdue = g_bdue + Val(rs5.Fields("TOTDUEAMT").Value.ToString)

            'Fill prvduecount and due amt
            If rs4.State = 1 Then
                ' This RecordCount is read while no filter is set, so it reflects every party in
                ' the earlier window.
                If rs4.RecordCount > 0 Then
                    ' The filter puts the code value in without quotes.
                    rs4.Filter = "PCODE=" & rs5.Fields("pcode").Value
                    ' The count and amount are written only when the party code differs from the
                    ' one last written. Since rows are sorted by party name, a party's EMIs
                    ' usually come together, so a party with 3 EMIs and 2500 previous due shows
                    ' 2500 on the first row only, and the PREV DUES total adds it once.
                    If rs4.RecordCount > 0 AndAlso rs5.Fields("pcode").Value.ToString <> k_prvpcode Then
                        k_prvpcode = rs5.Fields("pcode").Value.ToString
                        myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, k, rs4.Fields("EMICOUNT").Value)
                        k += 1
                        myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, k, VB.Format(rs4.Fields("TOTDUE").Value, "########0.00"))
                        K_prvSrno1 = K_prvSrno1 + Val(rs4.Fields("TOTDUE").Value.ToString)
                        K_CurSrno1 = K_CurSrno1 + Val(rs4.Fields("TOTDUE").Value.ToString)
                    End If
                    ' Clearing the filter restores the full set for the next row's RecordCount
                    ' test and filter.
                    rs4.Filter = ADODB.FilterGroupEnum.adFilterNone

                End If
            End If

            k_cnt1 = k_cnt1 + 1
            ' The next row index is taken from Rows before one is added, so the grid always ends
            ' with an empty row ready to be written.
            k_CurSrno = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rs5.MoveNext()
        Loop

        k_cnt = k_cnt + k_cnt1
        ' Taking a new row here skips the empty row left by the loop, leaving a blank line above
        ' the grand total.
        k_CurSrno = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        myform.MSHFlexGrid1.Row = k_CurSrno
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        ' The grand total has a label in column 1, the EMI and due sums in columns 4 and 5, and
        ' the previous-dues sum in column 8.
        myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, 1, "G Total : ")

        myform.MSHFlexGrid1.Row = k_CurSrno
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, 4, VB.Format(g_btotamt, "########0.00"))

        myform.MSHFlexGrid1.Row = k_CurSrno
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, 5, VB.Format(g_bdue, "########0.00"))

        ' The previous-dues total is written only when it is above zero, so a run with no earlier
        ' dues leaves column 8 blank.
        If K_CurSrno1 > 0 Then
            myform.MSHFlexGrid1.Row = k_CurSrno
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(k_CurSrno, 8, VB.Format(K_CurSrno1, "########0.00"))
        End If

        k_CurSrno = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' The progress bar is closed before rs5 and the connection.
        JK_CloseProgressbar()

        If rs5.State = 1 Then rs5.Close()
        If cndd.State = 1 Then cndd.Close()
    End Sub


End Class
