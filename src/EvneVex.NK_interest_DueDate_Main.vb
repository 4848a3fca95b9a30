' Computes interest on an amount past its due date and sets up the outstanding interest report for
' a chosen date range and party list. nk_RetuRNPURINST reads the adjustvalue rows that settle one
' invoice and collects their dated payments from VOUCHER, journal or DEBIT. It then charges
' interest on the balance, one interval at a time, up to the closing date.
' NK_interest_DueDate_Main settles the date range, shows the selection form and reads its grids
' into codes and a comma list, then records the run on the caller's display stack and hands off to
' one of two report routines. Option Strict Off lets both methods call members on Object values
' late bound and convert strings and numbers implicitly.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class EvneVex

    'This FUNCTION CALCULATEs THE INTEREST OF THE 'PARTICULAR' AMOUNT

    Public Function nk_RetuRNPURINST(ByVal invno As String, ByVal cdt2 As Date, ByVal duedate As Date, ByVal P_Amt As Double, ByVal in_rate As Double, ByVal INTEREST_TYPE As Object, ByRef R_amt As Object, Optional ByVal constring As String = "") As Double
        ' Any failing statement is skipped and the next one runs, so a failed query leaves its
        ' recordset closed and the State and RecordCount checks below decide what gets computed.
        On Error Resume Next
        Dim cursql2, cursql3, pinvno As String
        Dim DAYSS As String
        Dim AMT, COM_INT As Double
        Dim DAYS As Integer
        Dim ERRLOG As clsPmsErrorLog
        ERRLOG = New clsPmsErrorLog
        Dim dbconn As New ADODB.Connection
        Dim cmd, forcmd As ADODB.Recordset
        ' When no connection string is given the connection is never opened.
        If constring <> "" Then
            dbconn.Open(constring)
        End If
        cmd = New ADODB.Recordset
        forcmd = New ADODB.Recordset

        ' Finds adjustments whose target is this invoice and whose target type is a purchase or
        ' transfer in; single quotes are doubled so the invoice number stays inside the SQL
        ' literal.
        cursql2 = "SELECT adjustvalue.* FROM adjustvalue WHERE toNO ='" & Replace(invno, "'", "''") & "' AND UCASE(TOTYPE)IN ('PURCHASE','TRANSFERIN')"
        cmd = Nothing
        cmd = New ADODB.Recordset
        cmd.Open(cursql2, dbconn, CursorTypeEnum.adOpenStatic)

        ' With no adjustments, the Else branch charges interest on the full amount straight from
        ' the due date to cdt2.
        If cmd.RecordCount > 0 Then
            cmd.MoveFirst()
            cursql2 = ""
            While Not cmd.EOF
                pinvno = cmd.Fields("fromno").Value
                AMT = cmd.Fields("amount").Value
                cursql3 = ""
                ' The adjustment type picks the table holding the settling document, and other
                ' types add nothing. Each piece carries the adjusted amount as a constant and
                ' keeps only documents dated on or after the due date.
                If cmd.Fields("type").Value = 4 Then
                    cursql3 = "select " & CStr(AMT) & " as amount ,VOUCHER.mdate as mdate  from VOUCHER where VOUCHER.mno='" & Replace(pinvno, "'", "''") & "' and mdate >= #" & Format(duedate, "MM/dd/yyyy") & "#"
                Else
                    If cmd.Fields("type").Value = 20 Then
                        cursql3 = "select " & CStr(AMT) & " as amount,journal.mdate as mdate from journal where journal.mno ='" & Replace(pinvno, "'", "''") & "'and mdate >= #" & Format(duedate, "MM/dd/yyyy") & "#"
                    Else
                        If cmd.Fields("type").Value = 11 Then
                            cursql3 = "select " & CStr(AMT) & " as amount,DEBIT.creditdate as mdate from DEBIT where DEBIT.creditno ='" & Replace(pinvno, "'", "''") & "'and creditdate >= #" & Format(duedate, "MM/dd/yyyy") & "#"
                        End If
                    End If
                End If
                ' Pieces are joined with union all, so equal payments on the same date are all
                ' kept.
                If cursql2 = "" Then
                    cursql2 = cursql3
                ElseIf cursql3 <> "" Then
                    cursql2 = cursql2 & " union all " & cursql3
                End If
                cmd.MoveNext()
            End While
            forcmd = Nothing
            forcmd = New ADODB.Recordset
            ' Sorting by date lets each row close the interval that began at the previous date.
            forcmd.Open(cursql2 & " order by mdate", dbconn, CursorTypeEnum.adOpenStatic)
            ' If no adjustment had a handled type the query text is empty, the open fails, and the
            ' payment loop is skipped.
            If forcmd.State = 1 AndAlso forcmd.RecordCount > 0 Then
                While Not forcmd.EOF

                    ' Each interval uses simple interest on the current balance: 1000 at 12
                    ' percent over 73 days gives 1000*12*(73/365)/100 = 24.
                    DAYSS = DateDiff("d", duedate, forcmd.Fields("mdate").Value)
                    COM_INT = P_Amt * in_rate * (DAYSS / 365) / 100

                    ' Type 1 only lowers the balance by the payment, while any other type first
                    ' adds the interval's interest so later intervals charge on it; a 400 payment
                    ' after that 24 leaves 600 or 624.
                    If INTEREST_TYPE = 1 Then
                        P_Amt = P_Amt - forcmd.Fields("amount").Value
                    Else
                        P_Amt = P_Amt + COM_INT - forcmd.Fields("amount").Value

                    End If
                    ' DAYS is an Integer, so the running interest total is rounded to a whole
                    ' number each time an interval is added.
                    DAYS = DAYS + COM_INT
                    ' The payment date becomes the start of the next interval.
                    duedate = forcmd.Fields("mdate").Value
                    forcmd.MoveNext()
                End While
            End If
            ' The last interval runs from the latest payment, or from the due date if none
            ' matched, to cdt2. With 73 more days, type 1 adds 14.4, totals 38 and gives R_amt
            ' 638; another type adds 14.976, totals 39 and gives R_amt 677.976.
            DAYSS = DateDiff("d", duedate, cdt2)
            COM_INT = P_Amt * in_rate * ((DAYSS) / 365) / 100
            If INTEREST_TYPE = 1 Then
                P_Amt = P_Amt
            Else
                P_Amt = P_Amt + COM_INT
            End If
            DAYS = DAYS + COM_INT
            If Not IsNothing(forcmd) Then
                If forcmd.State = 1 Then
                    forcmd.Close()
                End If
                forcmd = Nothing
            End If
            ' The rounded running total replaces the last interval's interest, so both the return
            ' value and R_amt use the whole sum.
            COM_INT = DAYS
            R_amt = COM_INT + P_Amt
        Else

            ' DAYSS is a String, so the day count is held as text and converted back in each
            ' formula; a cdt2 before the due date gives a negative count and negative interest.
            DAYSS = DateDiff("d", duedate, cdt2)
            If INTEREST_TYPE = 1 Then
                COM_INT = COM_INT + P_Amt * in_rate * ((DAYSS) / 365) / 100
            Else
                ' In this branch type 1 is simple interest and other types compound yearly: 1000
                ' at 12 percent over 73 days gives 24, or 1000*(1.12^0.2 - 1), about 22.93.
                COM_INT = COM_INT + P_Amt * (((1 + in_rate / 100) ^ (DAYSS / 365)) - 1)
            End If
            R_amt = COM_INT + P_Amt

        End If
        If Not IsNothing(cmd) Then
            If cmd.State = 1 Then
                cmd.Close()
            End If
            cmd = Nothing
        End If
        If dbconn.State = 1 Then
            dbconn.Close()
        End If
        ' The returned interest is rounded to two decimals through Format, while R_amt keeps the
        ' unrounded sum.
        Return Format(COM_INT, "#######0.00")
    End Function

    Public Function NK_interest_DueDate_Main(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Errors are skipped here too, so a failed dialog or grid read carries on with whatever
        ' values the variables hold.
        On Error Resume Next

        Dim ERRLOG As clsPmsErrorLog
        ERRLOG = New clsPmsErrorLog
        Dim dbconn As New ADODB.Connection
        Dim rststring As String
        Dim cmd As ADODB.Recordset
        Dim stTranTypeFrom, stTranTypeTo As String
        Dim stdt1, stdt2 As String
        Dim stMerge1, stMerge2, stPartySql, stpara1, stpara2, stpara3, stpara4, stpara5, stpara6 As String
        Dim stRptName As String
        Dim IntNo As Integer
        Dim IntCol, IntYes As Integer
        Dim NewtrantypeFrom, NewtrantypeTo As String
        Dim yrstdt As Date
        dbconn.Open(constring)
        ' Clears the caller's grid and captions through late-bound calls on myform before a report
        ' fills them.
        myform.mshflexgrid1.rows = (0)
        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""
        myform.text = ""

        cmd = New ADODB.Recordset
        ' cdt1 and cdt2 are not declared in this method, so the range chosen here stays visible
        ' beyond it.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            'use the report date in date universal
            Dim YearFromto As ADODB.Recordset
            YearFromto = New ADODB.Recordset
            rststring = "SELECT yearfrom, yearto,prefix From company"
            'CHECKING THE TABLE COMPANY TO FETCH DATE RANGE

            YearFromto.Open(rststring, dbconn, CursorTypeEnum.adOpenStatic)


            ' A missing date, or one equal to the unset Date value, is replaced by the year range
            ' from the company table; yrstdt is set only on this path and otherwise stays unset.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then

                cdt1 = YearFromto.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = YearFromto.Fields("yearto").Value
                cdt1.AddDays(1)
                yrstdt = YearFromto.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            YearFromto.Close()
            ' A return of 5 from the date dialog closes the connection and the method returns
            ' Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then dbconn.Close() : Exit Function
        Else
            ' With UseReportDateUniv true, the date dialog is shown only when a date is missing.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then dbconn.Close() : Exit Function
            End If
        End If

        stdt1 = Format(cdt1, "MM/dd/yyyy")
        stdt2 = Format(cdt2, "MM/dd/yyyy")

        ' cddt1 and cddt2 are passed by value, so these assignments do not reach the caller.
        cddt1 = cdt1
        cddt2 = cdt2

        '***************************************************************
        '*******  SELECT CUSCODE AND CUSNAME FROM CUSTOMER   ***************
        '***************************************************************

        stTranTypeFrom = "|SL|Sale, Transferout"
        stMerge1 = "Select type"
        stpara1 = "2000"
        stpara2 = "1"
        stPartySql = "select party.pname as pname, party.pcode as pcode from party where party.accounttype=1 order by pname"
        stpara3 = "PARTY NAME, PARTY CODE"

        NewtrantypeFrom = "3000,2000"
        NewtrantypeTo = "1,1"
        stTranTypeTo = "|SL|SIMPLE INTEREST, COMPOUND INTEREST"


        stpara4 = "SELECT INTEREST"
        stpara5 = "3000"
        stpara6 = "1"

        stRptName = "Select Invoice Type Party Wise Report"

        ' Shows the selection form; every grid and check box read below belongs to SK_FrmCusparty
        ' after this call returns.
        Sk_LoadCusparty(stTranTypeFrom, 1, stMerge1, stpara1, stpara2, 1, dbconn, 0, "", "Include Journal", stPartySql, 0, stpara3, NewtrantypeFrom, NewtrantypeTo, 1, dbconn, stTranTypeTo, 1, stpara4, stpara5, stpara6, 2, dbconn, "|SL|DETAIL,SUMMARY", 1, "", "3000", "1", 2, dbconn, "", 0, 0, 0, 0, 0, 0, 0, True, stRptName, "", "", False)


        ' Rejecting the form, or a grid with only its header row, ends the run without a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            dbconn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            dbconn.Close()
            Exit Function
        End If

        ' IntNo is 3 when the first two rows of grid 1 are both checked or both unchecked, 1 when
        ' only the first is checked, and 2 when only the second is.
        If (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1) Or (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 0 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 0) Then
            IntNo = 3
        ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
            IntNo = 1
        ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
            IntNo = 2
        End If

        IntYes = 0

        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            dbconn.Close()
            Exit Function
        End If
        Dim i As Integer, I2 As Object
        ' Builds a comma list from column 3 of each checked row in grid 2; when none is checked,
        ' every row is used instead.
        For I2 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I2, 1)) = 1 Then
                If stMerge2 = "" Then
                    stMerge2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I2, 3)
                Else
                    stMerge2 = stMerge2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I2, 3)
                End If
                i = i + 1
                IntYes = IntYes + 1
            End If
        Next
        If IntYes = 0 Then
            For I2 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If stMerge2 = "" Then
                    stMerge2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I2, 3)
                Else
                    stMerge2 = stMerge2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I2, 3)
                End If
                i = i + 1
            Next
        End If

        ' IntCol is 1 or 2 from the checked row of grid 3 and stays 0 when neither is checked.
        If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1)) = 1 Then
            IntCol = 1
        ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1)) = 1 Then
            IntCol = 2
        End If

        If stMerge2 = "" Then
            dbconn.Close()
            Exit Function

        End If

        Dim IntGrid As Integer = 0
        If SK_FrmCusparty.Check1.Checked = True Then
            IntGrid = 1
        End If

        ' A checked first row in grid 4 runs the payment detail report with IntGrid in slot 10;
        ' otherwise slot 10 holds yrstdt and the due date report runs. Either way one row is
        ' written into DispRecord, an array reference, so the caller sees it.
        If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1)) = 1 Then
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "OUTSTANDING INTEREST CALCULATION [ MSG PRINTING ]|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = stdt1
            DispRecord(DispStack, 4) = stdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(IntNo)
            DispRecord(DispStack, 8) = stMerge2
            DispRecord(DispStack, 9) = CStr(IntCol)
            DispRecord(DispStack, 10) = CStr(IntGrid)
            '**************************************************************************
            ' CALL THE PRINT FUNCTION
            '**************************************************************************
            RG_PartyPaymentDetail_Interest(myform, constring, stdt1, stdt2, cdt1, cdt2, IntNo, stMerge2, IntCol, IntGrid, LoginOperator)
        Else
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "OUTSTANDING INTEREST CALCULATION [ MSG PRINTING ]|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = stdt1
            DispRecord(DispStack, 4) = stdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(IntNo)
            DispRecord(DispStack, 8) = stMerge2
            DispRecord(DispStack, 9) = CStr(IntCol)
            DispRecord(DispStack, 10) = CStr(yrstdt)
            '**********************************
            'CALL THE PRINT FUNCTION
            NK_interest_DueDate(myform, constring, stdt1, stdt2, cdt1, cdt2, IntNo, stMerge2, IntCol, yrstdt, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            '**********************************
        End If
        ' retval11 is not declared here; it carries the new stack depth and the record array under
        ' keys 1 and 2, which is how the caller gets the incremented DispStack, passed by value.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        dbconn.Close()
        Return retval11
    End Function
End Class
