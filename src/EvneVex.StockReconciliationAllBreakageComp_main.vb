' Asks for a report date range and a set of supplier codes, then runs the stock breakage
' reconciliation report and records how to show it again. The dates come from the parameters, from
' the company's financial year, or from the date dialog, and are kept in the shared cdt1 and cdt2
' fields. Suppliers are chosen on the shared party picker form, and the codes of its ticked rows
' are joined into a comma list. The inputs go onto a new display stack entry,
' StockReconciliationAllBreakageComp builds the report, and the stack position and array come back
' in the shared retval11 collection. Cancelling a dialog, or a picker with no rows, closes the
' connection and returns Nothing.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    Function StockReconciliationAllBreakageComp_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed query or grid read does
        ' not stop the method.
        On Error Resume Next
        StockReconciliationAllBreakageComp_main = Nothing
        Dim k As New clsPmsErrorLog
        Dim qstring, cdate1, cdate2 As String
        Dim i, j, k1 As Integer
        Dim strsort, strSelect, strfield, strwidth, strheight As String
        Dim company, catpcodes As String
        Dim m As Integer
        Dim name As String
        Dim type As Integer
        Dim cname As String
        Dim pcode As String
        Dim tcardiffunit As Double
        Dim td As Date
        Dim ADOcon As ADODB.Connection
        ADOcon = New ADODB.Connection
        ADOStrcnn = constring
        ADOcon.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        ' From here on the method reads these shared fields, not the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim dummyrset As New ADODB.Recordset
            qstring = "SELECT yearfrom, yearto,prefix From company"
            dummyrset.Open(qstring, ADOcon, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that is missing, or equals the bare midnight time, counts as unset, and the
            ' company's yearfrom and yearto are used instead.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(dummyrset("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(dummyrset("yearto").Value)
                cdt1.AddDays(+1)
                td = CDate(dummyrset("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            dummyrset.Close()
            ' A dialog result of 5 means cancel, so the connection is closed and the function
            ' returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                ADOcon.Close()
                Exit Function
            End If
        Else
            ' Here the dialog appears only when a passed date is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    ADOcon.Close()
                    Exit Function
                End If
            End If
        End If

        ' The report receives the dates as text with the month first and a four-digit year.
        cdate1 = Format(cdt1, "MM/dd/yyyy")
        cdate2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' The picker lists each supplier party (account type 2) that is the company of at least
        ' one product.
        strSelect = "SELECT DISTINCT party.pname, party.pcode FROM party INNER JOIN product ON product.company=party.pcode WHERE party.accounttype=2 ORDER BY party.pname"
        strfield = "SELECT SUPPLIER, PCODE"
        strwidth = "3500,1500"
        strheight = "1,1"

        Sk_LoadCusparty(strSelect, 0, strfield, strwidth, strheight, 1, ADOcon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            ADOcon.Close()
            Exit Function
        End If

        i = 0

        ' A grid with only its header row has no suppliers to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ADOcon.Close()
            Exit Function
        End If


        ' A row is ticked when column 1 holds 1, and its column 3 code is added. For example,
        ' ticking P1 and P7 gives "P1,P7".
        For k1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k1, 1) = 1 Then
                If catpcodes = "" Then
                    catpcodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k1, 3)
                Else
                    catpcodes = catpcodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k1, 3)
                End If
                j = j + 1
                i = i + 1
            End If
        Next
        ' When nothing is ticked, every listed row's code is used.
        If i = 0 Then
            For k1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If catpcodes = "" Then
                    catpcodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k1, 3)
                Else
                    catpcodes = catpcodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k1, 3)
                End If
                j = j + 1
            Next
        End If
        SK_FrmCusparty.Close()
        ADOcon.Close()
        ' DispStack is passed ByVal, so the caller gets the new position only through the returned
        ' collection. Slots 0 to 7 hold the values needed to rerun the report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "STOCK BREKAGE RECONCILIATION REPORT|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdate1
        DispRecord(DispStack, 4) = cdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = catpcodes

        StockReconciliationAllBreakageComp(myform, constring, cdate1, cdate2, cdt1, cdt2, catpcodes, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is shared, so it is cleared first. Key "1" holds the stack position and key "2"
        ' holds the array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
