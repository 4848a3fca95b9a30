' Builds the inputs for the bill-wise scheme ledger report and then runs it. It settles the date
' range, either from the company year or through the date dialog. It then loads the type and party
' choices through Sk_LoadCusparty and reads back what was ticked in the SK_FrmCusparty grids. The
' chosen range, type code, party list and row list are pushed onto the DispRecord stack before
' SK_SchemeLedger is called. DispStack and DispRecord are returned to the caller in retval11.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
	
    ''' <summary>
    ''' Returns retval11 only on the full path; any early exit, or a ticked cbCheckReject, returns
    ''' Nothing.
    ''' </summary>
    Public Function SK_SchemeLedger_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Errors are skipped, not raised. A failed open or an empty grid cell given to CDbl does
        ' not stop the method, and execution goes on with the next line.
        On Error Resume Next
        Dim Err1 As New clsPmsErrorLog

        Dim CON As New ADODB.Connection
        CON.Open(constring)
        ' The target form's grid and captions are cleared first, so an early exit leaves them
        ' blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        Dim csql As String

        Dim Cusparty As String
        Dim paramc As String
        Dim orderbys As String
        Dim orderbyc As String
        Dim orderbyfram As String
        Dim hiddenfld As String
        Dim repheadernames As String
        Dim grpfields1 As String
        Dim grpfields3 As String
        Dim grpfields4 As String
        Dim grpfields6 As String
        Dim grpfields7 As String
        Dim grpfields8 As String
        Dim DATEFROM As Date

        Dim fd As Integer
        Dim p As Integer
        Dim Incrementval As Integer
        Dim cbCheck As Integer
        Dim exc As Integer

        Incrementval = 0
        Dim Gstring As String = ""
        Dim Sstring As String = ""
        exc = 0

        ' cdt1 and cdt2 are not local. They are the values read again after Sk_CallDateDialog and
        ' saved below, so the dialog works on the same range.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim RS As New ADODB.Recordset

            csql = "SELECT yearfrom, yearto,prefix From company"
            RS.Open(csql, CON, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date equal to the Date default, which CDate("12:00:00 AM") gives, counts as unset.
            ' In that case the company year bounds from the company table are used.
            If (IsDate(cdt1) = False) Or (cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False) Or (cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = RS.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RS.Fields("yearto").Value
                cdt1.AddDays(1)
                ' DATEFROM is only set here. In every other path it stays at the Date default when
                ' it is passed on.
                DATEFROM = RS.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RS.Close()
            ' A return of 5 from the date dialog ends the report before any choice is loaded.
            If (Sk_CallDateDialog(constring, 0) = 5) Then
                CON.Close()
                Exit Function
            End If
        Else
            If (IsDate(cdt1) = False) Or (cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False) Or (cdt2 = CDate("12:00:00 AM")) Then
                If (Sk_CallDateDialog(constring, 0) = 5) Then
                    CON.Close()
                    Exit Function
                End If
            End If

        End If

        Dim cdt1v As String
        Dim cdt2v As String
        ' Both bounds are turned into month/day/year text with four-digit years for the report
        ' call and the stack.
        cdt1v = Format(cdt1, "MM/dd/yyyy")
        cdt2v = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        ' These strings set up the choice lists: the two invoice types, the party list query, the
        ' hidden party code column and the grouped amount columns.
        Cusparty = "|SL|SALE, TRANSFEROUT"
        paramc = "Select Type"
        orderbyc = "2000"
        orderbys = "1"
        orderbyfram = "Select Distinct Party.Pname As Company,PARTY.PCODE From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        hiddenfld = "PARTY, PCODE"
        grpfields1 = "4000,2000"
        grpfields3 = "1,1"
        grpfields4 = "AMT,FREE,RPL, DISC1 %, DISC1 AMT, DISC2 %, DISC2 AMT,DISC(RS),DISC AMT"
        grpfields6 = "Select Type"
        grpfields7 = "2000"
        grpfields8 = "1"
        repheadernames = "Select Invoice Type / Party Wise Report"

        Call Sk_LoadCusparty(Cusparty, 1, paramc, orderbyc, orderbys, 1, CON, 0, "", "", orderbyfram, 0, hiddenfld, grpfields1, orderbyfram, 1, CON, grpfields4, _
                    1, grpfields6, grpfields7, grpfields8, 1, CON, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, repheadernames, "", "", False)


        If SK_FrmCusparty.cbCheckReject.Checked = True Then

        Else
            ' Row 1 is Sale and row 2 is Transfer Out. Both ticked or both clear gives fd = 3. One
            ' ticked gives 1 or 2.
            If ((CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1) And (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1)) Or ((CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 0) And (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 0)) Then
                fd = 3 '' Both
            Else

                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                    fd = 1 ' Sale
                Else
                    If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                        fd = 2 ' TRANSFER OUT
                    End If
                End If
            End If

            cbCheck = 0
            ' A grid holding only its header row has nothing to pick from, so the report stops.
            If SK_FrmCusparty.MSHFlexGrid2.rows = 1 Then
                CON.Close()
                Exit Function
            End If
            ' Ticked party rows have their column 3 values joined with commas. For example, ticked
            ' rows holding A and C give "A,C".
            For p = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1

                If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 1)) = 1 Then

                    If Gstring = "" Then
                        Gstring = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 3)
                    Else
                        Gstring = Gstring & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 3)
                    End If
                    Incrementval = Incrementval + 1
                    cbCheck = cbCheck + 1
                End If
            Next
            ' When no party is ticked, every row is taken, so an empty choice means all parties.
            If cbCheck = 0 Then
                For p = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                    If Gstring = "" Then
                        Gstring = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 3)
                    Else
                        Gstring = Gstring & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 3)
                    End If
                    Incrementval = Incrementval + 1

                Next

            End If

            cbCheck = 0

            If SK_FrmCusparty.MSHFlexGrid3.rows = 1 Then
                CON.Close()
                Exit Function
            End If


            ' Here row positions are kept, not cell text, and they are joined with "+". For
            ' example, ticking rows 1 and 3 gives "1+3".
            For p = 1 To SK_FrmCusparty.MSHFlexGrid3.rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(p, 1)) = 1 Then
                    exc = p
                    cbCheck = cbCheck + 1
                    If Sstring = "" Then

                        Sstring = exc
                    Else
                        Sstring = Sstring & "+" & exc

                    End If

                End If

            Next
            ' As with parties, ticking nothing selects every row, from 1 up to rows - 1.
            If cbCheck = 0 Then
                For p = 1 To SK_FrmCusparty.MSHFlexGrid3.rows - 1
                    exc = p
                    If Sstring = "" Then
                        Sstring = exc
                    Else
                        Sstring = Sstring & "+" & exc
                    End If

                Next
            End If
            SK_FrmCusparty.Close()

            '-----------------------------------------------------------
            ' Save the current dialog records into an array
            DispStack = DispStack + 1
            ' Each stack row stores a caption tag, the form, the connection string, both date
            ' forms, fd, the two lists and DATEFROM, in columns 0 to 10.
            DispRecord(DispStack, 0) = "SCHEME LEDGER BILL WISE|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdt1v
            DispRecord(DispStack, 4) = cdt2v
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)

            DispRecord(DispStack, 7) = CStr(fd)
            DispRecord(DispStack, 8) = Gstring
            DispRecord(DispStack, 9) = Sstring
            DispRecord(DispStack, 10) = CStr(DATEFROM)

            Call SK_SchemeLedger(myform, constring, cdt1v, cdt2v, cdt1, cdt2, fd, Gstring, Sstring, DATEFROM, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            ' DispStack is passed ByVal, so the new depth reaches the caller only through
            ' retval11, together with DispRecord.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            CON.Close()
            SK_SchemeLedger_MAIN = retval11
            Exit Function


        End If


        ' Reached only when cbCheckReject is ticked, so no report runs and Nothing is returned.
        CON.Close()
    End Function

End Class
