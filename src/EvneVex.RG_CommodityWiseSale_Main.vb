' Prepares and launches a sale HSN summary report. It settles the report date range, asks the user
' on a selection form which sale types and HSN options to include, records those choices on a
' display stack and then runs RG_HSNSummary_g27052019 with them. The date range comes either from
' the caller or from the company's year limits, and the date dialog can cancel the whole run. The
' connection opened here is closed on every exit path, and always before the report routine runs.
' The updated stack and records go back to the caller through retval11.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    Public Function RG_CommodityWiseSale_Main(ByVal myform, ByVal constring, ByVal UseReportDateUniv, ByVal cddt1, ByVal cddt2, ByVal DispStack, ByVal DispRecord, ByVal LoginOperator)
        ' Any runtime error moves on to the next statement, so later steps still run after a
        ' failed open, query or form call.
        On Error Resume Next

        Dim fromdate
        Dim Todate
        Dim myaccount
        Dim HsCOndition As Object
        Dim PRICEOPTION As Object
        Dim RetDetail As Object
        Dim APURate As Object
        Dim OPENQTY As Object
        Dim OBDATE As Object
        Dim RoundOffCash As Object
        Dim FOUNDPRIORACC As Object
        Dim PrefixYear As Object
        Dim CmonthId As Object

        Dim MyErrorLog As New clsPmsErrorLog
        Dim cnhis As New ADODB.Connection

        cnhis.Open(constring)
        ' Empties the caller's grid before any report output is produced.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        cdt1 = cddt1
        cdt2 = cddt2
        Dim UseReportDateFlag As Boolean
        If UseReportDateUniv = False Then
            Dim rschk As New ADODB.Recordset

            Dim q1 As String

            Dim PrefixYearCond As String

            q1 = "SELECT yearfrom, yearto,prefix From company"
            rschk.Open((q1), cnhis, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A date that reads as only midnight is treated as unset, and the company's yearfrom
            ' and yearto then become the range; for example, blank inputs give the whole company
            ' year.
            If Not IsDate((cdt1)) Or cdt1 = "12:00:00 AM" Or Not IsDate((cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rschk.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rschk.Fields("yearto").Value
                cdt1.AddDays(1)

                h_cdt1 = rschk.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rschk.Close()

            ' A dialog result of 5 cancels the report, and the connection is closed before
            ' leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnhis.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, valid caller dates skip the dialog entirely, and only
            ' unset ones bring it up.
            If Not IsDate((cdt1)) Or cdt1 = "12:00:00 AM" Or Not IsDate((cdt2)) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnhis.Close()
                    Exit Function
                End If
            End If

        End If

        ' cdt1 and cdt2 are read only here, after any dialog has run, and these MM/dd/yyyy strings
        ' are what the stack record and the report routine receive.
        fromdate = Format((cdt1), "MM/dd/yyyy")
        Todate = Format((cdt2), "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim WithHSN As Boolean
        Dim HSNOnly As Boolean

        WithHSN = False
        HSNOnly = False
        Dim ItemTrnType As Object
        Call Sk_LoadCusparty("|SL|SALE, TRANSEROUT", 1, "SELECT TYPE", "4000", "1",
                      1, cnhis, 0, "", "", "Less Credit(On GST Criteria),Less Credit(All)",
                      1, "Select All", "4000", "1", 2,
                      cnhis, "", 0, "", "",
                      "", 0, Nothing, "",
                      0, "", "", "",
                      0, Nothing, "", 0, 0,
                      0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A rejected selection, or a grid holding only row 0, ends the run with no report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Call SK_FrmCusparty.Close()
            cnhis.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Call SK_FrmCusparty.Close()
            cnhis.Close()
            Exit Function
        End If

        ' Checking row 1 gives type 1, row 2 gives type 2 and both give 3; with neither checked
        ' ItemTrnType stays unset.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Then
            ItemTrnType = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            ItemTrnType = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            ItemTrnType = 2
        End If


        ' Row 1 wins when both HSN rows are checked, so WithHSN and HSNOnly are never both true.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            WithHSN = True
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            HSNOnly = True
        End If

        PRICEOPTION = 0
        RetDetail = 0
        Call SK_FrmCusparty.Close()
        cnhis.Close()
        ' Pushes one entry on the display stack, where slot 0 names the report and slots 1 to 9
        ' keep the same arguments, in the same order, that go to the report routine below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sale HSN Summary Report|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(fromdate)
        DispRecord(DispStack, 4) = CStr(Todate)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(ItemTrnType)
        DispRecord(DispStack, 8) = WithHSN
        DispRecord(DispStack, 9) = HSNOnly

        RG_HSNSummary_g27052019(myform, constring, fromdate, Todate, cdt1, cdt2, ItemTrnType, WithHSN, HSNOnly, LoginOperator)

        ' retval11 is cleared and refilled so the caller gets the new stack depth under key 1 and
        ' the record array under key 2.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class
