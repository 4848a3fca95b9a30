' Drives a monthly company-wise comparative report. It settles the date range from the arguments,
' the company table's year bounds or a date dialog, then builds the list of months in that range.
' It opens a selection form fed with that month list, a company query and two invoice types. The
' ticked rows of each grid, or every row when none is ticked, become the filter strings and counts
' passed to SK_MonthlyCompanyReport. The same values are pushed as a new DispRecord entry and
' returned with the stack index in retval11, while every earlier exit closes the connection and
' returns Nothing.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports ADODB

Partial Public Class EvneVex

    Function SK_MonthlyCompanyReport_MAIN(ByVal myform As Object, ByVal constring As String, _
                                            ByVal UseReportDateUniv As Boolean, _
                                                ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                                 ByVal DispStack As Integer, ByVal DispRecord(,) As Object, _
                                                            ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement, including a failed Open or a missing form control, is skipped
        ' silently and execution resumes on the next line, so later steps may run with empty
        ' values.
        On Error Resume Next

        Dim ws1 As New clsPmsErrorLog

        Dim CON1 As New ADODB.Connection
        CON1.Open(constring)

        ' myform is late bound, so these members are resolved at run time; its grid and labels are
        ' cleared before any report output is produced.
        CType(myform, Object).mshflexgrid1.rows = 0
        CType(myform, Object).mshflexgrid1.cols = 0
        CType(myform, Object).Label3.Text = ""

        CType(myform, Object).Text = ""



        cdt1 = cddt1
        cdt2 = cddt2

        Dim SQL1 As String
        Dim DBFromDate1 As Date

        ' When the universal report dates are not used, an unset date on either end falls back to
        ' the company year bounds; DBFromDate1 is filled only on that path and otherwise keeps the
        ' Date default.
        If Not UseReportDateUniv Then

            Dim RS1 As New ADODB.Recordset ' OBJECT

            SQL1 = "SELECT yearfrom, yearto,prefix From company"
            RS1.Open(SQL1, CON1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A value equal to midnight with no day part is what an uninitialised Date holds, so
            ' it counts as unset here.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = RS1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RS1.Fields("yearto").Value
                cdt1.AddDays(1)
                DBFromDate1 = RS1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RS1.Close()

            ' On this path the date dialog is always shown; a return of 5 ends the method with the
            ' connection closed and no result.
            If Sk_CallDateDialog(constring, 0) = 5 Then CON1.Close() : Exit Function
        Else

            ' With universal dates the dialog is shown only when a date is unset.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then CON1.Close() : Exit Function
            End If

        End If

        Dim StrppDate1 As String
        Dim StrppDate2 As String
        ' The MM/dd/yyyy strings go to the report and the stack record alongside the Date values
        ' themselves.
        StrppDate1 = Format(cdt1, "MM/dd/yyyy")
        StrppDate2 = Format(cdt2, "MM/dd/yyyy")

        Dim tDate1 As Date, tDate2 As Date

        cddt1 = cdt1
        cddt2 = cdt2

        tDate1 = Format(cdt1, "dd/MM/yyyy")
        tDate2 = Format(cdt2, "dd/MM/yyyy")
        Dim months As String
        Dim InAs As String
        ' Steps one calendar month at a time from the start date, so the end month is included
        ' only when its day is not earlier than the start day; a start on the 15th and an end on
        ' the 10th two months later gives two entries, because the third step passes the end.
        Do While tDate1 <= tDate2

            If months = "" Then
                months = Format(tDate1, "MMM yy")
            Else
                months = months + "," + Format(tDate1, "MMM yy")
            End If
            tDate1 = DateAdd("m", 1, tDate1)
        Loop
        SQL1 = "Select Distinct Party.Pname As Pname, PARTY.PCODE From Party INNER JOIN Product On Party.Pcode = Product.Company Order By Party.Pname"
        Dim Flddimen As String

        Flddimen = "4500,1000"
        InAs = "SELCT COMPANY, PCODE"
        Dim fldType As String

        fldType = "1,1"
        Dim String1 As String

        String1 = "|SL|SALE, TRANSFEROUT"
        Dim Statement1 As String
        Dim Statement2 As String
        Dim Statement3 As String

        Statement1 = "Select type"
        Statement2 = "2000"
        Statement3 = "1"
        Dim titleMsg1 As String

        titleMsg1 = "Select Invoice type/Mo Company Wise"



        ' The form's grids are read below once this call returns, so their contents are the only
        ' channel for the user's choices.
        Call Sk_ModCusparty.Sk_LoadCusparty(months, 1, "SELECT MONTH", Statement2, Statement3, 1, CON1, 0, "", "", SQL1, 0, InAs, Flddimen, fldType, 1, CON1, String1, 1, Statement1, Statement2, Statement3, 1, CON1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, titleMsg1, "", "", False)

        ' A ticked reject box cancels without producing a report.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            CON1.Close()
            Exit Function

        Else
            Dim str_comcnt As String
            Dim i As Object
            Dim Str_Comp01 As String

            Dim intGhCount As Integer
            intGhCount = 0
            Dim IntddCount As Integer
            IntddCount = 0
            Dim InvoiceThing As Integer
            Dim stname() As Object
            ' Sized to the grid's row count so it can hold every data row when all are taken;
            ' entries fill from index 0.
            ReDim stname(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows)
            Dim RecCount As Integer
            ' A grid with only its header row offers nothing to pick, so the method stops.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                CON1.Close()
                Exit Function
            End If
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                ' Column 1 holds the tick as 1. Column 2's text is collected both into stname and
                ' into a quoted comma-joined list, so two ticked rows A and B give 'A','B'.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If str_comcnt = "" Then
                        str_comcnt = "'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) + "'"
                    Else
                        str_comcnt = str_comcnt + ",'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) + "'"
                    End If
                    intGhCount = intGhCount + 1
                    stname(intGhCount - 1) = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                    RecCount = RecCount + 1
                    IntddCount = IntddCount + 1
                End If
            Next i

            ' Nothing ticked means every row is taken.
            If intGhCount = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If str_comcnt = "" Then
                        str_comcnt = "'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) + "'"
                    Else
                        str_comcnt = str_comcnt + ",'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) + "'"
                    End If
                    intGhCount = intGhCount + 1
                    stname(intGhCount - 1) = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                    RecCount = RecCount + 1
                    IntddCount = IntddCount + 1

                Next i
            End If

            intGhCount = 0
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                CON1.Close()
                Exit Function
            End If
            ' The second grid uses column 3 and joins it without quotes, with the same all-rows
            ' fallback when none is ticked.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If Str_Comp01 = "" Then
                        Str_Comp01 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        Str_Comp01 = Str_Comp01 + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    RecCount = RecCount + 1
                    intGhCount = intGhCount + 1
                End If
            Next i
            If intGhCount = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Str_Comp01 = "" Then
                        Str_Comp01 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        Str_Comp01 = Str_Comp01 + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    RecCount = RecCount + 1
                Next i
            End If
            ' Only an empty joined list ends the run here.
            If Str_Comp01 = "" Then
                CON1.Close()
                Exit Function
            End If

            ' The first two rows of the third grid map to the invoice-type code: both or neither
            ' ticked gives 3, only the first gives 1, only the second gives 2.
            If (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1) Or (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0) Then
                InvoiceThing = 3
            Else
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                    InvoiceThing = 1
                Else
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                        InvoiceThing = 2
                    End If
                End If
            End If

            ' The form is closed only after all three grids have been read.
            Sk_ModCusparty.SK_FrmCusparty.Close()


            ' DispStack is passed ByVal, so the incremented index reaches the caller only through
            ' retval11, whereas writes into the DispRecord array are seen by the caller. Field 0
            ' names the report and fields 1 to 12 keep every argument needed to run it again.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Comparative Analysis,Company Wise (Monthly)|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = StrppDate1
            DispRecord(DispStack, 4) = StrppDate2

            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = str_comcnt
            DispRecord(DispStack, 8) = Str_Comp01
            DispRecord(DispStack, 9) = CStr(InvoiceThing)
            DispRecord(DispStack, 10) = stname
            DispRecord(DispStack, 11) = CStr(IntddCount)
            DispRecord(DispStack, 12) = CStr(DBFromDate1)


            Call SK_MonthlyCompanyReport(myform, constring, StrppDate1, StrppDate2, cdt1, cdt2, str_comcnt, Str_Comp01, InvoiceThing, stname, IntddCount, DBFromDate1, _
                                         LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' Cleared first so it carries only this run's key 1 (stack index) and key 2 (record
            ' array).
            retval11.Clear()

            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            CON1.Close()
            Return retval11

        End If


    End Function


End Class
