' Builds a bill collection report from a date range and a party, headquarters and bill series
' selection the user makes in a picker form. It fixes the date range, either from the company's
' financial year or through a date dialog, and then loads the three pick lists. From the picker
' grids it turns the chosen rows into quoted, comma-separated lists. It records the run in a
' display-stack slot, passes everything to Sk_BillCollectionReport_250310, and returns the stack
' position and record array in retval11.
Imports ADODB
Partial Public Class EvneVex
    Function Sk_BillCollectionReport_250310_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every failing statement is skipped and execution moves on to the next one, so a bad
        ' query or missing control will not stop the run.
        On Error Resume Next
        Dim cndReport As New ADODB.Connection
        Dim msql As String
        Dim dt1, dt2, str1, str2 As String
        Dim cmbPcode, cmbBillSeries As String
        Dim a As Integer
        Dim firstdate As Date
        Dim mrecset As New ADODB.Recordset
        Dim txtPname, txtHQtr, txtBillSeries As String
        Dim ErrObj As New clsPmsErrorLog

        ' The connection opened here is closed on each exit path below, except the normal path,
        ' where it is also stored in the display record before being closed.
        cndReport.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""

        myform.text = ""

        ' cdt1 and cdt2 are shared with the date dialog, which reads and changes them, so they are
        ' set before any dialog is opened.
        cdt1 = cddt1
        cdt2 = cddt2

        ' A Date equal to "12:00:00 AM" is the default, unset value, so such dates count as
        ' missing in both branches.
        If UseReportDateUniv = False Then
            Dim rsyear As New ADODB.Recordset
            msql = "SELECT yearfrom, yearto,prefix From company"
            rsyear.Open(msql, cndReport, ADODB.CursorTypeEnum.adOpenStatic)
            ' When either date is missing, the range falls back to the yearfrom and yearto of the
            ' company row. AddDays returns a new value that is not assigned here, so these calls
            ' leave cdt1 unchanged.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(rsyear.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rsyear.Fields("yearto").Value)
                cdt1.AddDays(1)
                firstdate = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsyear.Close()
            ' A result of 5 from the date dialog cancels the report before any picker is shown.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cndReport.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cndReport.Close()
                    Exit Function
                End If
            End If
        End If


        ' Both bounds are formatted month first as text for the report and for the display record,
        ' and the Date values are copied back into the parameters.
        dt1 = Format(cdt1, "MM/dd/yyyy")

        dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ''** BillCollectionForm
        ''**Parties SalesMan_Tab1
        str1 = "Select Pname,Pcode From Party Where accounttype = (30) Order By Pname" 'Parties Load info

        ''**District SalesMan_Tab1
        str2 = "Select districtname,districtno From district Order By districtname"


        ''**Bill Series
        cmbBillSeries = "Select SeriesName From BillSeries Order By Seriesname"
        msql = "Select SalesMan / HQtr / Bill Series "
        ' Opens the picker with three grids: parties of account type 30, districts shown as
        ' headquarters, and bill series. msql becomes its caption.
        Call Sk_LoadCusparty(str1, 0, "Party Name : ", "2500,800", 1, 1, cndReport, 0, "", "", str2, 0, "Select HQtr Name ", "2500,800", 1, 1, cndReport, cmbBillSeries, 0, "Bill Series:", 2000, 1, 1, cndReport, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, msql, "", "", False)

        ' A ticked reject box skips the report and jumps to the cleanup at PrintEnds.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo PrintEnds
        End If
        Dim ASel As Integer

        ''Check if user checked in party
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ' One row means the party grid has only its header and no parties, so the function
            ' exits without reporting.
            SK_FrmCusparty.Close()
            cndReport.Close()
            Exit Function
        End If
        ' Each grid flags a row with 1 in column 1 and holds its value in column 2. Quotes inside
        ' a value are doubled and each value is wrapped in quotes, so choosing A'B and C yields
        ' 'A''B','C'. txtPname and cmbPcode are both built from column 2.
        ASel = 0
        For a = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 1) = 1 Then
                If txtPname = "" Then
                    txtPname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 2), "'", "''") & "'"
                Else
                    txtPname = txtPname & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 2), "'", "''") & "'"
                End If
                If cmbPcode = "" Then
                    cmbPcode = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 2), "'", "''") & "'"
                Else
                    cmbPcode = cmbPcode & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 2), "'", "''") & "'"
                End If
                ASel = 1
            End If
        Next
        ' With no party ticked, every party row is used, so an empty choice means all.
        If ASel = 0 Then
            For a = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If txtPname = "" Then
                    txtPname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 2), "'", "''") & "'"
                Else
                    txtPname = txtPname & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 2), "'", "''") & "'"
                End If
                If cmbPcode = "" Then
                    cmbPcode = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 2), "'", "''") & "'"
                Else
                    cmbPcode = cmbPcode & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 2), "'", "''") & "'"
                End If
            Next
        End If

        ' The headquarters grid follows the same rule: the ticked rows, or every row when none is
        ' ticked.
        ASel = 0
        For a = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(a, 1) = 1 Then
                If txtHQtr = "" Then
                    txtHQtr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(a, 2), "'", "''") & "'"
                Else
                    txtHQtr = txtHQtr & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(a, 2), "'", "''") & "'"
                End If
                ASel = 1
            End If
        Next
        If ASel = 0 Then
            For a = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If txtHQtr = "" Then
                    txtHQtr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(a, 2), "'", "''") & "'"
                Else
                    txtHQtr = txtHQtr & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(a, 2), "'", "''") & "'"
                End If
            Next
        End If

        ' The bill series list is built in the same way from the third grid.
        ASel = 0
        For a = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 1) = 1 Then
                If txtBillSeries = "" Then
                    txtBillSeries = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 2), "'", "''") & "'"
                Else
                    txtBillSeries = txtBillSeries & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 2), "'", "''") & "'"
                End If

                ASel = 1
            End If
        Next
        If ASel = 0 Then
            For a = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                If txtBillSeries = "" Then
                    txtBillSeries = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 2), "'", "''") & "'"
                Else
                    txtBillSeries = txtBillSeries & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 2), "'", "''") & "'"
                End If

            Next
        End If

        ' The picker is closed only after all three grids have been read, since the lists come
        ' from its controls.
        SK_FrmCusparty.Close()


        ' Slot layout: 0 is the title tag, 1 the form, 2 the open connection, 3 and 4 the
        ' formatted dates, 5 and 6 the dates as strings, and 7 to 10 the four selection lists.
        DispStack = DispStack + 1
        ''**Key10
        DispRecord(DispStack, 0) = "Product Wise Report For Sales Man|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = cndReport
        DispRecord(DispStack, 3) = dt1
        DispRecord(DispStack, 4) = dt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cmbPcode
        DispRecord(DispStack, 8) = txtPname
        DispRecord(DispStack, 9) = txtHQtr
        DispRecord(DispStack, 10) = txtBillSeries

        ' Fills myform with the report from the quoted lists, which are ready for use inside SQL
        ' IN clauses.
        Call Sk_BillCollectionReport_250310(myform, constring, dt1, dt2, cdt1, cdt2, cmbPcode, txtPname, txtHQtr, txtBillSeries, LoginOperator)

        ' Key "1" holds the new stack position and key "2" the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cndReport.Close()
        Return retval11

' This cancel path closes the picker and the connection and returns without calling the report.
PrintEnds:
        SK_FrmCusparty.Close()
        cndReport.Close()
        Exit Function
    End Function

End Class
