' Builds a product-wise replace in/out report for parties the operator picks. It settles the
' report period, lists the parties with replacein credits or replaceout invoices in that period,
' and collects the chosen party codes. It then records the report arguments in DispRecord at the
' next DispStack slot. Finally it calls ProdwiseRInROutegisterPustakP and returns the new stack
' depth and the array through retval11.
Imports ADODB
Partial Public Class EvneVex
    Public Function ProdwiseRInROutegisterPustakP_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' Any runtime error is skipped and execution goes on with the next statement, so a failed
        ' query or form access leaves values at their defaults instead of stopping the method.
        On Error Resume Next


        Dim k As New clsPmsErrorLog

        Dim conn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim qry As String


        conn = New ADODB.Connection
        conn.Open(constring)

        '--- initializes the flex grid

        myform.mshflexgrid1.rows = 0 '' set to 0 rather than 1, as a row was being blanked on calling this procedure.
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""

        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim strUnivCreditDate1 As String
        Dim strUnivCreditDate2 As String
        Dim CustPCodeSelect As String

        Dim Caption As String
        Dim Headers As String
        Dim ColWidths As String
        Dim cnt1 As Integer
        Dim scnt As Integer
        Dim CustPCodeSelectColl As String

        Dim partyyear As Date
        Dim ctr As Integer

        ' When UseReportDateUniv is False, the company year bounds become the default period if
        ' either date is unset, and the date dialog is always shown. Otherwise the dialog is shown
        ' only when a date is unset.
        If UseReportDateUniv = False Then

            'final dates are choosen through dialog
            '------ Gets the date period from Company

            rs = New ADODB.Recordset
            qry = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(qry, conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            ' A date equal to the bare midnight value is treated as unset, so a Date parameter
            ' left at its default falls back to the company year.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                cdt1 = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value)
                cdt1.AddDays(1)

                partyyear = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs.Close()


            ' A dialog result of 5 cancels the report: the connection is closed and the function
            ' returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If

        Else
            '--- if the report date period is passed as same as date period
            '--- of the University

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If

        End If

        '--- prepares date variables to be passed to the final report sub


        strUnivCreditDate1 = Format(cdt1, "MM/dd/yyyy")
        ' The dates are written month first because they sit between # delimiters in the SQL
        ' below, so day 5 of March becomes 03/05 followed by the year.
        strUnivCreditDate2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' The union gathers parties of account type 1 or 2 found in replacein by CREDITDATE or in
        ' replaceout by INVDATE within the period. UNION drops duplicate rows, so a party in both
        ' tables is listed once, sorted by name.
        CustPCodeSelect = "SELECT  party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN replacein ON replacein.pcode=party.pcode WHERE party.accounttype IN(1,2)AND replacein.CREDITDATE between # " & strUnivCreditDate1 & "# and # " & strUnivCreditDate2 & "# union SELECT  party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN replaceout ON replaceout.pcode=party.pcode WHERE party.accounttype IN(1,2)AND replaceout.INVDATE between # " & strUnivCreditDate1 & "# and # " & strUnivCreditDate2 & "#  ORDER BY PNAME"

        Caption = "PARTY NAME, PCODE"
        Headers = "3500,1500"
        ColWidths = "1,1"
        Dim Tit As String
        Tit = "Select Party Wise Report"
        Call Sk_LoadCusparty(CustPCodeSelect, 0, Caption, Headers, ColWidths, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Tit, "", "", False)


        ' The picker's result is read from SK_FrmCusparty after Sk_LoadCusparty returns, so the
        ' form must not be closed before its check box and grid are read.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            conn.Close()
        Else

            cnt1 = 0
            ' Data rows start at 1, so a single row means no party had activity in the period and
            ' the function returns without a report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                conn.Close()
                Exit Function
            End If
            ' Column 1 holds the tick flag and column 3 the party code. Ticked codes are joined
            ' with commas, so codes 12 and 40 give "12,40".
            For ctr = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ctr, 1) = 1 Then
                    If CustPCodeSelectColl = "" Then

                        CustPCodeSelectColl = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ctr, 3)
                    Else

                        CustPCodeSelectColl = CustPCodeSelectColl & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ctr, 3)
                    End If

                    scnt = scnt + 1
                    cnt1 = cnt1 + 1
                End If
            Next
            ' If nothing was ticked, every listed party is included, so an empty selection means
            ' all parties.
            If cnt1 = 0 Then
                For ctr = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If CustPCodeSelectColl = "" Then

                        CustPCodeSelectColl = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ctr, 3)
                    Else

                        CustPCodeSelectColl = CustPCodeSelectColl & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ctr, 3)
                    End If

                    scnt = scnt + 1

                Next
            End If

            SK_FrmCusparty.Close()

            conn.Close()

            If CustPCodeSelectColl = "" Then

                Exit Function
            End If


            ' DispStack is passed ByVal, so this increment is local and reaches the caller only
            ' through retval11. DispRecord is an array reference, so the writes below land in the
            ' caller's array.
            DispStack = DispStack + 1
            ' Slot 0 holds a pipe-separated label ending in 5. Slots 1 to 7 keep the form,
            ' connection string, both date forms and the party code list.
            DispRecord(DispStack, 0) = "Replace In Product Wise Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = strUnivCreditDate1
            DispRecord(DispStack, 4) = strUnivCreditDate2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CustPCodeSelectColl


            ProdwiseRInROutegisterPustakP(myform, constring, strUnivCreditDate1, strUnivCreditDate2, cdt1, cdt2, CustPCodeSelectColl, LoginOperator, RptMenuPath, RptLegend, LetterFormat)


            ' The new stack depth goes under key "1" and the array under key "2".
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If

    End Function

End Class
