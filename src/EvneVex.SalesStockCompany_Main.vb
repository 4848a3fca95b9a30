' Builds the company-wise sales and stock report: it settles the report date range, asks the user
' to pick a company and an invoice type through the shared Sk_LoadCusparty selection form, records
' the chosen parameters on a display stack, and hands them to SalesStockCompany to fill myform's
' grid. The dates live in the class fields cdt1 and cdt2, which the date dialog and the report
' call both use. The caller gets back retval11 holding the updated stack counter and record array.
Imports AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
Imports MSHierarchicalFlexGridLib.MSHFlexGrid
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Partial Public Class EvneVex

#Region "Sales Stock Company Report"

    ''' <summary>
    ''' Returns retval11, or Nothing when the user cancels or selects nothing; DispStack is passed
    ''' ByVal, so the caller sees the new stack height only through key "1" of the result.
    ''' </summary>
    Public Function SalesStockCompany_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) 'SalesStockCompanyReport
        ' Any failing statement is skipped silently, so a bad connection string or empty company
        ' table does not stop the flow.
        On Error Resume Next
        Dim i As Object

        Dim errlog As New clsPmsErrorLog
        Dim mycon As New ADODB.Connection
        mycon.Open(constring)

        ' The target grid is emptied first so a cancelled run leaves no stale rows.
        myform.mshflexgrid1.rows = 0
        Call myform.mshflexgrid1.set_cols(0)

        myform.label3.text = "" : myform.text = ""

        Dim com As String, companyslct As String = "", fromyearslct As String, toyearslct As String, message As String, partyudaycodes As String, partyudaynames As String
        Dim cnt As Double = 0, cntrec As Double, baccode As Double
        Dim ssql As String, rsreport As ADODB.Recordset, fromdate As String, autono As String, subtotal As Boolean
        Dim srch As String, partytr As String, ADate As String, TODate As String, ssql1 As String, ssqlpara As String, userssql As String, yearlyr As Boolean, Withtranfer As Boolean

        ' cdt1 and cdt2 are class fields shared with Sk_CallDateDialog and the report routine.
        cdt1 = cddt1 : cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rsdate As New ADODB.Recordset
            Dim dfromdate As Date, drptdate As Date
            Dim strQuery As String
            strQuery = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(strQuery, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing a Date to "12:00:00 AM" converts the string to the default Date value, so
            ' this catches dates that were never set; such dates fall back to the company's
            ' yearfrom/yearto.
            If Not IsDate(cdt1) Or Not IsDate(cdt2) Or cdt1 = "12:00:00 AM" Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsdate!yearfrom : cdt1.AddDays(-1) : cdt2 = rsdate!yearto : cdt1.AddDays(1)
                dfromdate = rsdate!yearfrom : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            rsdate.Close()

            ' A dialog result of 5 cancels the report; in this branch the dialog is always shown,
            ' while the other branch shows it only for unset dates.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or Not IsDate(cdt2) Or cdt1 = "12:00:00 AM" Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If
        End If

        ' Month-first text copies of the range are kept for the report call and the stack record.
        ADate = Format(cdt1, "MM/dd/yyyy")
        TODate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2
        Dim ButtonCaption As String
        ' Only parties with accounttype 2 are offered as companies, sorted by name then code.
        ssql = "select distinct party.pname ,party.pcode from party where party.accounttype=2 order by party.pname,party.pcode"

        ButtonCaption = "Select One-by-One Company Wise"
        Call Sk_LoadCusparty(ssql, 0, "Company Selection", 4000, 1, 2, mycon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ButtonCaption, "", "", False)


        ' The reject checkbox on the shared selection form means the user cancelled.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mycon.Close()
            Exit Function
        Else
            ' A grid row is selected when column 1 holds 1; column 3 holds the value kept in
            ' companyslct.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If companyslct = "" Then
                        companyslct = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        companyslct = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)

                    End If

                End If

            Next

            If companyslct = "" Then
                MsgBox("Please Select Company First !!!! ")
                mycon.Close()
                Exit Function
            End If

            SK_FrmCusparty.Close()


            ' The same selection form is reused in list mode to choose the invoice type.
            partytr = "|SL|Distribution,Transferout"
            ButtonCaption = "Select Invoice Type Report"
            Call Sk_LoadCusparty(partytr, 1, "Select Type", "1500", 1, 1, mycon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ButtonCaption, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                mycon.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
            Dim cntr As Integer = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    cntr = cntr + 1
                End If
            Next
            ' Batchin encodes which of the first two type rows are checked: row 1 only gives 1,
            ' row 2 only gives 2, both or neither give 3.
            Dim Batchin As Integer = 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    Batchin = 3
                Else
                    Batchin = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    Batchin = 2
                Else
                    Batchin = 3
                End If
            End If

            SK_FrmCusparty.Close()


            ' The new stack entry stores the title, form, connection string, dates and choices, so
            ' the report can be rebuilt later from DispRecord.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Company Wise Sales && Stock Report Analysis|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = ADate
            DispRecord(DispStack, 6) = TODate
            DispRecord(DispStack, 7) = CStr(Batchin)
            DispRecord(DispStack, 8) = companyslct

            Call SalesStockCompany(myform, constring, cdt1, cdt2, ADate, TODate, Batchin, companyslct, LoginOperator)
            ' retval11 is cleared before the two results are added under keys "1" and "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            mycon.Close()
            Return retval11
        End If
    End Function
#End Region

End Class
