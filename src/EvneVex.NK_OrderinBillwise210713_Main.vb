' Runs a party-filtered order-in report. It settles the date range from the caller, the company
' year or a date dialog, and lists the parties with orders in that range for selection. The chosen
' values are joined into a comma list and the run is recorded on the display stack. It then calls
' NK_OrderinBillwise210713 and returns the stack data through retval11. cdt1 and cdt2 are
' class-level fields shared with the other report methods, and every early exit closes the
' connection first.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
    Public Function NK_OrderinBillwise210713_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Errors in any step are ignored and execution continues with the next line, so later
        ' steps can run with unset values.
        On Error Resume Next
        Dim i As Object
        Dim clsObj As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""


        cdt1 = cddt1
        cdt2 = cddt2
        Dim rs As ADODB.Recordset
        Dim strsql As String


        If UseReportDateUniv = False Then

            rs = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(strsql, cn, ADODB.CursorTypeEnum.adOpenStatic,
                    ADODB.LockTypeEnum.adLockUnspecified)
            ' An unset Date compares equal to "12:00:00 AM", so a missing start or end date falls
            ' back to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays((-1))
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim finFromdt As Date = rs.Fields("yearfrom").Value
                cdt1.AddDays((-1))
            Else

                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A return of 5 from the date dialog cancels the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If


        ' The MM/dd/yyyy form matches the #date# literals in the query below.
        Dim formatteddate1 As String = Format(cdt1, "MM/dd/yyyy")
        Dim formatteddate2 As String = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' The union adds a BLANK row with pcode 0, so the party list has an entry even when no
        ' orders fall in the range.
        strsql = "SELECT DISTINCT(party.pname),party.pcode FROM (party RIGHT JOIN orderIN ON OrderIn.pcode=party.pcode) WHERE  " & _
                 "ORDERIN.[DATE] between # " & formatteddate1 & "# And # " & formatteddate2 & "#  union select 'BLANK' as pname,0 as pcode from orderin order by pname"


        Dim titlee As String = "Select Party Wise Report"
        Call Sk_LoadCusparty(strsql, 0, "PARTY NAME,PCODE", "3000,2000", "1,1", 1, cn, 0, "", "", "",
        0, "", "", "",
        0, Nothing, "",
        0, "", "", "",
        0, Nothing, "",
        0, "", "", "",
        0, Nothing, "",
        0, 0, 0, 0, 0, 0, 0, False,
        titlee, "", "", False)

        Dim cuspartyform As Object
        cuspartyform = Sk_FrmCusparty

        ' Choosing reject on the selection form ends the report.
        If cuspartyform.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        Dim countno As Integer = 0
        Dim alparty As Integer = 0
        Dim selectedparty As String

        ' A single row is taken here to mean the grid holds nothing to choose from.
        If cuspartyform.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        ' A row counts as ticked when column 1 holds 1, and its column 3 value is added to the
        ' list; values 12 and 40 give "12,40".
        For i = 1 To cuspartyform.MSHFlexGrid1.Rows - 1

            If cuspartyform.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If selectedparty = "" Then
                    selectedparty = cuspartyform.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    selectedparty = selectedparty & "," & cuspartyform.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                alparty = alparty + 1
                countno = countno + 1
            End If
        Next
        ' If nothing is ticked, every row's column 3 value is taken, including the BLANK row's.
        If countno = 0 Then
            For i = 1 To cuspartyform.MSHFlexGrid1.Rows - 1
                If selectedparty = "" Then
                    selectedparty = cuspartyform.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    selectedparty = selectedparty & "," & cuspartyform.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                alparty = alparty + 1
            Next
        End If


        cuspartyform.Close()
        If selectedparty = "" Then
            cn.Close()
            Exit Function
        End If


        ' This pushes a new stack entry: slot 0 holds the label, slot 1 the form, slot 2 the
        ' connection string, slots 3 and 4 the formatted dates, slots 5 and 6 the raw dates, and
        ' slot 7 the party list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Godown Transfer Product Wise" & "|PMS|" & "5"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = formatteddate1
        DispRecord(DispStack, 4) = formatteddate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = selectedparty



        If selectedparty = "" Then

            cn.Close()
            Exit Function
        End If

        NK_OrderinBillwise210713(myform, constring, formatteddate1, formatteddate2, cdt1, cdt2, selectedparty, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' The caller gets the new stack depth under key "1" and the record array under key "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
    End Function

End Class
