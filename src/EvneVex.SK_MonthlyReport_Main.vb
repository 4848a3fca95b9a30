' Builds a monthly sale/purchase report through two selection dialogs, then runs it and records
' how it was run. The function settles the date range, either from the company year or from a date
' dialog. It lists each month in that range for the user to pick, along with one invoice type. A
' second dialog chooses among QTY, FREE and RPL. The choices become quoted lists and arrays that
' go to SK_MonthlyReport and into a new DispRecord row, and DispStack and DispRecord come back
' through retval11.
Partial Public Class EvneVex

    Function SK_MonthlyReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                          ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any runtime error moves on to the next statement, so a failed query or grid call does
        ' not stop the function partway.
        On Error Resume Next
        Dim clsObj As New clsPmsErrorLog

        Dim Conn As New ADODB.Connection
        Dim sSQL As String

        Conn.Open(constring)
        ' Empties the target form's grid and captions before the report fills them again.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""
        myform.text = ""
        '*********************************************************
        Dim varReport(), varSNVal(), varPNVal() As Object 'Main Array (All filter converted into array)
        Dim MODULENAME, PRODCODENAME, RecQTY As String
        Dim Asondate As Date
        Dim StrF As String

        Dim Lgrid As Integer


        '*************Static Data fetch**********
        Dim TMPSTR As String = ""

        ' cdt1 and cdt2 are shared date fields; the date dialog is called without them, and the
        ' code after it reads them.
        cdt1 = cddt1
        cdt2 = cddt2


        If UseReportDateUniv = False Then
            Dim rs1 As New ADODB.Recordset

            sSQL = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(sSQL, Conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that is invalid or equals the bare midnight value counts as unset. In that
            ' case the company's yearfrom and yearto are used.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                Asondate = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' A dialog result of 5 ends the function, with the connection closed and no report
            ' produced.
            If (Sk_CallDateDialog(constring, 0) = 5) Then
                Conn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If (Sk_CallDateDialog(constring, 0) = 5) Then
                    Conn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim fdt, tdt As String

        fdt = Format$(cdt1, "MM/dd/yyyy")
        tdt = Format$(cdt2, "MM/dd/yyyy")

        ' The resolved dates are copied back into the parameters, because later code reads cddt1
        ' and cddt2.
        cddt1 = cdt1
        cddt2 = cdt2

        Dim TMonth As String
        Dim SR1, SR2 As String

        SR1 = Format(cdt1, "dd/MM/yyyy")
        SR2 = Format(cdt2, "dd/MM/yyyy")

        ' Steps one month at a time and keeps the day of month, building a list such as "Jan
        ' 24,Feb 24". For a range from the 15th to the 10th of two months later, the third step
        ' lands on the 15th and passes the end date, so only two months are listed.
        Do Until CDate(SR1) > CDate(SR2)
            If TMPSTR = "" Then
                TMPSTR = Format(CDate(SR1), "MMM yy")
            Else
                TMPSTR = TMPSTR & "," & (Format(CDate(SR1), "MMM yy"))
            End If
            SR1 = DateAdd("m", 1, CDate(SR1))
        Loop

        ' The "|SL|" string supplies the invoice-type choices for the dialog's second grid, and
        ' the month list fills its first grid.
        sSQL = "|SL|FOR SALE,FOR PURCHASE,FOR CREDIT NOTE,FOR STOCK TRANSFER IN,FOR STOCK TRANSFER OUT,FOR REPLACE IN,FOR REPLACE OUT,FOR RETURN TO SUPPLIER,FOR STOCK SHORTAGE,FOR STOCK SURPLUS,FOR STOCK BREAKAGE/EXPIRY,FOR STOCK HOLD,FOR STOCK RELEASE"
        strF = "Select Invoice Type Month Wise Report"

        Call Sk_LoadCusparty(TMPSTR, 1, "", "3000", "1", 1, Conn, 1, "", "", sSQL, 1, "", "3500", "1", 2, Conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strF, "", "", False)

        If (SK_FrmCusparty.cbCheckReject.Checked = True) Then
            Conn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Conn.Close()
            Exit Function
        End If
        Dim i_control As Integer
        i_control = 0
        ' i_control becomes the row number of the first checked invoice type, and 0 means nothing
        ' was checked. Later code uses that number to choose the options.
        For Lgrid = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Lgrid, 1) = 1 Then
                TMonth = "MONTHLY REPORT " & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Lgrid, 2)
                i_control = Lgrid
                Exit For
            End If
        Next Lgrid
        If i_control = 0 Then
            Conn.Close()
            Exit Function
        End If

        Dim VALidCnt As Integer
        Dim txt As Integer
        Dim ChkCnt As Integer
        VALidCnt = 0
        For Lgrid = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Lgrid, 1) = 1 Then
                VALidCnt = VALidCnt + 1
            End If
        Next Lgrid
        ' With no months checked, every month row is used. txt then makes the arrays one slot
        ' longer than the row count.
        If VALidCnt = 0 Then txt = SK_FrmCusparty.MSHFlexGrid1.Rows - 1 Else txt = VALidCnt - 1
        '****Re-dimension array*****
        ReDim varReport(0 To txt)
        ReDim varSNVal(0 To txt)
        ReDim varPNVal(0 To txt)
        ChkCnt = 0
        For Lgrid = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If VALidCnt = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Lgrid, 1) = 1 Then
                varReport(ChkCnt) = LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Lgrid, 2)))
                ChkCnt = ChkCnt + 1
                ' MODULENAME collects the chosen months as a quoted, comma-separated list, such as
                ' 'Jan 24','Feb 24'.
                If MODULENAME = "" Then
                    MODULENAME = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Lgrid, 2) & "'"
                Else
                    MODULENAME = MODULENAME & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Lgrid, 2) & "'"
                End If
            End If
        Next Lgrid
        SK_FrmCusparty.Close()


        ' RPL is offered only when the chosen invoice type is row 1, 2, 4, 5, 6 or 7. Rows 3 and 8
        ' onward get QTY and FREE only.
        If i_control = 1 Or i_control = 2 Or i_control = 4 Or i_control = 5 Or i_control = 6 Or i_control = 7 Then

            sSQL = "QTY,FREE,RPL"
        Else
            sSQL = "QTY,FREE"
        End If


        strF = "Select  QTY / FREE / RPL"
        '*****Load Customer Party Name: Entry
        Call Sk_LoadCusparty(sSQL, 1, "", "3500", "1", 1, Conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strF, "", "", False)
        If (SK_FrmCusparty.cbCheckReject.Checked = True) Then
            Conn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Conn.Close() : Exit Function

        VALidCnt = 0
        For Lgrid = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Lgrid, 1) = 1 Then
                ' Here VALidCnt is only a flag. 5 means at least one option is checked, and 0
                ' means all option rows are taken.
                VALidCnt = 5
                Exit For
            End If
        Next Lgrid


        For Lgrid = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If VALidCnt = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Lgrid, 1) = 1 Then
                ' Each option row maps to a letter, so QTY and RPL give PRODCODENAME "Q+R". RecQTY
                ' keeps only the last letter chosen.
                If Lgrid = 1 Then RecQTY = "Q"
                If Lgrid = 2 Then RecQTY = "F"
                If Lgrid = 3 Then RecQTY = "R"
                If PRODCODENAME = "" Then
                    PRODCODENAME = RecQTY
                Else
                    PRODCODENAME = PRODCODENAME & "+" & RecQTY
                End If
            End If
        Next Lgrid
        SK_FrmCusparty.Close()

        ' Pushes a new entry holding every report parameter, so the report can be produced again
        ' from DispRecord. Lgrid holds the loop's end value by now, which is the option grid's row
        ' count.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Analysis,Monthly Sale/Purchase Report|PMS|" & PmsModuleName.SK_Monthly_Report
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cddt1)
        DispRecord(DispStack, 4) = CStr(cddt2)
        DispRecord(DispStack, 5) = MODULENAME
        DispRecord(DispStack, 6) = CStr(i_control)
        DispRecord(DispStack, 7) = varReport
        DispRecord(DispStack, 8) = varSNVal
        DispRecord(DispStack, 9) = CStr(Lgrid)
        DispRecord(DispStack, 10) = RecQTY
        DispRecord(DispStack, 11) = PRODCODENAME
        DispRecord(DispStack, 12) = CStr(VALidCnt)
        ' Produces the report on myform from the collected choices. varPNVal is passed sized but
        ' never filled here.
        SK_MonthlyReport(myform, constring, cddt1, cddt2, MODULENAME, i_control, varReport, varSNVal, varPNVal, Lgrid, RecQTY, PRODCODENAME, VALidCnt, LoginOperator)

        ' retval11 is cleared and reused, carrying key "1" for the new stack depth and key "2" for
        ' the records array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Conn.Close()
        Return retval11
    End Function

End Class
