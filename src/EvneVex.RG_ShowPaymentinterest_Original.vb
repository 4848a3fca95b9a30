' Computes interest on an invoice amount, writes a payment-by-payment schedule into the caller's
' MSHFlexGrid1, and returns the totals as a "::"-joined string. Matching adjustvalue rows become
' queries on the money, journal or credit tables. Their dated amounts are then walked in order,
' charging interest on the outstanding principal between successive dates and then from the last
' date to cdt2. With no adjustvalue rows, one interest figure from duedate to cdt2 goes into the
' grid's last existing row. Either way a bold, italic summary row is appended.
Partial Public Class EvneVex

#Region "Refund"
    Public Function RG_ShowPaymentinterest_Original(ByVal myform As Object, ByVal invno As String, ByVal cdt2 As Date, ByVal duedate As Date, ByVal P_Amt As Double, ByVal in_rate As Double, ByVal INTEREST_TYPE As Integer, ByVal constring As String, ByVal tp As Integer) As String
        ' Failing statements are skipped and execution continues, so a bad field or query leaves
        ' earlier values in place instead of raising an error.
        On Error Resume Next
        Dim i As Integer
        Dim I_P As Integer, I_gird As Integer, K_grd As Integer
        Dim ST_Date As Date
        Dim psta As String, Pstr As String
        Dim r As Integer
        Dim total_amt As Double
        Dim r1 As ADODB.Recordset
        Dim acn As String
        Dim crno As String
        ' Opened once here and closed only at the end, so every query below shares this
        ' connection.
        Dim CN As New ADODB.Connection
        CN.Open(constring)
        Dim Cst1 As Double
        Dim intamt As Double
        Dim sum_mat As Double
        Dim GT_intamt As Double
        Dim intr As Integer
        Dim t_GT_intamt As Double
        Dim t_in_rate As Double
        Dim t_days As Integer
        Dim serial As Integer
        Dim p_invdate As Date
        Dim flg As Integer
        Dim amt As Double
        Dim grd_count As Double
        Dim check_in As Integer
        Dim OO_AMT As Double
        Dim total As Double
        ' ST_Date keeps the original due date for column 8, while duedate is moved forward to each
        ' payment date inside the loop.
        If Not IsDBNull(duedate) Then
            ST_Date = duedate
        End If
        ' OO_AMT keeps the starting principal so the method can later tell whether any payment
        ' changed P_Amt.
        OO_AMT = P_Amt
        '========================================================================================================
        Dim arv_mno As String
        Dim kk As Integer

        Dim r2 As ADODB.Recordset
        Dim original_date As String
        Dim tdate As String
        r2 = New ADODB.Recordset
        r1 = New ADODB.Recordset
        If Not IsDBNull(duedate) Then
            original_date = Format(duedate, "MM/dd/yyyy")
        End If
        ' Single quotes in invno are doubled so the value stays inside its SQL literal.
        psta = "SELECT adjustvalue.* FROM adjustvalue WHERE ucase(totype) in ('Distribution','transferout','Opening','Journal') and tono ='" & Replace(invno, "'", "''") & "' and type=" & tp & ""
        r1.Open(psta, CN, ADODB.CursorTypeEnum.adOpenStatic)
        Dim xamt As Double, bfamt As Double, x_days As Double
        If r1.RecordCount > 0 Then
            r1.MoveFirst()
            psta = ""
            Do While Not r1.EOF

                arv_mno = r1.Fields("fromno").Value
                amt = r1.Fields("amount").Value
                ' Each adjustvalue row becomes one SELECT giving the adjusted amount, the source
                ' date as mdate and a prefixed number as mno, so all sources share one column
                ' shape for the union.
                If r1.Fields("type").Value = 15 Then
                    ' Opening rows are taken at any date; other money rows and the journal and
                    ' credit rows only on or after the due date.
                    If r1.Fields("totype").Value = "Opening" Then
                        Pstr = "select " & amt & " as amount ,[money].mdate as mdate, 'MRT-' + [money].mno as mno  from [money] where money.mno='" & Replace(arv_mno, "'", "''") & "' "
                    Else
                        Pstr = "select " & amt & " as amount ,[money].mdate as mdate, 'MRT-' + [money].mno as mno  from [money] where money.mno='" & Replace(arv_mno, "'", "''") & "' and mdate >= #" & original_date & "#"
                    End If
                ElseIf r1.Fields("type").Value = 20 Then
                    Pstr = "select " & amt & " as amount,journal.mdate as mdate, 'JRL-' + journal.mno as mno from journal where journal.mno ='" & Replace(arv_mno, "'", "''") & "'and mdate >= #" & original_date & "#"
                ElseIf r1.Fields("type").Value = 3 Then
                    Pstr = "select " & amt & " as amount,credit.creditdate as mdate, 'CDT-' + credit.creditno as mno from credit where credit.creditno ='" & Replace(arv_mno, "'", "''") & "'and creditdate >= #" & original_date & "#"
                End If
                ' The first SELECT starts the query and later ones are joined with union all,
                ' which keeps identical rows.
                If psta = "" Then
                    psta = Pstr
                Else
                    psta = psta & " union all " & Pstr
                End If
                r1.MoveNext()
            Loop
            ' Ordering by mdate makes the loop walk payments by date, which the interest periods
            ' depend on.
            r2.Open(psta & " order by mdate ", CN, ADODB.CursorTypeEnum.adOpenStatic)
            flg = r2.RecordCount

            total_amt = 0
            If r2.RecordCount > 0 Then

                Do While Not r2.EOF
                    I_gird = 4
                    ' Each payment appends a row at K_grd; columns 4 to 10 hold amount, balance,
                    ' number, date, days, rate and interest.
                    K_grd = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = K_grd + 1
                    myform.MSHFlexGrid1.set_TextMatrix(K_grd, I_gird, Format((r2.Fields("amount").Value), "##########0.00"))
                    I_gird = I_gird + 1
                    ' Running balance is the row above's column 5 minus this amount, e.g. 5000 -
                    ' 1200 = 3800.
                    myform.MSHFlexGrid1.set_TextMatrix(K_grd, I_gird, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(K_grd - 1, I_gird)) - r2.Fields("amount").Value, "##########0.00"))
                    I_gird = I_gird + 1
                    myform.MSHFlexGrid1.set_TextMatrix(K_grd, I_gird, r2.Fields("mno").Value)
                    I_gird = I_gird + 1
                    myform.MSHFlexGrid1.set_TextMatrix(K_grd, I_gird, r2.Fields("mdate").Value)
                    I_gird = I_gird + 1
                    ' Column 8 counts days from the original due date, not from the previous
                    ' payment.
                    If ST_Date <> CDate("12:00:00 AM") And Not IsDBNull(duedate) Then
                        myform.MSHFlexGrid1.set_TextMatrix(K_grd, I_gird, DateDiff("d", ST_Date, r2.Fields("mdate").Value))
                        I_gird = I_gird + 1
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(K_grd, I_gird, 0)
                        I_gird = I_gird + 1
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(K_grd, I_gird, in_rate & "%")
                    I_gird = I_gird + 1
                    ' The zero Date, which an unset Date holds, is treated as no due date and
                    ' gives zero days.
                    If duedate = CDate("12:00:00 AM") Then
                        I_P = 0
                    Else
                        I_P = DateDiff("d", duedate, r2.Fields("mdate").Value)
                    End If


                    ' Simple interest for the days since the previous date, e.g. 10000 at 12% for
                    ' 30 days is 10000 * 12 * (30/365) / 100 = 98.63.
                    intamt = (P_Amt * in_rate * (I_P / 365)) / 100


                    ' With INTEREST_TYPE 1 interest is only accumulated; otherwise it is added to
                    ' the principal first, so later periods charge interest on it.
                    If INTEREST_TYPE = 1 Then
                        P_Amt = (P_Amt) - (r2.Fields("amount").Value)
                    Else
                        P_Amt = (P_Amt + intamt) - r2.Fields("amount").Value
                    End If


                    GT_intamt = GT_intamt + intamt
                    myform.MSHFlexGrid1.set_TextMatrix(K_grd, I_gird, Format((intamt), "######0.00"))
                    I_gird = I_gird + 1
                    total_amt = total_amt + r2.Fields("amount").Value

                    If ST_Date <> CDate("12:00:00 AM") And Not IsDBNull(duedate) Then
                        x_days = x_days + DateDiff("d", duedate, r2.Fields("mdate").Value)
                    Else
                        x_days = x_days + 0
                    End If
                    ' The next period starts at this payment's date, which is also where the final
                    ' period to cdt2 starts.
                    duedate = r2.Fields("mdate").Value
                    r2.MoveNext()
                Loop
                ' When the principal changed and there was more than one payment, one extra day's
                ' interest is added; 0.0027397... is 1/365.
                If OO_AMT = P_Amt Then

                Else
                    If flg = 1 Then
                    Else
                        intamt = (P_Amt * in_rate * 0.0027397260273972603) / 100
                        GT_intamt = GT_intamt + intamt

                    End If
                End If

                ' Final period from the last payment date to cdt2; P_Amt grows here only for the
                ' non-simple type.
                I_P = DateDiff("d", duedate, cdt2)
                x_days = x_days + I_P
                intamt = (P_Amt * in_rate * (I_P / 365)) / 100
                If INTEREST_TYPE = 1 Then
                    P_Amt = (P_Amt)
                Else
                    P_Amt = (P_Amt + intamt)
                End If
                GT_intamt = GT_intamt + intamt


            End If
            r2.Close()
            ' The displayed and returned interest is the accumulated total, zero if the union
            ' query returned no rows.
            intamt = GT_intamt
        Else
            ' Without adjustments, interest runs over the whole span from the due date to cdt2 on
            ' the unchanged principal.
            If duedate <> CDate("12:00:00 AM") Then
                I_P = DateDiff("d", duedate, cdt2)
            Else
                I_P = 0
            End If

            If INTEREST_TYPE = 1 Then ' simple interest
                intamt = intamt + ((P_Amt * in_rate * (I_P / 365)) / 100)
            Else
                ' Annual compounding over a fractional year, e.g. 10000 at 12% for 30 days gives
                ' 10000 * (1.12^(30/365) - 1), about 93.58.
                intamt = intamt + (P_Amt * ((1 + (in_rate / 100)) ^ ((I_P / 365)) - 1))
            End If
            ' No row is added here; the figures go into the grid's existing last row.
            K_grd = myform.MSHFlexGrid1.Rows - 1

            myform.MSHFlexGrid1.set_TextMatrix(K_grd, 4, "0.00")
            myform.MSHFlexGrid1.set_TextMatrix(K_grd, 5, Format(OO_AMT, "#######0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(K_grd, 8, I_P)
            myform.MSHFlexGrid1.set_TextMatrix(K_grd, 9, in_rate & "%")
            myform.MSHFlexGrid1.set_TextMatrix(K_grd, 10, Format(intamt, "#######0.00"))
        End If


        '===============================================================================
        K_grd = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = K_grd + 1

        ' Col and Row select the cell that CellFontBold and CellFontItalic then style.
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = K_grd
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        myform.MSHFlexGrid1.set_TextMatrix(K_grd, 2, "Intrest Amt On " & Format(cdt2, "dd/MM/yy"))
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Row = K_grd
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        myform.MSHFlexGrid1.set_TextMatrix(K_grd, 4, Format(total_amt, "########0.00"))

        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.Row = K_grd
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        ' The summary balance is copied from the row above.
        myform.MSHFlexGrid1.set_TextMatrix(K_grd, 5, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(K_grd - 1, 5)), "########0.00"))

        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.Row = K_grd
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        ' x_days sums the days of each period including the last one to cdt2; in the no-adjustment
        ' branch it stays zero.
        myform.MSHFlexGrid1.set_TextMatrix(K_grd, 8, x_days)


        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.Row = K_grd
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        myform.MSHFlexGrid1.set_TextMatrix(K_grd, 10, Format(intamt, "#######0.00"))

        ' State 1 is ADO's open state, so only an opened connection is closed.
        If CN.State = 1 Then
            CN.Close()
        End If
        ' Result has the form total paid::final balance::total interest, with the balance read
        ' back from the summary row.
        Return total_amt & "::" & Val(myform.MSHFlexGrid1.get_TextMatrix(K_grd, 5)) & "::" & intamt
    End Function

#End Region
End Class
