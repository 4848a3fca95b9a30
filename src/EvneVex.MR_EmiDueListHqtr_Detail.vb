' Lists the EMI instalments still owed by the customer codes in pcode, month by month between
' p_Dt1 and p_Dt2, in myform's seven-column grid, grouped by customer district (headquarters) and
' then by party. MR_EmiDueList calls it with MM/dd/yyyy date strings and a comma-separated code
' list when the detailed list is chosen and HeadQtrFlag is 0. One query returns rows sorted by
' district and party name, and a single pass writes them, emitting party subtotals, district
' totals and a final grand total as the district or party changes. A progress bar runs throughout,
' and a nonzero JK_ReSetProgressbar result jumps to CleanUp, which closes the recordset and
' connection.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex

    ''' <summary>
    ''' pcode is inserted as-is inside an IN list on party.pcode, and p_Dt1 and p_Dt2 go into #...#
    ''' literals, so they must already be month-first strings. chkbx, RptMenuPath, RptLegend,
    ''' letterformat and LoginOperator are not read by the code.
    ''' </summary>
    Public Sub MR_EmiDueListHqtr_Detail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, ByVal chkbx As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and the next one runs; if the query does not open, the
        ' loop below is skipped by its State check and only a zero grand total is written.
        On Error Resume Next
        Dim k As Object
        Dim strqry As Object
        Dim mpartyname As Object
        Dim mEMINo As Object
        Dim memimonth As Object
        Dim temimonth As Object
        Dim mmobile As Object
        Dim mEMINO1 As Object
        Dim PreviousEMINo As Object
        Dim MydataGridRow As Object
        Dim mbilno As Object
        Dim CNT As Object
        Dim mdistrictname As Object
        Dim PrevDistName As Object
        Dim SrNO1 As Object
        Dim PreviousMobile As Object
        Dim mCn As New ADODB.Connection
        mCn.Open(constring)

        Dim DetailEMIDueListTotEMIAmt As Double
        Dim DetailEMIDueListTotDueAmt As Double
        Dim HqtrEMIDueListTotEMIAmt As Double
        Dim HqtrEMIDueListTotDueAmt As Double
        Dim GTEMIDueListTotEMIAmt As Double
        Dim GTEMIDueListTotDueAmt As Double
        Dim mRs As New ADODB.Recordset
        Dim mRs1 As New ADODB.Recordset
        Call JK_ShowProgressbar("EMI Due List Interest Calculation ", "Preparing...", myform)
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Hqtr Wise EMI Due List Interest Calculation ||"
        ' cdt1 and cdt2 appear only in this caption, as dd/MM/yy; the query itself filters on
        ' p_Dt1 and p_Dt2.
        myform.Label3.Text = "Hqtr Wise EMI Due List From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")
        myform.Show()

        k = 0
        myform.MSHFlexGrid1.Clear()
        ' Row 0 is the fixed header and row 1 stays empty; data writing starts at row 2, which is
        ' the last row.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)

        myform.mshflexgrid1.fixedrows = 1

        ' k walks the column index, so each header's text, width and alignment land on the same
        ' column as the matching value in each data row.
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "EMINO")
        myform.MSHFlexGrid1.set_ColWidth(k, 800)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "PARTY ")
        myform.MSHFlexGrid1.set_ColWidth(k, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(k, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "MOBILE")
        myform.MSHFlexGrid1.set_ColWidth(k, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "EMI MONTH")
        myform.MSHFlexGrid1.set_ColWidth(k, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)

        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "LOAN AMT")
        myform.MSHFlexGrid1.set_ColWidth(k, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)

        k = k + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, k, "EMI AMT DUE")

        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)

        ' The inner query totals the adjustvalue amounts linked to each instalment through jrlno =
        ' TOno and subtracts them from EMIAMOUNT. The outer query regroups per EMI and month and
        ' keeps only rows whose EMI amount exceeds the adjustments. For example, an instalment of
        ' 1000 with adjustments of 400 and 300 gives TOTADJAMT 700 and TOTDUEAMT 300 and is
        ' listed, while adjustments totalling 1000 drop it. A null or empty district becomes
        ' BLANK. Sorting by [DISTRICT] then PARTYNAME keeps each district's rows, and each party's
        ' rows within it, together, which the control breaks below rely on.
        strqry = "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY," & _
                 "[DISTRICT] AS DISTRICTNAME," & _
                 "MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH" & _
                 ",sum(EMIAMOUNT) AS TOTEMIAMT,SUM(PAID) AS TOTPAID, " & _
                 "SUM(ADJAMT) AS TOTADJAMT, SUM(DUEAMT) AS TOTDUEAMT" & _
                 " from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1," & _
                 "PARTY.CITY,iif(DISTRICT.DISTRICTNAME is null or " & _
                 "len(DISTRICT.DISTRICTNAME)<=0,'BLANK',DISTRICT.DISTRICTNAME) as [DISTRICT],EMI.MOBILENO," & _
                 "STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH," & _
                 "EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID," & _
                 "SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT," & _
                  "(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) " & _
                  "AS DUEAMT " & _
                 " from ((((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)" & _
                 "left join party on emi.pcode=party.pcode)left join district " & _
                 "on party.partydistrict=district.districtno)LEFT JOIN STATEMASTER" & _
                 " ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno " & _
                 "Where emidetail.emimonth BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & " #   and party.pcode in (" & pcode & ")  " & _
                 " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1," & _
                 "PARTY.CITY,DISTRICT.DISTRICTNAME,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE," & _
                 "EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID " & _
                 "  order by EMI.PARTYNAME) GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY," & _
                 "[DISTRICT],MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT)>" & _
                 "SUM(ADJAMT) " & _
                 " ORDER BY [DISTRICT],PARTYNAME"

        ' A fresh recordset is opened with a static cursor for the single forward pass below.
        mRs = Nothing
        mRs = New ADODB.Recordset
        mRs.Open(strqry, mCn, ADODB.CursorTypeEnum.adOpenStatic)
        ' A nonzero progress result ends the report through CleanUp before any row is written; the
        ' same check runs twice per record below.
        If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...") <> 0 Then GoTo CleanUp
        ' mEMINo holds the previous row's party name, PreviousEMINo the previous EMI number and
        ' PreviousMobile the previous mobile; these drive both the party break and the blanking of
        ' repeated values.
        mpartyname = ""
        mEMINo = ""
        memimonth = ""
        temimonth = ""
        mmobile = ""
        mmobile = ""
        mEMINO1 = 0
        PreviousEMINo = 0
        ' MydataGridRow always points at the grid's last row. After each write it moves to the
        ' current Rows value and Rows grows by one, so an empty row is always ready; for example,
        ' Rows 3 and target 2 become Rows 4 and target 3.
        MydataGridRow = 2
        ' mbilno counts the parties in the current district and CNT counts the rows of the current
        ' party; both decide which total rows are written.
        mbilno = 0
        CNT = 0
        ' State 1 is the open state, so a query that failed to open skips the loop.
        Do While mRs.State = 1 AndAlso Not mRs.EOF
            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...") <> 0 Then GoTo CleanUp
            mdistrictname = mRs.Fields("DISTRICTNAME").Value
            ' PrevDistName starts empty and the query never returns an empty district, so the
            ' first row always opens a district heading with no totals above it.
            If mdistrictname <> PrevDistName Then

                'Super Total Print
                If mbilno > 1 Then
                    If CNT > 1 Then
                        myform.MSHFlexGrid1.Row = MydataGridRow
                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 3, "Total " & Val(CNT))
                        myform.MSHFlexGrid1.Row = MydataGridRow
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 5, Format(DetailEMIDueListTotEMIAmt, "########0.00"))
                        myform.MSHFlexGrid1.Row = MydataGridRow
                        myform.MSHFlexGrid1.Col = 6
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 6, Format(DetailEMIDueListTotDueAmt, "########0.00"))
                        MydataGridRow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    End If
                    myform.MSHFlexGrid1.Row = MydataGridRow
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 1, "HQTR Total " & Val(CNT))
                    myform.MSHFlexGrid1.Row = MydataGridRow
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 5, Format(HqtrEMIDueListTotEMIAmt, "########0.00"))
                    myform.MSHFlexGrid1.Row = MydataGridRow
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 6, Format(HqtrEMIDueListTotDueAmt, "########0.00"))
                    MydataGridRow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                ' A district with a single party gets only that party's subtotal, and only when
                ' the party had two or more rows.
                If (CNT > 1) And (mbilno < 2) Then
                    myform.MSHFlexGrid1.Row = MydataGridRow
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 3, "Total " & Val(CNT))
                    myform.MSHFlexGrid1.Row = MydataGridRow
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 5, Format(DetailEMIDueListTotEMIAmt, "########0.00"))
                    myform.MSHFlexGrid1.Row = MydataGridRow
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 6, Format(DetailEMIDueListTotDueAmt, "########0.00"))
                    MydataGridRow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                ' The district and party totals and counters restart before the yellow district
                ' heading is written in column 1.
                HqtrEMIDueListTotEMIAmt = 0
                HqtrEMIDueListTotDueAmt = 0
                SrNO1 = SrNO1 + mbilno
                mbilno = 0
                DetailEMIDueListTotEMIAmt = 0
                DetailEMIDueListTotDueAmt = 0
                CNT = 0

                'HqtrWise
                myform.MSHFlexGrid1.Row = MydataGridRow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 1, mRs.Fields("DISTRICTNAME").Value)
                MydataGridRow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If

            PrevDistName = mRs.Fields("DISTRICTNAME").Value
            k = 0
            mpartyname = mRs.Fields("partyname").Value
            ' A new party name closes the previous party with a subtotal when it had two or more
            ' rows; a one-row party's amounts already stand in its own row.
            If mpartyname <> mEMINo Then
                If CNT > 1 Then
                    myform.MSHFlexGrid1.Row = MydataGridRow
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 3, "Total " & Val(CNT))
                    myform.MSHFlexGrid1.Row = MydataGridRow
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 5, Format(DetailEMIDueListTotEMIAmt, "########0.00"))
                    myform.MSHFlexGrid1.Row = MydataGridRow
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 6, Format(DetailEMIDueListTotDueAmt, "########0.00"))
                    MydataGridRow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                mbilno = mbilno + 1
                DetailEMIDueListTotEMIAmt = 0
                DetailEMIDueListTotDueAmt = 0
                SrNO1 = SrNO1 + CNT
                CNT = 0
            End If

            mEMINO1 = mRs.Fields("emino").Value
            'suppress same party number
            If mEMINO1 <> PreviousEMINo Then
                myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, k, mRs.Fields("emino").Value)
                k = k + 1
            Else
                k = k + 1
            End If

            PreviousEMINo = mRs.Fields("emino").Value
            'suppress same namew
            If mpartyname <> mEMINo Then
                myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, k, mRs.Fields("partyname").Value)
                k = k + 1
            Else
                k = k + 1
            End If

            mEMINo = mRs.Fields("partyname").Value

            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, k, mRs.Fields("invno").Value)
            k = k + 1

            mmobile = mRs.Fields("mobileno").Value
            'suppress same mobile
            If mmobile <> PreviousMobile Then
                myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, k, mRs.Fields("mobileno").Value)
                k = k + 1
            Else
                k = k + 1
            End If

            PreviousMobile = mRs.Fields("mobileno").Value

            ' The instalment month is shown as day, short month name and two-digit year.
            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, k, Format(CDate(mRs.Fields("emimonth").Value), "dd MMM yy"))
            k = k + 1

            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, k, Format(mRs.Fields("TOTEMIAMT").Value, "########0.00"))
            k = k + 1

            ' Each amount feeds the party, district and grand totals together; Val of the text
            ' turns a null into 0.
            HqtrEMIDueListTotEMIAmt = HqtrEMIDueListTotEMIAmt + Val(mRs.Fields("TOTEMIAMT").Value.ToString)
            DetailEMIDueListTotEMIAmt = DetailEMIDueListTotEMIAmt + Val(mRs.Fields("TOTEMIAMT").Value.ToString)
            GTEMIDueListTotEMIAmt = GTEMIDueListTotEMIAmt + Val(mRs.Fields("TOTEMIAMT").Value.ToString)

            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, k, Format(mRs.Fields("TOTDUEAMT").Value, "########0.00"))

            HqtrEMIDueListTotDueAmt = HqtrEMIDueListTotDueAmt + Val(mRs.Fields("TOTDUEAMT").Value.ToString)
            DetailEMIDueListTotDueAmt = DetailEMIDueListTotDueAmt + Val(mRs.Fields("TOTDUEAMT").Value.ToString)
            GTEMIDueListTotDueAmt = GTEMIDueListTotDueAmt + Val(mRs.Fields("TOTDUEAMT").Value.ToString)

            ' CNT rises after the row is written, so it equals the number of rows shown for the
            ' current party.
            CNT = CNT + 1
            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...") <> 0 Then GoTo CleanUp
            ' Moves the target to the new last row before the next record is read.
            MydataGridRow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            mRs.MoveNext()
        Loop

        'Super Total Print
        SrNO1 = SrNO1 + mbilno
        ' No break fires for the final party and district, so their totals are written here under
        ' the same rules: a party subtotal for two or more rows, then a district total for two or
        ' more parties.
        If CNT > 1 Then
            myform.MSHFlexGrid1.Row = MydataGridRow
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 3, "Total : " & Val(CNT))
            myform.MSHFlexGrid1.Row = MydataGridRow
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 5, Format(DetailEMIDueListTotEMIAmt, "########0.00"))
            myform.MSHFlexGrid1.Row = MydataGridRow
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 6, Format(DetailEMIDueListTotDueAmt, "########0.00"))
            MydataGridRow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        If mbilno > 1 Then
            myform.MSHFlexGrid1.Row = MydataGridRow
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 1, "HQTR Total : " & Val(CNT))
            myform.MSHFlexGrid1.Row = MydataGridRow
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 5, Format(HqtrEMIDueListTotEMIAmt, "########0.00"))
            myform.MSHFlexGrid1.Row = MydataGridRow
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 6, Format(HqtrEMIDueListTotDueAmt, "########0.00"))
            MydataGridRow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        'Grand Total Print
        MydataGridRow = myform.MSHFlexGrid1.Rows
        ' MydataGridRow moves past the empty spare row, so one blank row separates the last totals
        ' from the grand total. The grand total is always written, with zeros when no row was
        ' listed.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = MydataGridRow
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 1, "G Total ")
        myform.MSHFlexGrid1.Row = MydataGridRow
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 5, Format(GTEMIDueListTotEMIAmt, "########0.00"))
        myform.MSHFlexGrid1.Row = MydataGridRow
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(MydataGridRow, 6, Format(GTEMIDueListTotDueAmt, "########0.00"))
        MydataGridRow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        Call JK_CloseProgressbar()
CleanUp:
        ' Reached both after the grand total and on an early exit; State 1 means open, so only
        ' objects that are still open are closed.
        If mRs.State = 1 Then mRs.Close()
        If mCn.State = 1 Then mCn.Close()
    End Sub
End Class
