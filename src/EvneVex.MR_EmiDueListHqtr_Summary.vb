' Builds a headquarters-wise EMI due list on the caller's form grid, using ADODB against an
' Access-style database. The single method runs two aggregate queries on one connection. One gives
' each EMI's unsettled amount for the chosen period. The other gives each party's count and sum of
' instalments left unsettled between the company's year start and the day before the report start.
' Rows from the first set are grouped under district heading rows, each party's earlier dues are
' looked up in the second set with a recordset filter, and district subtotals and a grand total
' are appended. Both the normal path and every cancel jump end at CleanUp, which closes both
' recordsets and the connection.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound and must expose Text, Show, Label3 and MSHFlexGrid1. pcode is pasted
    ''' into an SQL IN list, so it must already be a comma-separated list of party codes. p_Dt1 and
    ''' p_Dt2 are pasted as they stand into # date literals. cdt1 sets the end of the earlier-dues
    ''' window, and cdt1 and cdt2 both appear in the heading label.
    ''' </summary>
    Public Sub MR_EmiDueListHqtr_Summary(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, ByVal acpcode As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With errors resumed, a failed open or a missing field does not stop the report; later
        ' statements run on whatever state is left.
        On Error Resume Next
        Dim st, rstmp, coli, TTi, CatTTi As Object
        Dim TotalEmiAmt, TotalDueAmt As Double
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim cryear As Date
        Dim cdt1str, cdt2str As String
        ' chkDistrict starts as Nothing, so the first row's district compares unequal and opens
        ' the first heading. The queries turn empty districts into 'BLANK', so no real district
        ' matches the empty value.
        Dim chkDistrict, curDistrict As Object
        ' Party code whose earlier dues were last written. It keeps them from repeating on that
        ' party's further EMI rows.
        Dim prvPcode As String = ""

        Dim rsloop1, rsLoop2 As New ADODB.Recordset
        ' The names ending in 1 add up across all districts for the grand total row. The
        ' unsuffixed totals are reset at every district change.
        Dim TotalEmiAmt1, TotalDueAmt1, TotalPrevDueAmt, TotalPrevDueAmt1 As Double


        st = "select * from company"
        rstmp = Nothing
        rstmp = New ADODB.Recordset
        rstmp.Open(st, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Only the first company row is read; its yearfrom starts the earlier-dues window.
        cryear = rstmp.Fields("yearfrom").Value
        If rstmp.State = ADODB.ObjectStateEnum.adStateOpen Then rstmp.Close()
        cdt1str = Format(cryear, "MM/dd/yy")
        ' The earlier-dues window ends the day before cdt1. Example: yearfrom 04/01/23 and cdt1
        ' 06/15/23 give 04/01/23 to 06/14/23. If cdt1 is on or before the year start, the window
        ' ends at cdt1 itself. MM/dd/yy suits the month-first reading of Access # literals.
        If cryear < cdt1 Then
            cdt2str = Format(cdt1.AddDays(-1), "MM/dd/yy")
        Else
            cdt2str = Format(cdt1, "MM/dd/yy")
        End If

        JK_ShowProgressbar("EMI Due List Interest Calculation ", "Preparing...", myform, 0, 0, "")

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| Hqtr Wise EMI Due List Interest Calculation ||"
        myform.Label3.Text = "Hqtr Wise EMI Due List From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")

        myform.Show()

        coli = 0


        ' The grid restarts with three rows, and only row 0 is fixed. Data starts at row 2 because
        ' DistTCnt begins at 2, so row 1 stays empty.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(9)

        myform.mshflexgrid1.fixedrows = 1

        myform.MSHFlexGrid1.set_TextMatrix(0, coli, "EMINO")
        myform.MSHFlexGrid1.set_ColWidth(coli, 800)
        myform.MSHFlexGrid1.set_ColAlignment(coli, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coli, 1)

        coli = coli + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, coli, "PARTY / HQTR ")
        myform.MSHFlexGrid1.set_ColWidth(coli, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(coli, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coli, 1)

        coli = coli + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, coli, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(coli, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(coli, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coli, 1)

        coli = coli + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, coli, "MOBILE")
        myform.MSHFlexGrid1.set_ColWidth(coli, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(coli, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coli, 1)

        coli = coli + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, coli, "LOAN AMT")
        myform.MSHFlexGrid1.set_ColWidth(coli, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(coli, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coli, 7)

        coli = coli + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, coli, "EMI AMT DUE")
        myform.MSHFlexGrid1.set_ColWidth(coli, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(coli, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coli, 7)


        coli = coli + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, coli, "COLL AMT")
        myform.MSHFlexGrid1.set_ColWidth(coli, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(coli, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coli, 7)

        coli = coli + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, coli, "NO OF PREV DUES")
        myform.MSHFlexGrid1.set_ColWidth(coli, 1900)
        myform.MSHFlexGrid1.set_ColAlignment(coli, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coli, 7)

        coli = coli + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, coli, "PREV DUES")
        myform.MSHFlexGrid1.set_ColWidth(coli, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(coli, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coli, 7)


        ' Earlier-dues query. The innermost level takes one row per instalment, with its
        ' adjustvalue amounts summed (nulls as 0) and DUEAMT = EMIAMOUNT minus adjustments. The
        ' middle level keeps EMI-month groups whose EMI amount exceeds adjustments. The outer
        ' level gives, per party and district, EMICOUNT (the number of such groups) and TOTDUE
        ' (their summed due).
        st = "select PARTYNAME,PCODE,DISTRICTNAME,COUNT(EMINO) AS EMICOUNT,SUM(TOTDUEAMT) AS TOTDUE FROM (" & _
              "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT] AS DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT) AS TOTEMIAMT,SUM(PAID) AS TOTPAID, SUM(ADJAMT) AS TOTADJAMT, SUM(DUEAMT) AS TOTDUEAMT " & _
              " from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,iif(district.districtname is null or len(district.districtname)<=0,'BLANK',district.districtname) as [DISTRICT],EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT  " & _
              " from ((((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno " & _
              " Where emidetail.emimonth BETWEEN # " & cdt1str & "# and # " & cdt2str & " # " & _
              "  and party.pcode in (" & pcode & ") " & _
              "  GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,DISTRICT.DISTRICTNAME,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID  " & _
              " order by EMI.PARTYNAME) " & _
              " GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT],MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT)>SUM(ADJAMT) " & _
              " ORDER BY PARTYNAME) GROUP BY PARTYNAME,PCODE,DISTRICTNAME ORDER BY DISTRICTNAME,PARTYNAME"

        rsLoop2 = Nothing
        rsLoop2 = New ADODB.Recordset
        ' A static cursor lets RecordCount and Filter be used on this set inside the main loop.
        rsLoop2.Open(st, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' A True result stops the build and jumps to CleanUp, skipping JK_CloseProgressbar.
        If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
            GoTo CleanUp
        End If
        ' Main query for the report period. It uses the same instalment and adjustment levels as
        ' the earlier-dues query, then sums each EMI across its months. It keeps only EMIs whose
        ' total EMI amount exceeds total adjustments. Ordering by district and then party is what
        ' the heading and subtotal logic depends on.
        st = "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT,sum(TOTEMIAMT1) AS TOTEMIAMT,SUM(TOTPAID1) AS TOTPAID, SUM(TOTADJAMT1) AS TOTADJAMT, SUM(TOTDUEAMT1) AS TOTDUEAMT " & _
            "FROM (select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT] AS DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT2) AS TOTEMIAMT1,SUM(PAID2) AS TOTPAID1, SUM(ADJAMT2) AS TOTADJAMT1, SUM(DUEAMT2) AS TOTDUEAMT1 " & _
            " from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,iif(district.districtname is null or len(district.districtname)<=0,'BLANK',district.districtname) as [DISTRICT],EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT AS EMIAMOUNT2,EMIDETAIL.PAID as PAID2,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT2,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT2 " & _
            " from ((((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno" & _
            " Where emidetail.emimonth BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & " #  " & _
            " and party.pcode in (" & pcode & ")  " & _
             " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,DISTRICT.DISTRICTNAME,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID  " & _
            " order by EMI.PARTYNAME)" & _
             " GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT],MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT2)>SUM(ADJAMT2) " & _
             " ORDER BY PARTYNAME)" & _
             " GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT HAVING sum(TOTEMIAMT1)>SUM(TOTADJAMT1) " & _
             " ORDER BY DISTRICTNAME,PARTYNAME "

        rsloop1 = Nothing
        rsloop1 = New ADODB.Recordset
        rsloop1.Open(st, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


        If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
            GoTo CleanUp
        End If

        Dim motcnt, toti, DistTCnt As Object
        Dim strParty, strHqtr, strProperty As Object
        strParty = ""
        strHqtr = ""
        strProperty = ""

        strProperty = ""
        toti = 0
        CatTTi = 0
        ' DistTCnt is the row being written. After each row it becomes the old row count while
        ' Rows grows by one, so it always points at the newest, still empty last row.
        DistTCnt = 2

        ' State is tested first, so a query that failed to open ends the loop at once instead of
        ' reading EOF from a closed recordset.
        Do Until rsloop1.State <> ADODB.ObjectStateEnum.adStateOpen OrElse rsloop1.EOF
            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
                GoTo CleanUp
            End If
            curDistrict = rsloop1.Fields("DISTRICTNAME").Value
            ' A new district name closes the previous district, if it needs a subtotal, and then
            ' writes a heading row for the new one.
            If curDistrict <> chkDistrict Then
                ' A subtotal row appears only when the finished district held more than one EMI
                ' row. A district with one row goes straight to the next heading. On the first row
                ' motcnt is still Nothing, which compares as 0.
                If motcnt > 1 Then
                    ' CellFontBold and CellBackColor act on the current Row and Col, so both are
                    ' set before each styled cell.
                    myform.MSHFlexGrid1.Row = DistTCnt
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 1, "Total " & Val(motcnt))
                    myform.MSHFlexGrid1.Row = DistTCnt
                    myform.MSHFlexGrid1.Col = 4
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 4, Format(TotalEmiAmt, "########0.00"))
                    myform.MSHFlexGrid1.Row = DistTCnt
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 5, Format(TotalDueAmt, "########0.00"))
                    If TotalPrevDueAmt > 0 Then
                        myform.MSHFlexGrid1.Row = DistTCnt
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 8, Format(TotalPrevDueAmt, "########0.00"))
                    End If
                    DistTCnt = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                End If

                TotalEmiAmt = 0
                TotalDueAmt = 0
                TotalPrevDueAmt = 0

                ' TTi keeps the running count of EMI rows over all districts. motcnt then restarts
                ' for the new district.
                TTi = TTi + motcnt
                motcnt = 0
                myform.MSHFlexGrid1.Row = DistTCnt
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 1, rsloop1.Fields("DISTRICTNAME").Value)
                DistTCnt = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            End If
            chkDistrict = rsloop1.Fields("DISTRICTNAME").Value

            ' Column layout for each EMI row: 0 EMI number, 1 party, 2 invoice, 3 mobile, 4 total
            ' EMI amount, 5 due amount. Column 6 is skipped. Columns 7 and 8 get the earlier-dues
            ' count and sum.
            coli = 0
            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, coli, rsloop1.Fields("emino").Value)
            coli = coli + 1
            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, coli, rsloop1.Fields("partyname").Value)
            coli = coli + 1
            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, coli, rsloop1.Fields("invno").Value)
            coli = coli + 1
            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, coli, rsloop1.Fields("mobileno").Value)
            coli = coli + 1
            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, coli, Format(rsloop1.Fields("TOTEMIAMT").Value, "########0.00"))
            coli = coli + 1
            ' Val of ToString turns a null field into 0, because DBNull gives an empty string. So
            ' a missing amount adds nothing instead of failing.
            TotalEmiAmt = TotalEmiAmt + Val(rsloop1.Fields("TOTEMIAMT").Value.ToString)
            TotalEmiAmt1 = TotalEmiAmt1 + Val(rsloop1.Fields("TOTEMIAMT").Value.ToString)

            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, coli, Format(rsloop1.Fields("TOTDUEAMT").Value, "########0.00"))
            ' Steps by two, so the earlier-dues values land in columns 7 and 8.
            coli = coli + 2
            TotalDueAmt = TotalDueAmt + Val(rsloop1.Fields("TOTDUEAMT").Value.ToString)
            TotalDueAmt1 = TotalDueAmt1 + Val(rsloop1.Fields("TOTDUEAMT").Value.ToString)
            'PreviousDues 
            If rsLoop2.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rsLoop2.RecordCount > 0 Then
                    ' Narrows the earlier-dues set to this party and district. The party code goes
                    ' in unquoted. Single quotes in the district name are doubled to keep the
                    ' filter literal intact.
                    rsLoop2.Filter = "PCODE=" & rsloop1.Fields("pcode").Value & " and DISTRICTNAME='" & Replace(rsloop1.Fields("DISTRICTNAME").Value.ToString, "'", "''") & "'"
                    ' Rows arrive grouped by party, so checking against prvPcode writes the
                    ' earlier dues only on a party's first EMI row. Example: a party with three
                    ' EMIs gets them on the first row alone, and they are counted once in the
                    ' totals.
                    If rsLoop2.RecordCount > 0 AndAlso rsloop1.Fields("pcode").Value.ToString <> prvPcode Then
                        prvPcode = rsloop1.Fields("pcode").Value.ToString
                        myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, coli, rsLoop2.Fields("EMICOUNT").Value)
                        coli = coli + 1
                        myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, coli, Format(rsLoop2.Fields("TOTDUE").Value, "########0.00"))
                        TotalPrevDueAmt = TotalPrevDueAmt + Val(rsLoop2.Fields("TOTDUE").Value.ToString)
                        TotalPrevDueAmt1 = TotalPrevDueAmt1 + Val(rsLoop2.Fields("TOTDUE").Value.ToString)
                    End If
                    ' Clears the filter so the next row's RecordCount check sees the whole
                    ' earlier-dues set again.
                    rsLoop2.Filter = ADODB.FilterGroupEnum.adFilterNone
                End If
            End If

            ' Checked again after each row, so a cancel takes effect between rows.
            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
                GoTo CleanUp
            End If
            ' Counts the row in its district, then moves DistTCnt to a freshly added empty last
            ' row.
            motcnt = motcnt + 1
            DistTCnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rsloop1.MoveNext()
        Loop
        ' The loop only adds motcnt to TTi when a district changes, so the final district's count
        ' is added here.
        TTi = TTi + motcnt

        '<<<If Last Row Having Subtotal
        If motcnt > 1 Then
            ' Same subtotal as inside the loop, for the final district, which has no later
            ' district change to trigger it. The label here reads "Total : n".
            myform.MSHFlexGrid1.Row = DistTCnt
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 1, "Total : " & Val(motcnt))
            myform.MSHFlexGrid1.Row = DistTCnt
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 4, Format(TotalEmiAmt, "########0.00"))

            myform.MSHFlexGrid1.Row = DistTCnt
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 5, Format(TotalDueAmt, "########0.00"))

            If TotalPrevDueAmt > 0 Then
                myform.MSHFlexGrid1.Row = DistTCnt
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 8, Format(TotalPrevDueAmt, "########0.00"))
            End If

            DistTCnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        '<<G TOTAL>>
        DistTCnt = myform.MSHFlexGrid1.Rows
        ' DistTCnt already pointed at an empty row. Adding another row here leaves one blank row
        ' between the last data or subtotal row and the grand total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = DistTCnt
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 1, "G Total : ")

        myform.MSHFlexGrid1.Row = DistTCnt
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' Grand totals use the accumulators that were never reset, so they equal the sum of every
        ' EMI row. The earlier-dues total counts each party only once.
        myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 4, Format(TotalEmiAmt1, "########0.00"))

        myform.MSHFlexGrid1.Row = DistTCnt
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 5, Format(TotalDueAmt1, "########0.00"))
        If TotalPrevDueAmt1 > 0 Then
            myform.MSHFlexGrid1.Row = DistTCnt
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(DistTCnt, 8, Format(TotalPrevDueAmt1, "########0.00"))
        End If
        ' Leaves one more empty row at the end of the grid.
        DistTCnt = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        ' Reached only when no cancel jump was taken.
        JK_CloseProgressbar()

' Closes both recordsets and the connection, but only those in the open state.
CleanUp:
        If rsloop1.State = ADODB.ObjectStateEnum.adStateOpen Then rsloop1.Close()
        If rsLoop2.State = ADODB.ObjectStateEnum.adStateOpen Then rsLoop2.Close()
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()

    End Sub


End Class
