' Sets up and runs a month-wise party report. It fixes the reporting period, builds the month list
' and the party and company lookup queries, and hands them to SK_LoadCusparty to fill the
' SK_FrmCusparty selection grids. It then reads the ticked rows of those grids into
' comma-separated party, company and column lists plus a type code, and passes them all to
' SK_MonthlyPartyReportnew. The same arguments are pushed as a new DispRecord row at DispStack,
' and both come back in retval11. The class fields cdt1, cdt2 and h_cdt1 are written here before
' the report call.
Option Strict Off
Option Explicit On

Partial Public Class EvneVex


    Function SK_MonthlyPartyReportnew_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, _
                                           ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String) As Object

        ' With this handler, any failing statement is skipped and execution carries on with
        ' whatever values were already set. This covers the connection, a query, the dialog, or
        ' CDbl on a blank grid cell.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog

        Dim CheckMonthList As String = ""

        Dim myAmount As Double

        Dim cnGlobal As New ADODB.Connection
        cnGlobal.Open(constring)

        ' The caller's output grid is cleared first, so every early exit below leaves it empty.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim retval As Object

        ' The period lives in the class fields cdt1 and cdt2, and everything after this point
        ' reads them rather than the arguments.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim clsmain As New ADODB.Recordset
            Dim sqlstr As Object


            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            clsmain.Open(sqlstr, cnGlobal, ADODB.CursorTypeEnum.adOpenStatic, _
                                          ADODB.LockTypeEnum.adLockUnspecified)

            ' A missing date, or the default midnight-only Date, on either end makes the period
            ' fall back to the company's yearfrom to yearto range. h_cdt1 keeps that year start
            ' and is passed on to the report.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = clsmain.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = clsmain.Fields("yearto").Value
                cdt1.AddDays(1)

                h_cdt1 = clsmain.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            clsmain.Close()

            ' The date dialog is always shown on this branch. A return value of 5 closes the
            ' connection and leaves the function without a result.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnGlobal.Close()
                Exit Function
            End If
        Else
            ' With universal report dates, the dialog only appears when the supplied dates are
            ' unusable.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnGlobal.Close()
                    Exit Function
                End If
            End If
        End If

        Dim sdt1, sdt2, scdt1, scdt2 As Object

        ' The MM/dd/yyyy strings go inside the #...# date literals of the SQL below, while the
        ' dd/MM/yyyy strings drive the month loop and are passed to the report.
        sdt1 = Format(cdt1, "MM/dd/yyyy")
        sdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        scdt1 = Format(cdt1, "dd/MM/yyyy")
        scdt2 = Format(cdt2, "dd/MM/yyyy")

        Dim AmountVal1, AmountVal2 As Object


        Dim myMonthList As Object

        Dim myPartyFieldName As Object
        Dim myPartyFieldSize As Object
        Dim myPartyFieldOrder As Object

        Dim myPartyType As Object

        Dim myPartyTypeList As Object
        Dim myPartyTypeName As Object
        Dim myPartyTypeDefault As Object
        Dim mysort As Object


        'month restriction

        AmountVal1 = "2000"
        AmountVal2 = "1"

        myMonthList = "Select Month"

        ' Gives one "MMM yy" entry per month from start to end, so a three-month period gives
        ' three comma-separated names. The loop moves scdt1 forward, so it is set back to the
        ' period start afterwards.
        Do While CDate(scdt1) <= CDate(scdt2)

            If CheckMonthList = "" Then
                CheckMonthList = Format(CDate(scdt1), "MMM yy")
            Else
                CheckMonthList = CheckMonthList & "," & Format(scdt1, "MMM yy")
            End If

            scdt1 = DateAdd("M", 1, CDate(scdt1))

        Loop
        scdt1 = Format(cdt1, "dd/MM/yyyy")

        Dim mysortstring As Object

        ' The party list holds accounttype 1 parties with at least one sale or transfer-out
        ' invoice dated inside the period. Its pname and pcode columns match myPartyFieldName and
        ' myPartyFieldSize.
        mysortstring = "SELECT DISTINCT (party.pname) as pname, party.pcode as pcode FROM (party LEFT JOIN sale ON sale.pcode=party.pcode) LEFT JOIN transferout ON transferout.pcode=party.pcode WHERE party.accounttype=1 and (sale.invdate between(# " & sdt1 & " # ) and (# " & sdt2 & " # )or Transferout.invdate between(# " & sdt1 & " # ) and (# " & sdt2 & " # ) ) order by party.pname"

        myPartyFieldName = "Party Name , pcode"
        myPartyFieldSize = "3500,1000"
        myPartyFieldOrder = "1,1"

        ' These are the two transaction types offered for selection. Their ticks come back in
        ' MSHFlexGrid3 and are read below as retval.
        myPartyType = "|SL|Sale,Transferout"


        myPartyTypeName = "Seelct Type"
        myPartyTypeDefault = "1"
        myPartyTypeList = "2000"

        Dim myCompanyFieldName As Object
        Dim myCompanyFieldSize As Object
        Dim myCompanyFieldOrder As Object


        ' The company list holds accounttype 2 parties whose products, linked by product.company =
        ' party.pcode, appear on a sale or transfer-out detail line inside the period.
        mysort = "SELECT DISTINCT (party.pname) AS pname, party.pcode FROM ((((party LEFT JOIN product ON product.company =party.pcode) LEFT JOIN saledetail ON saledetail.pno1=product.pno1) LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN transferoutdetail ON product.pno1=transferoutdetail.pno1) LEFT JOIN transferout ON transferout.invno=transferoutdetail.invno where (transferout.invdate between(# " & sdt1 & " # ) and (# " & sdt2 & " #  )or sale.invdate between(# " & sdt1 & " # ) and (# " & sdt2 & " #  )) and party.accounttype=2 order by party.pname"


        myCompanyFieldName = "Company Name , pcode"
        myCompanyFieldSize = "3500,1000"
        myCompanyFieldOrder = "1,1"


        ' SK_LoadCusparty fills the selection form from the month list, the queries and the type
        ' list. Everything below reads the grids and checkboxes it leaves on SK_FrmCusparty.
        Call SK_LoadCusparty(CheckMonthList, 1, myMonthList, AmountVal1,
                             AmountVal2, 1, cnGlobal, 0, "",
                              "Including Free Quantity", mysortstring, 0, myPartyFieldName, myPartyFieldSize, myPartyFieldOrder,
                               1, cnGlobal, myPartyType, 1, myPartyTypeName, myPartyTypeList, myPartyTypeDefault,
                                1, cnGlobal, mysort, 0, myCompanyFieldName, myCompanyFieldSize, myCompanyFieldOrder,
                                1, cnGlobal, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        Dim mm As Object
        Dim partystring As Object
        Dim companystring As Object
        Dim www As Object
        Dim trw As Object
        Dim manipulatestring As Object
        Dim queryli As Object
        Dim lastRow As Object
        Dim extraText1, extraText2, extraValue As Object

        ' A ticked reject box ends the function with nothing returned and no report run.
        If CBool(SK_FrmCusparty.cbCheckReject.Checked) = True Then

            cnGlobal.Close()
            Exit Function

        End If

        ' A grid with one row holds only its header, so there is nothing to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cnGlobal.Close()
            Exit Function
        End If

        'field selection
        If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1)) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                retval = 3
            Else
                retval = 1
            End If
        Else
            If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1)) = 1 Then
                retval = 2
            Else
                retval = 3
            End If
        End If
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cnGlobal.Close()
            Exit Function
        End If

        ' A row counts as chosen when column 1 holds 1. Its column 3 code is appended without
        ' quotes, so ticks on two rows give a value such as P01,P07.
        For mm = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 1)) = 1 Then

                If partystring = "" Then
                    partystring = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 3)
                Else
                    partystring = partystring & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 3)
                End If
                www = www + 1
                trw = trw + 1
            End If
        Next

        ' When nothing is ticked, every row is taken, so an empty selection reports all parties.
        If trw = 0 Then
            For mm = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If partystring = "" Then
                    partystring = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 3)
                Else
                    partystring = partystring & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 3)
                End If
                www = www + 1
            Next
        End If

        trw = 0

        If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
            cnGlobal.Close()
            Exit Function
        End If

        ' Company codes from column 2 are each wrapped in single quotes, giving 'C1','C4', unlike
        ' the unquoted party list.
        For mm = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mm, 1)) = 1 Then
                If companystring = "" Then
                    companystring = "'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mm, 2) & "'"
                Else
                    companystring = companystring & ",'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mm, 2) & "'"
                End If
                www = www + 1
                trw = trw + 1
            End If
        Next
        If trw = 0 Then
            For mm = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If companystring = "" Then
                    companystring = "'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mm, 2) & "'"
                Else
                    companystring = companystring & ",'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(mm, 2) & "'"
                End If
                www = www + 1
            Next
        End If
        trw = 0

        'Amount Column

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cnGlobal.Close()
            Exit Function
        End If

        Dim i As Integer = 0
        ' Here queryli and i both count the chosen rows. If none is chosen, the fallback adds
        ' every row, so i becomes the data row count while queryli stays 0.
        For mm = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 1)) = 1 Then
                If manipulatestring = "" Then
                    manipulatestring = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 2)
                Else
                    manipulatestring = manipulatestring & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 2)
                End If
                queryli = queryli + 1
                www = www + 1
                i += 1
                trw = trw + 1
            End If

        Next
        If trw = 0 Then


            If queryli = 0 Then
                lastRow = SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            Else
                lastRow = queryli - 1
            End If
            For mm = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If manipulatestring = "" Then
                    manipulatestring = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 2)
                Else
                    manipulatestring = manipulatestring & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 2)
                End If
                i += 1
            Next
        End If


        ' This catches lists left empty by blank cells even after the select-all fallbacks.
        If companystring = "" Or partystring = "" Or manipulatestring = "" Then
            cnGlobal.Close()
            Exit Function
        End If

        ' myAmount is only set when no column was ticked. With a header plus four rows and no
        ' ticks, i is 4 and myAmount is 5; with two ticked, i is 2 and myAmount stays 0.
        If queryli = 0 Then

            myAmount = SK_FrmCusparty.MSHFlexGrid1.Rows

        End If

        Dim useprefix As Object

        ' Check1 becomes 1 or 0 for the useprefix argument of the report.
        If SK_FrmCusparty.Check1.Checked = True Then
            useprefix = 1
        Else
            useprefix = 0
        End If


        ' A new display record is pushed. Slot 0 holds the title tag ending in |PMS|5, and slots 1
        ' to 16 hold the report call's arguments in the same order they are passed below.
        DispStack = DispStack + 1

        DispRecord(DispStack, 0) = "Company/Product Wise Debit Register" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(sdt1)
        DispRecord(DispStack, 4) = CStr(sdt2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(i)
        DispRecord(DispStack, 8) = CStr(partystring)
        DispRecord(DispStack, 9) = CStr(companystring)
        DispRecord(DispStack, 10) = CStr(scdt1)
        DispRecord(DispStack, 11) = CStr(scdt2)
        DispRecord(DispStack, 12) = CStr(myAmount)
        DispRecord(DispStack, 13) = CStr(manipulatestring)
        DispRecord(DispStack, 14) = CStr(retval)
        DispRecord(DispStack, 15) = CStr(h_cdt1)
        DispRecord(DispStack, 16) = CStr(useprefix)

        Call SK_MonthlyPartyReportnew(myform, constring, sdt1, sdt2, cdt1, cdt2, i, partystring, companystring, scdt1, scdt2, myAmount, manipulatestring, retval, h_cdt1, useprefix, LoginOperator, extraText1, extraText2, extraValue)

        ' State 1 is the open state, so the connection is closed only if it is still open after
        ' the report call.
        If cnGlobal.State = 1 Then
            cnGlobal.Close()
        End If

        ' DispStack is passed ByVal, so the caller gets the incremented stack position only
        ' through this returned collection, together with DispRecord.
        retval11.Clear()

        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11


    End Function

End Class
