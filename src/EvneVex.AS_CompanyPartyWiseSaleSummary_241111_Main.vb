' Builds a company- and party-wise sale summary on the caller's form. It opens a database
' connection and settles the reporting period from the passed dates, the company table's year
' bounds or a date dialog. It then shows a selection form and joins the ticked company and party
' codes into comma-separated lists. Those lists are passed to AS_RaiseReport_241111, which fills
' the form's grid. A new DispRecord row holds the report title and every argument given to that
' routine except LoginOperator.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
    '****************************25/11/11*******************************
    ''' <summary>
    ''' This fills the report form for the chosen period, companies and parties. It pushes the
    ''' request onto the display stack and returns the new depth and the stack.
    ''' </summary>
    Public Function AS_CompanyPartyWiseSaleSummary_241111_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Errors do not stop the function: after a failed query, dialog or grid read, the next
        ' statement runs with whatever values were left.
        On Error Resume Next
        Dim o As New clsPmsErrorLog
        Dim sk2 As ADODB.Connection
        sk2 = New ADODB.Connection
        sk2.Open(constring)

        ' The form is blanked before any early exit, so leaving at the dialog or selection step
        ' shows an empty grid and caption.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.text = ""
        myform.text = ""
        Dim cddt1stock As Date
        Dim findstr As String
        Dim findstr2 As String
        Dim startdate As String
        Dim enddate As String
        Dim retval As Object
        Dim cj As Object
        Dim found As Integer
        Dim ShowAnyRecord As Boolean
        Dim ReportOf As Integer
        Dim CompanyChklist As String
        Dim CompanyTitlelist As String
        Dim CompanyDlmtlist As String
        Dim PartyChklist As String
        Dim PartyTitlelist As String
        Dim PartyDlmtlist As String
        Dim invoicetype As String
        Dim TransactionType As String
        Dim CurTrantypel As String
        Dim SelectDocNomessage As String
        Dim docnoorinvno As String
        Dim ctemp1 As String 'added later
        Dim ctemp2 As String
        Dim cc As Object
        cc = myform
        ' cdt1 and cdt2 are declared outside this method, and from here on the report call and the
        ' stored record read them rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, a missing date falls back to the company table's
        ' yearfrom and yearto, and the date dialog is shown every time; otherwise the dialog
        ' appears only when a date is missing.
        If UseReportDateUniv = False Then
            Dim rsdate As New ADODB.Recordset '
            startdate = "SELECT yearfrom, yearto,prefix From company" '
            rsdate.Open(startdate, sk2, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date equal to CDate("12:00:00 AM") is the default, unset Date value, so it counts
            ' as no date.
            If IsDate(cdt1) = False Or CDate(cdt1) = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or CDate(cdt2) = CDate("12:00:00 AM") Then
                cdt1 = rsdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsdate.Fields("yearto").Value
                cdt1.AddDays(1)
                cddt1stock = rsdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsdate.Close()

            retval = Sk_CallDateDialog(constring, 0)
            If retval = 5 Then  'ESC
                sk2.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or CDate(cdt1) = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or CDate(cdt2) = CDate("12:00:00 AM") Then
                retval = Sk_CallDateDialog(constring, 0)
                If retval = 5 Then  'ESC
                    sk2.Close()
                    Exit Function
                End If
            End If
        End If
        ' Month comes first, with two-digit month and day and a four-digit year.
        startdate = Format(cdt1, "MM/dd/yyyy")
        enddate = Format(cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If
SelectGL:
        'Party selection
        SelectDocNomessage = "Select Company / Party / Invoice Type"
        ' Companies and parties both come from the party table, split by accounttype 2 and 1.
        CompanyChklist = "Select pname,pcode from party where accounttype=2 order by pname"
        CompanyTitlelist = "COMPANY NAME,CODE"
        CompanyDlmtlist = "3600"
        PartyChklist = "Select pname,pcode from party where accounttype=1 order by pname"
        PartyTitlelist = "PARTY NAME,CODE"
        PartyDlmtlist = "3600"
        CurTrantypel = "|SL|SALE,TOUT"
        Call Sk_LoadCusparty(CompanyChklist, 0, CompanyTitlelist, CompanyDlmtlist, findstr, 1, sk2, 0, "", "", PartyChklist, 0, PartyTitlelist, PartyDlmtlist, findstr2, 1, sk2, CurTrantypel, 1, invoicetype, TransactionType, docnoorinvno, 1, sk2, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SelectDocNomessage, "", "", False)
        ' A ticked reject box closes the connection and leaves without a return value, so the
        ' caller receives Nothing.
        If SK_FrmCusparty.cbCheckReject.checked _
        Then
            sk2.Close()
        Else
            ' One row means the grid holds only its header, so there is nothing to choose from.
            If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                sk2.Close()
                Exit Function
            End If
            found = 0
            ReportOf = 3
            ctemp1 = ""
            ctemp2 = ""
            ' ReportOf starts at 3. It becomes 1 when MSHFlexGrid3 has row 1 set and row 2 clear,
            ' and 2 in the reverse case; both or neither set keeps 3.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
                ReportOf = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                ReportOf = 2
            End If
            ' Column 1 carries the tick flag, and column 3 of each ticked row is joined with
            ' commas, so ticked rows holding A and B give "A,B". ShowAnyRecord turns True only
            ' when a company was ticked.
            For cj = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cj, 1)) = 1 Then
                    If ctemp1 = "" Then
                        ctemp1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cj, 3)
                    Else
                        ctemp1 = ctemp1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cj, 3)
                    End If
                    found = 1
                    ShowAnyRecord = True
                End If
            Next
            ' With nothing ticked, every company row is taken, so an empty choice means all
            ' companies.
            If found = 0 Then
                For cj = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                    If ctemp1 = "" Then
                        ctemp1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cj, 3)
                    Else
                        ctemp1 = ctemp1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cj, 3)
                    End If
                    found = 1
                Next
            End If
            ' Parties follow the same rule as companies but leave ShowAnyRecord untouched.
            found = 0
            For cj = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cj, 1)) = 1 Then
                    If ctemp2 = "" Then
                        ctemp2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cj, 3)
                    Else
                        ctemp2 = ctemp2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cj, 3)
                    End If
                    found = 1
                End If
            Next
            If found = 0 Then
                For cj = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                    If ctemp2 = "" Then
                        ctemp2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cj, 3)
                    Else
                        ctemp2 = ctemp2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cj, 3)
                    End If
                Next
            End If
            ' The form is closed only after all three of its grids have been read.
            SK_FrmCusparty.Close()

            ' DispStack is ByVal, so the caller sees the new depth only through the returned
            ' collection, while the new DispRecord row lands in the caller's own array.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "BILLING TREND COMPANY/ PARTY WISE|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = startdate
            DispRecord(DispStack, 6) = enddate
            DispRecord(DispStack, 7) = ctemp1
            DispRecord(DispStack, 8) = ctemp2
            DispRecord(DispStack, 9) = CStr(ShowAnyRecord)
            DispRecord(DispStack, 10) = CStr(ReportOf)
            Call AS_RaiseReport_241111(myform, constring, cdt1, cdt2, startdate, enddate, ctemp1, ctemp2, ShowAnyRecord, ReportOf, LoginOperator)
            ' AS_RaiseReport_241111 has already filled myform, so showing cc displays the finished
            ' report.
            cc.Show()
            cc = Nothing

            ' retval11 is declared outside this method and is cleared here, so only the keys "1"
            ' and "2" from this call remain in it.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            sk2.Close()
            Return retval11
        End If
    End Function
End Class
