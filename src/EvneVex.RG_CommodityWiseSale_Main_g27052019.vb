' Prepares and runs the sale HSN summary report. It settles the date range from the caller's dates
' or the company's financial year, then lets the user pick sale and transfer-out types in a
' selection form. Those ticks become a balance type, and the chosen parameters are pushed onto a
' display stack before RG_HSNSummary_g27052019 runs. The stack counter and record array are
' returned through retval11.
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports EvneVex.SK_ModGlobal
Imports EvneVex.Module1
Imports EvneVex.SK_ModCusparty
Imports EvneVex.sk_ModStockItem

Partial Public Class EvneVex
    Public Function RG_CommodityWiseSale_Main_g27052019(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Object, ByVal cddt1 As Object, ByVal cddt2 As Object, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As Object)
        ' A failing statement is skipped and execution continues with the next line.
        On Error Resume Next
        Dim sql
        Dim mcn As New adodb.Connection
        mcn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        cdt1 = cddt1
        cdt2 = cddt2

        ' with bookdate or not check
        If UseReportDateUniv = False Then
            Dim mrfs As New adodb.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            mrfs.Open(sql, mcn, 3)
            ' A date that fails IsDate or equals the midnight-only string counts as unset, so the
            ' company's yearfrom and yearto replace both bounds.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(mrfs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(mrfs.Fields("yearto").Value)
                cdt1.AddDays(1)
                'For Opening
                h_cdt1 = CDate(mrfs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            mrfs.Close()
            ' A dialog result of 5 abandons the report, closing the connection first.
            If (Sk_CallDateDialog(constring, 0) = 5) Then
                mcn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If (Sk_CallDateDialog(constring, 0) = 5) Then
                    mcn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim format1

        format1 = Format(cdt1, "MM/dd/yyyy")

        Dim format2
        format2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim source
        Dim grpinc
        Dim existsql

        sql = "|SL|SALE, TRANSEROUT"

        source = "SELECT TYPE"

        grpinc = "4000"
        existsql = "1"

        ' Loads the type selection form; its grid and reject box are read below before the form is
        ' closed.
        Sk_LoadCusparty(sql, 1, source, grpinc, existsql, 1, mcn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mcn.Close()
            Exit Function
        End If

        ' A grid holding only its header row has nothing to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            mcn.Close()
            Exit Function
        End If

        Dim BalType
        Dim strCusCode
        Dim strMulCus

        ' Column 1 holds 1 for a ticked row. Both rows ticked gives 3, only row 1 gives 1 and only
        ' row 2 gives 2; with neither ticked, BalType stays empty.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            BalType = 3 '3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            BalType = 1 '1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            BalType = 2 '2
        End If

        'Customer Popup 
        strCusCode = 0 'CUSTOMER CODE
        strMulCus = 0 'MULTIPLE CUSTOMER SELECTED CN
        SK_FrmCusparty.Close()

        mcn.Close()

        'Set Stack_Refer value
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sale HSN Summary Report|PMS|" & 5
        DispRecord(DispStack, 1) = myform 'Me
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(format1)
        DispRecord(DispStack, 4) = CStr(format2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(BalType)
        DispRecord(DispStack, 8) = CStr(strCusCode)
        DispRecord(DispStack, 9) = CStr(strMulCus)

        'call function.
        Call RG_HSNSummary_g27052019(myform, constring, format1, format2, cdt1, cdt2, BalType, strCusCode, strMulCus, LoginOperator)

        ' retval11 is cleared first, so it holds only this call's counter under key 1 and record
        ' array under key 2.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
End Class
