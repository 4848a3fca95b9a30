' Clears the report form, asks for dates when the shared cdt1 and cdt2 are unusable, then lets the
' user pick GST tax accounts. It records the run in the DispRecord stack, renders it through
' RG_VatWise_ProductInputCredit, and logs it. The stack and records are returned in retval11 for
' the caller.
Partial Public Class EvneVex

    ' TAX WISE PRODUCT INPUT CREDIT, launched from Form11Registers: asks the period and the tax
    ' accounts (GST tax plans), records the run and calls RG_VatWise_ProductInputCredit on the
    ' current file. W_Pass and WArea1 (password and folder of other year files) are taken for the
    ' caller's sake; the purchases are traced in the current file only. Returns retval11.
    Public Function RG_VatWise_ProductInputCredit_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal W_Pass As String = "", Optional ByVal WArea1 As String = "") As Object
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The grid and captions are blanked first, so a cancelled run leaves an empty form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        ' cdt1 and cdt2 are not declared here, so they are class-level values that the date dialog
        ' can change before they are read below.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Or IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
            If Sk_CallDateDialog(constring, 0) = DateButtonClick.CancelButton Then Return Nothing
        End If
        Dim dt1 As String = Format(cdt1, "MM/dd/yyyy")
        Dim dt2 As String = Format(cdt2, "MM/dd/yyyy")
        ' Only accounts that are tied to a tax plan and have a non-zero gsttype in
        ' taxplanstructure are offered.
        Sk_LoadCusparty("select distinct party.pname, party.pcode from (taxplan inner join party on taxplan.account=party.pcode) inner join taxplanstructure on party.pcode=taxplanstructure.accountno where taxplanstructure.gsttype<>0 order by party.pname", 0, "TAX ACCOUNT,CODE", "4000,1000", "1,1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Tax Account", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Return Nothing
        ' A grid holding only its header means there were no accounts to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Return Nothing
        Dim ptax As String = ""
        Dim all As String = ""
        Dim i As Integer
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            all = all & IIf(all = "", "", ",") & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
            ' Column 1 holds the tick and column 3 the account code; all collects every code,
            ' while ptax collects only the ticked ones.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then ptax = ptax & IIf(ptax = "", "", ",") & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
        Next
        ' When nothing is ticked, every listed account is used.
        If ptax = "" Then ptax = all
        SK_FrmCusparty.Close()
        cn.Close()
        cddt1 = cdt1
        cddt2 = cdt2
        ' The run is pushed as a new stack entry whose slots 1 to 8 hold the form, the connection
        ' string, the dates and the tax list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "TAX WISE PRODUCT INPUT CREDIT|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dt1
        DispRecord(DispStack, 4) = dt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = ptax
        DispRecord(DispStack, 8) = ""
        RG_VatWise_ProductInputCredit(myform, constring, dt1, dt2, cdt1, cdt2, ptax, "")
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        retval11.Clear()
        ' The updated stack position and records go back under keys "1" and "2", since the
        ' parameters are passed ByVal.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
