' Works out the interest due on an invoice amount from its due date up to cdt2 and returns the
' total and the interest as one string joined by "::". If adjustment rows point at this invoice,
' it merges the matching money, journal and credit records dated on or after the due date into one
' query. It then walks those records in date order, accruing interest for each period and reducing
' the principal by each amount. Otherwise it applies simple or compound interest once over the
' whole span. The connection is opened from constring and closed before returning.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
    Function nk_ReturnInterenst(ByVal invno As String, ByVal cdt2 As Date, ByVal duedate As Date, ByVal P_Amt As Double, ByVal in_rate As Double, ByVal INTEREST_TYPE As Object, ByVal R_amt As Object, ByVal constring As String) As Object
        ' Errors are ignored here and each failing statement is skipped, so later steps run on
        ' whatever values were already set.
        On Error Resume Next
        Dim objPmsErrorLog As New clsPmsErrorLog
        Dim dbPayment As New ADODB.Connection
        Dim traveduedate As String
        Dim dInt_Amt As Double
        Dim lPrinAmt As Double
        Dim balTravelDue As Integer
        Dim temp_pp_amt As Double
        Dim cInvNo As String
        Dim MTN_Itots_Mno As String
        If constring <> "" Then
            dbPayment.Open(constring)
        End If

        Dim tempAmt As Double
        tempAmt = P_Amt
        Dim dInt_Amt_Add As Double
        Dim pDradjust As ADODB.Recordset
        pDradjust = New ADODB.Recordset
        Dim pDradjust1 As ADODB.Recordset
        pDradjust1 = New ADODB.Recordset
        Dim Dradjust As String
        ' The MM/dd/yyyy form feeds the #...# date literals in the queries built below.
        traveduedate = Format(duedate, "MM/dd/yyyy")
        ' Finds adjustments whose tono is this invoice and whose totype is Distribution or
        ' transferout, with single quotes in the invoice number doubled.
        Dradjust = "SELECT adjustvalue.* FROM adjustvalue WHERE ucase(totype) in ('Distribution','transferout') and tono ='" & Replace(invno, "'", "''") & "'"
        pDradjust = Nothing
        pDradjust = New ADODB.Recordset
        pDradjust.Open(Dradjust, dbPayment, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If pDradjust.State = 1 AndAlso pDradjust.RecordCount > 0 Then

            pDradjust.MoveFirst()
            Dradjust = ""
            Do While pDradjust.EOF = False
                MTN_Itots_Mno = ""
                cInvNo = pDradjust.Fields("fromno").Value
                lPrinAmt = pDradjust.Fields("amount").Value
                ' Type 15 reads money, 20 reads journal and 3 reads credit, and any other type
                ' adds no subquery. Each subquery returns the adjustment amount as a constant,
                ' paired with the source record's date.
                If pDradjust.Fields("type").Value = 15 Then
                    MTN_Itots_Mno = "select " & lPrinAmt & " as amount ,[money].mdate as mdate  from [money] where money.mno='" & Replace(cInvNo, "'", "''") & "' and mdate >= #" & traveduedate & "#"
                Else
                    If pDradjust.Fields("type").Value = 20 Then
                        MTN_Itots_Mno = "select " & lPrinAmt & " as amount,journal.mdate as mdate from journal where journal.mno ='" & Replace(cInvNo, "'", "''") & "'and mdate >= #" & traveduedate & "#"
                    Else
                        If pDradjust.Fields("type").Value = 3 Then
                            MTN_Itots_Mno = "select " & lPrinAmt & " as amount,credit.creditdate as mdate from credit where credit.creditno ='" & Replace(cInvNo, "'", "''") & "'and creditdate >= #" & traveduedate & "#"
                        End If
                    End If
                End If
                ' Non-empty subqueries are chained with union all, so one ordered query covers
                ' every source.
                If MTN_Itots_Mno = "" Then
                ElseIf Dradjust = "" Then
                    Dradjust = MTN_Itots_Mno
                Else
                    Dradjust = Dradjust & " union all " & MTN_Itots_Mno
                End If
                pDradjust.MoveNext()
            Loop
            pDradjust1 = Nothing
            pDradjust1 = New ADODB.Recordset
            pDradjust1.Open(Dradjust & " order by mdate ", dbPayment, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Dim icount As Integer
            icount = pDradjust1.RecordCount
            If pDradjust1.State = 1 AndAlso pDradjust1.RecordCount > 0 Then
                Do While Not pDradjust1.EOF
                    ' Days since the previous date give simple interest on the current principal,
                    ' e.g. 1000 at 12 for 30 days is 1000*12*(30/365)/100 = 9.86.
                    balTravelDue = DateDiff("d", duedate, pDradjust1.Fields("mdate").Value)
                    dInt_Amt = ((P_Amt * in_rate * (balTravelDue / 365)) / 100)
                    ' Type 1 only subtracts the amount from the principal, while other types first
                    ' add the period's interest into the principal.
                    If INTEREST_TYPE = 1 Then
                        P_Amt = P_Amt - pDradjust1.Fields("amount").Value
                    Else
                        P_Amt = P_Amt + dInt_Amt - pDradjust1.Fields("amount").Value
                    End If
                    dInt_Amt_Add = dInt_Amt_Add + dInt_Amt

                    ' The next period starts at this record's date.
                    duedate = pDradjust1.Fields("mdate").Value
                    pDradjust1.MoveNext()
                Loop
            End If

            ' The final period runs from the last record's date, or from the original due date if
            ' no record matched, to cdt2.
            balTravelDue = DateDiff("d", duedate, cdt2)
            dInt_Amt = ((P_Amt * in_rate * (balTravelDue / 365)) / 100)
            If INTEREST_TYPE = 1 Then
                temp_pp_amt = P_Amt
                P_Amt = P_Amt
            Else
                ' For non-1 types P_Amt already holds the earlier interest, so that interest is
                ' taken off here and added back once through the total at the end.
                temp_pp_amt = P_Amt - dInt_Amt_Add
                P_Amt = P_Amt + dInt_Amt
            End If

            dInt_Amt_Add = dInt_Amt_Add + dInt_Amt
            If IsNothing(pDradjust1) = False Then
                If pDradjust1.State = 1 Then
                    pDradjust1.Close()
                End If
                pDradjust1 = Nothing
            End If
            dInt_Amt = dInt_Amt_Add
            ' The total is all accrued interest plus the remaining principal part.
            R_amt = dInt_Amt + temp_pp_amt
        Else
            balTravelDue = DateDiff("d", duedate, cdt2)
            If INTEREST_TYPE = 1 Then
                dInt_Amt = dInt_Amt + ((P_Amt * in_rate * (balTravelDue / 365)) / 100)
            Else
                ' Compound interest over fractional years, e.g. 1000 at 12 for 365 days gives
                ' 1000*(1.12^1-1) = 120.
                dInt_Amt = dInt_Amt + (P_Amt * (((1 + (in_rate / 100)) ^ (balTravelDue / 365)) - 1))
            End If
            R_amt = dInt_Amt + P_Amt
        End If

        If dbPayment.State = ADODB.ObjectStateEnum.adStateOpen Then
            dbPayment.Close()
        End If

        ' Only the interest part is formatted to two decimals, and the total is appended as it
        ' stands.
        nk_ReturnInterenst = R_amt & "::" & Format(dInt_Amt, "#######0.00")
    End Function
End Class
