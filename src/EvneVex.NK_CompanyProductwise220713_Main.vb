' Asks for a date range and a set of parties, then runs one of two product-wise report routines on
' the result. The dates come from the caller, or from the company table's year bounds when they
' are unset, and a date dialog can cancel the run. The picked parties' grid values are joined into
' a comma-separated list. That list and the dates are pushed onto the display stack before the
' report call, and the stack index and records are returned through retval11.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports EvneVex.Industry.Library.DataLayer
Imports EvneVex.Industry.Library.Exceptions
Imports EvneVex.Industry.Common
Imports EvneVex.Industry.Library.FinanceConfig
Imports EvneVex.Industry.Library.Printing


Imports EvneVex.Industry.Library.MasterForms
Imports EvneVex.Industry.Library.ClassInfo
Imports EvneVex.Industry.Library
Imports System.Windows.Forms
Imports System

Imports EvneVex.Industry.Reports.UserReports
Partial Public Class EvneVex

    Function NK_CompanyProductwise220713_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution carries on with the next statement, so a
        ' failed open or query does not stop the routine.
        On Error Resume Next
        Dim j As Object
        Dim WithBatch As Boolean
        Dim cnt1 As Object
        Dim error_Renamed As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' Clears the host form's grid, label and caption before a new report is built into them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        WithBatch = False

        cdt1 = cddt1
        cdt2 = cddt2
        Dim FYear As Date
        Dim sqlstr, dtfrom, dtto, llprefix, rptcap As String
        Dim i, j1, SelConcount As Integer
        Dim llprejoinstring As String
        Dim rstcomp As ADODB.Recordset
        If Not UseReportDateUniv Then
            rstcomp = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rstcomp.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' An unset range, where either date is invalid or holds only midnight, falls back to
            ' the company table's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rstcomp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstcomp.Fields("yearto").Value
                cdt1.AddDays(1)
                FYear = rstcomp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rstcomp.Close()
            ' A return of 5 from the date dialog ends the run with no report and no stack entry.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If


        ' The MM/dd/yyyy text is placed between # delimiters in the SQL below and is also passed
        ' to the report routines.
        dtfrom = Format(cdt1, "MM/dd/yyyy")
        dtto = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' Lists each distinct party with a companyorder dated in the range, plus a 'BLANK' row
        ' with pcode 0, ordered by name.
        sqlstr = "SELECT DISTINCT(party.pname),party.pcode FROM (party RIGHT JOIN companyorder ON companyorder.pcode=party.pcode) WHERE companyorder.[DATE] between # " & dtfrom & "# and # " & dtto & "# union select 'BLANK' as pname,0 as pcode from companyorder order by pname"
        rptcap = "Select Party Wise Report"

        Sk_LoadCusparty(sqlstr, 0, "PARTY NAME,PCODE", "3000,2000", "1,1", 1, cn, 0, "", "Batchwise", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptcap, "", "", False)
        ' The reject checkbox on the picker form means the user cancelled the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            MsgBox("User has aborted report preparation!", MsgBoxStyle.Information, "Report Cancel")
            cn.Close()
            Exit Function
        End If

        ' Check1 chooses between the batch-wise report routine and the plain one.
        If SK_FrmCusparty.Check1.Checked = True Then
            WithBatch = True
        Else
            WithBatch = False
        End If
        Dim SelCount1 As Integer
        SelCount1 = 0
        ' The loops start at row 1, so a grid with a single row has nothing to pick and the run
        ' ends.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        ' A row counts as picked when column 1 holds 1, and its column 3 value is added to the
        ' list. For example, picked rows with 12 and 40 give "12,40".
        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                If llprejoinstring = "" Then
                    llprejoinstring = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    llprejoinstring = llprejoinstring & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If
                SelConcount = SelConcount + 1
                SelCount1 = SelCount1 + 1
            End If
        Next
        ' With nothing picked, every row's column 3 value is used, so all listed parties are
        ' reported.
        If SelCount1 = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If llprejoinstring = "" Then
                    llprejoinstring = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    llprejoinstring = llprejoinstring & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If
                SelConcount = SelConcount + 1
            Next
        End If
        SK_FrmCusparty.Close()
        If llprejoinstring = "" Then
            cn.Close()
            Exit Function
        End If


        cn.Close()

        ' The entry stores the form, connection string, both date formats and the party list,
        ' which are the inputs the report calls below receive.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Purchase Order Product Wise|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dtfrom
        DispRecord(DispStack, 4) = dtto
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = llprejoinstring


        If llprejoinstring = "" Then
            Exit Function
        End If

        If WithBatch = True Then
            NK_CompanyProductwise_withbtch(myform, constring, dtfrom, dtto, cdt1, cdt2, llprejoinstring, LoginOperator, RptMenuPath, RptLegend, letterformat)
        Else
            NK_CompanyProductwise220713(myform, constring, dtfrom, dtto, cdt1, cdt2, llprejoinstring, LoginOperator, RptMenuPath, RptLegend, letterformat)

        End If

        ' Key "1" holds the updated stack index and key "2" holds the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11


    End Function
End Class
