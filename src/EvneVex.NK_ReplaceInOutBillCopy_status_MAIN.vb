' Builds a status-wise replacement bill-copy report. It settles the date range from the arguments,
' the company's financial year or a date dialog, then lists parties that have replace-in or
' replace-out entries in that range so the user can pick parties and status types. The picks
' become comma-separated party codes and quoted status letters. These are saved as a new
' display-stack entry and passed to NK_ReplaceInOutBillCopy_status, and the stack counter and
' record array are returned through retval11. cdt1 and cdt2 are dates declared outside this
' method, and this method reads and writes them.
Partial Public Class EvneVex


    ''' <summary>
    ''' Every early exit returns Nothing and adds no stack entry.
    ''' </summary>
    Function NK_ReplaceInOutBillCopy_status_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed query or grid read leaves
        ' empty values behind instead of stopping the report.
        On Error Resume Next
        Dim mom As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        Dim RsTemp As New ADODB.Recordset
        con.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        On Error Resume Next
        Dim cnt1 As String
        Dim cnt2 As String
        Dim sqlParty As String
        Dim colHeads As String
        Dim colWidths As String
        Dim colFlags As String
        Dim statusList As String
        Dim statusWidths As String
        Dim statusFlags As String
        Dim statusTitle As String
        Dim anySelected As String
        Dim statusCodes As String
        Dim partyCodes As String
        Dim rowIdx As Object

        Dim myform1 = myform
        cdt1 = cddt1 'reassigning global dates again because at the end for multiple datfifference is taken and asigned back
        cdt2 = cddt2 'reassigning global dates again because at the end for multiple datfifference is taken and asigned back

        ' Without the universal report date, an unset date falls back to the company's yearfrom
        ' and yearto. An unset date is one that is invalid or equals the midnight default. The
        ' date dialog is then shown in every case.
        If UseReportDateUniv = False Then


            Dim rs1 As New ADODB.Recordset
            Dim bb As String
            bb = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(bb, con, 3, -1)
            If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM") Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)


                ' h_cdt1 keeps the unadjusted financial-year start.
                h_cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()


            ' A dialog result of 5 ends the report and closes the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                If con.State = 1 Then con.Close()
                Exit Function
            End If
        Else
            ' With universal dates, the dialog appears only when either date is still unset.
            If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    If con.State = 1 Then con.Close()
                    Exit Function
                End If
            End If
        End If
        ' These MM/dd/yyyy strings are stored in the record and also passed to the report.
        cnt1 = Format(cdt1, "MM/dd/yyyy")
        cnt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        If IsDate(cdt1) = False Then
            Exit Function
        End If
        If IsDate(cdt2) = False Then
            Exit Function
        End If


        Dim sqlUnion As String
        Dim sqlDistinct As String
        ' Parties are gathered from replacein by creditdate and from replaceout by invdate, with
        ' #-delimited dates. DISTINCT then leaves one row per party, ordered by name.
        sqlUnion = "SELECT  party.pname, party.pcode FROM replacein LEFT JOIN party ON replacein.pcode = party.pcode where replacein.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# Union All SELECT  party.pname, party.pcode FROM replaceout LEFT JOIN party ON replaceout.pcode = party.pcode  where replaceout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
        sqlDistinct = "Select distinct pname,pcode from (" & sqlUnion & ") order by pname"

        sqlParty = sqlDistinct
        colHeads = "PARTY NAME,CODE"
        colWidths = "3600"
        colFlags = "0"
        ' The four options map by row order to the letters E, B, P and F assigned below.
        statusList = "EXPIRY, BREAKAGE,PRICEDIFF,SALES RETURN"
        statusWidths = "3000,1000"
        statusFlags = "1,1"
        statusTitle = "SELECT STATUS TYPE"


        ' The checkboxes and grids of SK_FrmCusparty are read after this call returns.
        Sk_LoadCusparty(sqlParty, 0, colHeads, colWidths, colFlags, 1, con, 0, "", "Group By Party", statusList, 1, statusTitle, statusWidths, statusFlags, 1, con, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A ticked reject box cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            If con.State = 1 Then con.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            Exit Function
        End If
        ' ugen is fixed at 3, and it is both stored and passed on.
        Dim ugen As Integer
        ugen = 3


        Dim checkFlag As Boolean
        checkFlag = False

        anySelected = 0
        ' A "1" in column 1 marks a ticked row, and column 3 holds the code. For example, ticking
        ' rows with codes 10 and 30 but not 20 gives "10,30".
        For rowIdx = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIdx, 1) = 1 Then
                If partyCodes = "" Then
                    partyCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIdx, 3)

                Else
                    partyCodes = partyCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIdx, 3)

                End If
                anySelected = 1
            End If
        Next rowIdx
        ' When no row is ticked, every listed party is included.
        If anySelected = 0 Then
            For rowIdx = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If partyCodes = "" Then
                    partyCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIdx, 3)

                Else
                    partyCodes = partyCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIdx, 3)

                End If

            Next rowIdx
        End If
        If SK_FrmCusparty.Check1.Checked = True Then
            checkFlag = True
        End If

        statusCodes = ""
        ' Rows 1 to 4 give E, B, P and F. For example, ticking rows 2 and 4 gives "'B','F'".
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            statusCodes = "'E'"

        End If
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            If statusCodes = "" Then
                statusCodes = "'B'"
            Else
                statusCodes = statusCodes & ",'B'"
            End If

        End If
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
            If statusCodes = "" Then
                statusCodes = "'P'"
            Else
                statusCodes = statusCodes & ",'P'"
            End If

        End If
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
            If statusCodes = "" Then
                statusCodes = "'F'"
            Else
                statusCodes = statusCodes & ",'F'"
            End If

        End If
        ' When no status is ticked, all four letters are used.
        If statusCodes = "" Then
            statusCodes = "'E','B','P','F'"
        End If

        ' An empty party grid yields no codes, so the report stops here.
        If partyCodes = "" Then
            If con.State = 1 Then con.Close()
            Exit Function
        End If
        SK_FrmCusparty.Close()
        myform1 = Nothing
        If con.State = 1 Then con.Close()
        ' Slot 0 holds the title, "PMS" and 3, separated by pipes. Slots 1 to 10 hold the values
        ' passed to the report call below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "REPLACEMENT REPORTS-BILL COPY STATUS WISE" & "|" & "PMS" & "|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = cnt1
        DispRecord(DispStack, 6) = cnt2
        DispRecord(DispStack, 7) = partyCodes
        DispRecord(DispStack, 8) = CStr(ugen)
        DispRecord(DispStack, 9) = CStr(checkFlag)
        DispRecord(DispStack, 10) = statusCodes
        NK_ReplaceInOutBillCopy_status(myform, constring, cdt1, cdt2, cnt1, cnt2, partyCodes, ugen, checkFlag, statusCodes, LoginOperator)
        ' retval11 is cleared before each use, so keys "1" and "2" always reflect this call.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
End Class
