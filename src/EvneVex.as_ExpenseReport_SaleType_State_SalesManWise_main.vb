' Collects the parameters for a sale-type, state and salesman report in several steps, then runs
' the report and returns a navigation record. It opens a company connection, clears the caller's
' grid and captions, and settles the date range either from the company year and a date dialog or
' from the passed dates. It then builds month labels for the range and shows a selection form
' whose four grids are turned into comma-separated code and name lists. A second form picks one of
' two grouping orders. The results are pushed onto the DispRecord stack before
' as_ExpenseReport_SaleType_State_SalesManWise runs, and retval11 is returned.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
	
	Function as_ExpenseReport_SaleType_State_SalesManWise_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' Any runtime error, such as a failed open or a missing grid row, is skipped and the next
		' statement runs with whatever values are already set.
		On Error Resume Next
		Dim cCnt, I, j As Object
		Dim objPmsErrorLog As New clsPmsErrorLog
        Dim cnCompany As New ADODB.Connection

		'Open Connection
        cnCompany.Open(constring)

        ' Empties the caller's grid so the report can rebuild it from nothing.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)

        myform.Label3.Text = ""
        myform.Text = ""

        Dim Item, oresult As Object
        Dim SqlStr, Cyear, Fields, DTPicker1, DTPicker2 As String
        Dim catch1 As Object
        Dim cMonths As Date
        Dim as_string, cCombo1, cCombo2 As String

        Dim sngcno As Integer
        Dim Rs11, Rs21, Rs22 As New ADODB.Recordset
        Dim sqlstr1 As String
        Dim temp1, temp2 As String
        Dim catch11 As Date
        Dim f1 As Integer
        Dim p1, p2, p3, p4 As String
        Dim scnt, jj As Integer

        Dim cnt, Filter, Filter1, Filter2, Sort, Sort1, Sort2, frmfrom As String
        Dim cnt2 As Integer
        Dim Heading1, Heading2, Width1, Width2, M As String
        Dim Format1, Format2 As String
        Dim Expr1, Expr2, Expr3, Expr4 As String
        Dim SrtField1, SrtField2, SrtField3, SrtField4 As String
        Dim Group1, Group2 As String
        Dim Totals1, Totals2 As String
        Dim kntSale, KntState, KntSalman As String
        Dim cSaleType, cState, CSalesMan, cSalesManCode As String
        Dim rstotal As String
        Dim frmCurrent As Object = myform
        ' cdt1 and cdt2 are class-level, not declared here, and every later date check and format
        ' reads them rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        ' False means the company's year is the default range and the date dialog is always shown;
        ' True shows the dialog only when a passed date is unset.
        If UseReportDateUniv = False Then

            Rs11 = New ADODB.Recordset
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            Rs11.Open(SqlStr, cnCompany, ADODB.CursorTypeEnum.adOpenStatic)

            ' A Date that was never set compares equal to CDate("12:00:00 AM"), so this test
            ' treats an unset start or end as missing and falls back to the company yearfrom and
            ' yearto.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = CDate(Rs11.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(Rs11.Fields("yearto").Value)
                cdt1.AddDays(1)
                catch11 = CDate(Rs11.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs11.Close()
            ' A dialog result of 5 closes the connection and leaves with no return value set, so
            ' the caller gets Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                If cnCompany.State = 1 Then cnCompany.Close()
                Exit Function
            End If

        Else
            ' Same unset-date test as above, but here it only decides whether the dialog is
            ' needed.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    If cnCompany.State = 1 Then cnCompany.Close()
                    Exit Function
                End If
            End If
        End If
        ' These MM/dd/yyyy strings travel to stack slots 5 and 6 and to the report call unchanged.
        DTPicker1 = Format(cdt1, "MM/dd/yyyy")
        DTPicker2 = Format(cdt2, "MM/dd/yyyy")

        '''dates calculations start
        cddt1 = cdt1
        ' The parameters are ByVal, so these assignments affect only local copies, not the
        ' caller's dates.
        cddt2 = cdt2


        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        Rs22.Open("select * from company", cnCompany, ADODB.CursorTypeEnum.adOpenStatic)

        ' InStr turns the date into text using the current culture; if that text has no slash, the
        ' start is reset to the company YEARFROM.
        If InStr(cdt1, "/") = 0 Then cdt1 = Rs22.Fields("YEARFROM").Value
        cMonths = cdt1
        ' Builds one upper-case "MMM yy" label per month step from cdt1. For example, 15 Apr 2023
        ' to 10 Jun 2023 gives "APR 23,MAY 23,JUN 23". From 20 Apr to 10 Jun, the step to 20 Jun
        ' passes the end, giving only "APR 23,MAY 23". After the loop, cMonths holds the first
        ' step past cdt2, and that value is stored in slot 15.
        Do Until cMonths > cdt2
            If as_string = "" Then
                as_string = UCase(Format(cMonths, "MMM yy"))
            Else
                as_string = as_string & "," & UCase(Format(cMonths, "MMM yy"))
            End If

            cMonths = DateAdd("M", 1, cMonths)
        Loop


        Cyear = "1"

        Width1 = "3600"

        M = ""


        ' Lists only sale types that have a PARTYDETAIL row; DISTINCT removes the repeats the
        ' joins produce.
        sqlstr1 = "SELECT DISTINCT SALETYPE.SALETYPE,SALETYPE.SNO FROM (SALETYPE INNER JOIN PARTYDETAIL ON SALETYPE.SNO=PARTYDETAIL.SALETYPE) LEFT JOIN PARTY ON PARTYDETAIL.PCODE=PARTY.PCODE"
        Heading2 = "3600,3600"

        Fields = "SALE TYPE,CODE"

        Format2 = "1,1"
        temp1 = "SELECT STATENAME,STATENO FROM STATE ORDER BY STATENAME"
        Heading1 = "3600,3600"

        p1 = "STATE,CODE"

        Format1 = "1,1"

        ' The 'BLANK' row is generated once per PARTY row, and UNION collapses those copies into a
        ' single entry with code 0 beside the ACCOUNTTYPE 30 parties.
        temp2 = "SELECT 'BLANK' AS PNAME,0 AS PCODE FROM PARTY UNION SELECT PNAME,PCODE FROM PARTY WHERE ACCOUNTTYPE=30 ORDER BY PNAME"
        p3 = "3600,3600"

        p2 = "SALESMAN NAME,CODE"


        p4 = "1,1"

        rstotal = "Select Month Wise / Invoice Type Report"

        ' Shows the first selection form with the month labels and the three lookup queries. Its
        ' grids are read below, with column 1 holding a tick value of 1 and columns 2 and 3
        ' holding the values collected.
        Sk_LoadCusparty(as_string, 1, "", Width1, Cyear, 1, cnCompany, 0, "", "", sqlstr1, 0, Fields, Heading2, Format2, 1, cnCompany, temp1, 0, p1, Heading1, Format1, 1, cnCompany, temp2, 0, p2, p3, p4, 1, cnCompany, "", 0, 0, 0, 0, 0, 0, 0, False, rstotal, "", "", False)

        ' On reject, the connection closes but nothing is pushed, and control reaches the end of
        ' the function, which returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            If cnCompany.State = 1 Then cnCompany.Close()
        Else
            ' A grid with only its header row has no sale types to choose, so there is nothing to
            ' report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                If cnCompany.State = 1 Then cnCompany.Close()
                Exit Function
            End If
            scnt = 0


            '            sale type              
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Keeps column 2 of each ticked row, quoted and comma-joined. For example, ticking
                ' RETAIL and EXPORT gives 'RETAIL','EXPORT'.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 1) = 1 Then
                    If cSaleType = "" Then
                        cSaleType = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                    Else
                        cSaleType = cSaleType & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                    End If
                    scnt = 1
                End If
            Next I
            ' If no row was ticked, every row is taken, so an empty selection means all sale
            ' types.
            If scnt = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If cSaleType = "" Then
                        cSaleType = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                    Else
                        cSaleType = cSaleType & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                    End If
                Next I
            End If
            '            state
            scnt = 0
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                ' State column 3 values are joined without quotes into cState; the next loop joins
                ' column 2 quoted into KntState. Both use the same ticked-or-all rule.
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1) = 1 Then
                    If cState = "" Then
                        cState = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                    Else
                        cState = cState & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                    End If
                    scnt = 1
                End If
            Next I
            If scnt = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If cState = "" Then
                        cState = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                    Else
                        cState = cState & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                    End If
                Next I
            End If

            scnt = 0
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1) = 1 Then
                    If KntState = "" Then
                        KntState = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2) & "'"
                    Else
                        KntState = KntState & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2) & "'"
                    End If
                    scnt = 1
                End If
            Next I
            If scnt = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If KntState = "" Then
                        KntState = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2) & "'"
                    Else
                        KntState = KntState & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2) & "'"
                    End If
                Next I
            End If
            '            SalesMan
            scnt = 0
            ' Salesman column 3 goes unquoted into cSalesManCode, and column 2 goes quoted into
            ' CSalesMan, again with all rows used when none is ticked.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 1) = 1 Then
                    If cSalesManCode = "" Then
                        cSalesManCode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                    Else
                        cSalesManCode = cSalesManCode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                    End If
                    scnt = 1
                End If
            Next I
            If scnt = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If cSalesManCode = "" Then
                        cSalesManCode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                    Else
                        cSalesManCode = cSalesManCode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 3)
                    End If
                Next I
            End If

            scnt = 0
            For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 1) = 1 Then
                    If CSalesMan = "" Then
                        CSalesMan = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2) & "'"
                    Else
                        CSalesMan = CSalesMan & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2) & "'"
                    End If
                    scnt = 1
                End If
            Next I
            If scnt = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If CSalesMan = "" Then
                        CSalesMan = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2) & "'"
                    Else
                        CSalesMan = CSalesMan & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2) & "'"
                    End If
                Next I
            End If

            scnt = 0
            ' The fourth grid follows the same pattern, giving kntSale from column 3 unquoted and
            ' KntSalman from column 2 quoted.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 1) = 1 Then
                    If kntSale = "" Then
                        kntSale = SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 3)
                    Else
                        kntSale = kntSale & "," & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 3)
                    End If
                    scnt = 1
                End If
            Next I
            If scnt = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If kntSale = "" Then
                        kntSale = SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 3)
                    Else
                        kntSale = kntSale & "," & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 3)
                    End If
                Next I

            End If

            scnt = 0
            For I = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 1) = 1 Then
                    If KntSalman = "" Then
                        KntSalman = "'" & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 2) & "'"
                    Else
                        KntSalman = KntSalman & "," & "'" & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 2) & "'"
                    End If
                    scnt = 1
                End If
            Next I
            If scnt = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If KntSalman = "" Then
                        KntSalman = "'" & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 2) & "'"
                    Else
                        KntSalman = KntSalman & "," & "'" & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(I, 2) & "'"
                    End If
                Next I

            End If

            ' Every grid is read before the form is closed, because the second form is loaded into
            ' the same SK_FrmCusparty.
            SK_FrmCusparty.Close()

            Cyear = "1"

            Width1 = "7500"

            M = ""


            ' Offers exactly two grouping orders for the second form; the row ticked decides
            ' sngcno.
            as_string = "|SL|" & "GROUP IN WAY: SALE TYPE > STATE > SALESMAN > MONTH,GROUP IN WAY: SALE TYPE > STATE > MONTH > SALESMAN"


            Sk_LoadCusparty(as_string, 1, "", Width1, Cyear, 2, cnCompany, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                If cnCompany.State = 1 Then cnCompany.Close()
                Exit Function
            End If

            ' Row 1 gives 1 and row 2 gives 2. If both are ticked, 2 wins because it is checked
            ' last; if neither is ticked, sngcno stays 0.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1) Then
                sngcno = 1
            End If

            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Then
                sngcno = 2
            End If


            SK_FrmCusparty.Close()

            frmCurrent = Nothing
            If cnCompany.State = 1 Then cnCompany.Close()
            ' DispStack is ByVal, so the caller sees the new depth only through retval11.
            ' DispRecord is an array, so writes to its slots reach the caller's array.
            DispStack = DispStack + 1
            ' Slot 0 holds the report label with "|PMS|3"; slots 1 to 15 keep the form, connection
            ' string, dates and every selection list, so the same report can be rebuilt later.
            DispRecord(DispStack, 0) = "Sale type wise Report|PMS|" & CStr(3)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = DTPicker1
            DispRecord(DispStack, 6) = DTPicker2
            DispRecord(DispStack, 7) = CStr(sngcno)
            DispRecord(DispStack, 8) = KntSalman
            DispRecord(DispStack, 9) = kntSale
            DispRecord(DispStack, 10) = CSalesMan
            DispRecord(DispStack, 11) = cSalesManCode
            DispRecord(DispStack, 12) = KntState
            DispRecord(DispStack, 13) = cState
            DispRecord(DispStack, 14) = cSaleType
            DispRecord(DispStack, 15) = CStr(cMonths)


            ' Runs the actual report with exactly the values just stored in the stack record.
            as_ExpenseReport_SaleType_State_SalesManWise(myform, constring, cdt1, cdt2, DTPicker1, DTPicker2, sngcno, KntSalman, kntSale, CSalesMan, cSalesManCode, KntState, cState, cSaleType, cMonths, LoginOperator)
            ' The new stack depth and the record array are added to the class-level retval11,
            ' which is the only non-Nothing result this function returns.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            as_ExpenseReport_SaleType_State_SalesManWise_main = retval11
            Exit Function
        End If

    End Function
	
End Class
