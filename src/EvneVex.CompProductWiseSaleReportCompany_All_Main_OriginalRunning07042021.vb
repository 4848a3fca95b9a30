' Prepares and launches the all-company monthly comparison sale report. It opens a database
' connection, clears the target form, and settles the date range. It then builds the list of
' months and lets the user pick parties. The arguments are recorded on the display stack before
' the report builder is called. The function returns retval11, holding the updated stack index and
' records.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
    Public Function CompProductWiseSaleReportCompany_All_Main_OriginalRunning07042021(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution continues with the next statement, so failed
        ' steps pass silently.
        On Error Resume Next



        Dim ms    As clsPmsErrorLog = New clsPmsErrorLog

        Dim Conn As New ADODB.Connection

        Conn.Open(constring) 'open the connection first
        ' The grid and captions are emptied so earlier report output does not linger while the new
        ' one is prepared.
        Form11.mshflexgrid1.Rows = 0
        Form11.mshflexgrid1.Cols = 0
        Form11.label3.text = ""
        Form11.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2


        Dim yrmonth1 As String
        Dim startdate As String
        Dim Op64 As String
        Dim op65 As String
        Dim op66 As String
        Dim tmpRs24 As ADODB.Recordset

        Dim co66 As String
        Dim start As Date
        Dim ok21000 As String

        ' Without the universal report date, a missing date or a bare midnight value falls back to
        ' the company's yearfrom and yearto. The date dialog is shown either way, and a result of
        ' 5 ends the function.
        If UseReportDateUniv = False Then

            tmpRs24 = New ADODB.Recordset
            co66 = "SELECT yearfrom, yearto,prefix From company"
            tmpRs24.Open(co66, Conn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = tmpRs24.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = tmpRs24.Fields("yearto").Value
                cdt1.AddDays(1)
                start = tmpRs24.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            tmpRs24.Close()
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then Conn.Close() : Exit Function
        Else
            ' With the universal report date, the dialog appears only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    Conn.Close()
                    Exit Function
                End If
            End If
        End If
        ' These MM/dd/yyyy strings go to the report builder and into DispRecord slots 3 and 4.
        startdate = Format(cdt1, "MM/dd/yyyy")
        Op64 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        ' The party query lists accounttype 2 ordered by name, and the comma strings are the
        ' column settings passed with it.
        co66 = "Select pname,pcode From Party Where accounttype = (2) Order By pname"
        ok21000 = "3000,1000"
        op65 = "SELECT PNAME,PCODE"
        op66 = "1,1"

        Dim dr As String

        Dim Dbr As String
        yrmonth1 = ""
        dr = Format(cdt1, "dd/MM/yyyy")
        Dbr = Format(cdt2, "dd/MM/yyyy")
        ' Month labels are built by stepping one month at a time while keeping the start day. A
        ' range from day 15 of one month to day 10 two months later gives two labels, because the
        ' third step lands past the end.
        While Not CDate(dr) > CDate(Dbr)
            If yrmonth1 = "" Then
                yrmonth1 = Format(CDate(dr), "MMM yy")
            Else
                yrmonth1 = yrmonth1 & "," & Format(CDate(dr), "MMM yy")
            End If
            dr = DateAdd("m", 1, CDate(dr))
        End While


        Dim d3000 As String

        Dim d1310 As String

        Dim Caption33 As String
        d3000 = "3000"
        d1310 = "1"
        Caption33 = "Select Invoice Type Party Wise "

        ' The party picker is shown with the month list as its second selection.
        Sk_ModCusparty.Sk_LoadCusparty(co66, 0, op65, ok21000, op66, 1, Conn, 0, "", "", yrmonth1, 1, "SELECT MONTH", d3000, d1310, 1, Conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Caption33, "", "", False)

        ' A ticked reject box cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            Conn.Close()
            Exit Function
        End If

        Dim i4 As Object
        Dim jk As Integer

        Dim PartyName As String
        jk = 0
        Dim vlt As Integer
        vlt = 0
        ' A grid with only its header row has no parties to report.
        If SK_FrmCusparty.mshflexgrid1.Rows = 1 Then
            Conn.Close()
            Exit Function
        End If
        ' Column 1 equal to 1 marks a chosen row, and column 3 holds the name appended to
        ' PartyName.
        For i4 = 1 To SK_FrmCusparty.mshflexgrid1.Rows - 1
            If SK_FrmCusparty.mshflexgrid1.TextMatrix(i4, 1) = 1 Then
                If PartyName = "" Then
                    PartyName = SK_FrmCusparty.mshflexgrid1.TextMatrix(i4, 3)
                Else
                    PartyName = PartyName & "," & SK_FrmCusparty.mshflexgrid1.TextMatrix(i4, 3)
                End If
                jk = jk + 1
                vlt = vlt + 1
            End If
        Next i4
        ' If nothing was chosen, every listed party is used, joined with ", " rather than ",".
        If vlt = 0 Then
            For i4 = 1 To SK_FrmCusparty.mshflexgrid1.Rows - 1
                If PartyName = "" Then
                    PartyName = SK_FrmCusparty.mshflexgrid1.TextMatrix(i4, 3)
                Else
                    PartyName = PartyName & ", " & SK_FrmCusparty.mshflexgrid1.TextMatrix(i4, 3)
                End If
                jk = jk + 1
            Next i4

        End If

        ' A new stack entry is pushed, with slot 0 holding title, module and 5, and the other
        ' slots holding the report's arguments.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Comparison (All Company)" & "|" & "PMS" & "|" & CStr(5)
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = startdate
        DispRecord(DispStack, 4) = Op64
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = dr
        DispRecord(DispStack, 8) = PartyName
        CompProductWiseSaleReportCompany_All_OriginalRunning07042021(Form11, constring, startdate, Op64, cdt1, cdt2, dr, PartyName, LoginOperator, RptMenuPath, RptLegend)
        ' Key "1" carries the stack index and key "2" the record array back to the caller.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Conn.Close()
        CompProductWiseSaleReportCompany_All_Main_OriginalRunning07042021 = retval11

    End Function
End Class
