' Prepares and runs a sales report on the given form. It clears the form's grid and captions and
' settles a date range. When UseReportDateUniv is False, missing dates are filled from the company
' table's year columns and a date dialog is shown. It then asks for invoice types through
' SK_FrmCusparty and turns the choice into a code. A record of the run is pushed onto DispRecord
' before SK_SaleWithoutLrnoReport fills the form. DispStack and DispRecord are returned through
' retval11.
Imports Connection = ADODB.Connection
Imports Recordset = ADODB.Recordset
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex

    Function SK_SaleWithoutLrnoReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Because of this, a failing step, such as a missing company row or a failed conversion,
        ' falls through to the next line instead of stopping the report.
        On Error Resume Next

        Dim obj_ErrorLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The grid is emptied to zero rows and columns, so the report starts from a blank grid.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim mssql As String
        Dim cdt1s As String
        Dim cdt2s As String

        cdt1 = cddt1
        cdt2 = cddt2
        Dim rs As Recordset
        If UseReportDateUniv = False Then

            rs = New ADODB.Recordset
            mssql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(mssql, cn, 3)
            ' CHK3
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim mdate As Date = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            ' CHK3
            rs.Close()
            ' A result of 5 from the dialog closes the connection and ends the report without
            ' running it.
            Dim inputeddates = Sk_CallDateDialog(constring, 0)
            If inputeddates = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With report dates in use, the dialog appears only when either date is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                Dim inputeddates = Sk_CallDateDialog(constring, 0)
                If inputeddates = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If 'CHK ACCEPT AS ITS COMMON FOR ALL REPORTS

        ' These strings carry the range in MM/dd/yyyy form to the report and to the pushed record.
        cdt1s = Format(cdt1, "MM/dd/yyyy")
        cdt2s = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If

        Dim cvchtype As String
        Dim pass_sql_qry As String
        Dim headfield As String
        Dim headvalue As String
        Dim vbheadfield As String

        'INVOICE TYPE SELECTION
        cvchtype = "|SL|SALE,TRANSFEROUT"

        ' These values set up the SK_FrmCusparty selection screen shown below for the two invoice
        ' types.
        pass_sql_qry = "1"
        headfield = "3000"
        headvalue = "SELECT THE RANGE"
        vbheadfield = "Select Invoice Type Report"
        Call Sk_LoadCusparty(cvchtype, 1, headvalue, headfield, pass_sql_qry, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, vbheadfield, "", "", False)
        ' Checking the form's reject box ends the report before anything is pushed or run.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then

            Exit Function
        End If

        Dim retval1 As Integer

        ' Column 1 of rows 1 and 2 holds the two type flags. Both 1 or both 0 gives 3. Row 1 alone
        ' gives 1, and row 2 alone gives 2. For example, flags 0 and 1 give 2.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            retval1 = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                retval1 = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    retval1 = 2
                End If
            End If
        End If

        ' The new record stores the form, connection string, both date pairs and the type code.
        DispStack += 1
        DispRecord(DispStack, 0) = "OTHER REPORT-NOT HAVING LR REPORT|PMS|" & 3

        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = cdt1s
        DispRecord(DispStack, 6) = cdt2s
        DispRecord(DispStack, 7) = CStr(retval1)

        Call SK_SaleWithoutLrnoReport(myform, constring, cdt1, cdt2, cdt1s, cdt2s, retval1, LoginOperator)

        ' retval11 is cleared first, so it holds only this call's stack count and records.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
    End Function


End Class
