' Lets the operator choose one of 22 register, summary, stock or outstanding reports, or takes the
' choice from rptname, and then runs the matching report routine and returns its result. When
' rptname is 0, the report captions are shown through Sk_LoadCusparty on the ADODB connection
' opened here. The selection grid on sk_frmcusparty is then scanned, and the first ticked row
' becomes a report number. The caller's grid, label and caption are cleared before any report
' runs. Each exit path closes the connection, which stays open while the chosen report executes.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports System.Math

Partial Public Class EvneVex

    ''' <summary>
    ''' A rptname from 1 to 22 skips the picker and goes straight to that report. A cancelled pick,
    ''' an empty pick or any other nonzero value returns Nothing. Only report 22 receives W_Pass and
    ''' WArea1.
    ''' </summary>
    Public Function Form11Registers(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal W_Pass As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal rptname As Integer = 0) ' As Boolean

        ' Because of On Error Resume Next, a statement that raises an error is skipped and the
        ' next one runs. A failed Open or grid read therefore falls through to the checks that
        ' follow rather than stopping the function.
        On Error Resume Next
        Dim W_Return As Integer
        Dim WRepType As String
        Dim WRepTitle As String
        Dim W_errorsave As New clsPmsErrorLog
        Dim Ocn As New ADODB.Connection

        Ocn.Open(constring)

        ' myform is late-bound, so mshflexgrid1, label3 and text are resolved at run time and must
        ' exist on whatever form is passed. Setting rows and cols to zero leaves the grid empty
        ' for the report to fill.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""

        Dim Prs As New ADODB.Recordset
        If rptname = 0 Then

            ' The captions after the "|SL|" prefix appear in the same order as the report numbers
            ' below. The first, SALE MONTHLY, maps to 1, and the twenty-second, STOCK REPORT TAX
            ' WISE PRODUCT DETAIL, maps to 22. Inserting or reordering a caption means renumbering
            ' both ElseIf chains to match.
            WRepType = "|SL|SALE MONTHLY,PURCHASE MONTHLY,CREDIT NOTE PARTY, CREDIT NOTE BILL,DEBIT NOTE BILL, MONEY RECEIPT, DAILY, COMPANY WISE SALE,PERMIT SALE, PERMIT PURCHASE,VAT INPUT OUTPUT REGISTER, CREDIT REG(P DIFF), DEBIT REG(P DIFF),DAILY SALE SUMMARY,MONTHLY SUMMARY,DATE WISE STOCK SUMMARY,STOCK SUMMARY TRANSACTED RATE WISE,PARTY WISE CS POINT,DATE WISE PRODUCT STOCK SUMMARY,SALE OUTSTANDING DUE DATE WISE,PURCHASE OUTSTANDING DUE DATE WISE,STOCK REPORT TAX WISE PRODUCT DETAIL"
            WRepTitle = "Select Invoice Type Report"

            ' This shows the list built from WRepType under the title WRepTitle, using the
            ' connection opened above. The outcome is read back afterwards only through
            ' sk_frmcusparty's reject checkbox and its grid.
            Call Sk_ModCusparty.Sk_LoadCusparty(WRepType, 1, "SELECT TYPE", "5500", "1", 2, Ocn, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, WRepTitle, "", "", False)
            ' When the reject box is checked, no report runs, and the function closes Ocn and
            ' returns Nothing.
            If sk_frmcusparty.cbCheckReject.Checked = True Then
                Form11Registers = Nothing
                If Ocn.State = ObjectStateEnum.adStateOpen Then Ocn.Close()
                Exit Function
            End If
            ' Choices are read from row 1 onward, so a grid with a single row holds nothing that
            ' could be ticked.
            If sk_frmcusparty.MSHFlexGrid1.Rows = 1 Then
                Form11Registers = Nothing
                If Ocn.State = ObjectStateEnum.adStateOpen Then Ocn.Close()
                Exit Function
            End If
            ' Column 1 of each data row is compared with 1, and the chain stops at the first
            ' match. For example, if rows 3 and 5 both hold 1, rptname becomes 3. If no row
            ' matches, rptname stays 0 and the final Else returns Nothing. With Option Strict Off,
            ' the cell text is converted so it can be compared with the number.
            If sk_frmcusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                rptname = 1
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                rptname = 2
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                rptname = 3
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
                rptname = 4
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
                rptname = 5
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(6, 1) = 1 Then
                rptname = 6
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(7, 1) = 1 Then
                rptname = 7
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(8, 1) = 1 Then
                rptname = 8
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(9, 1) = 1 Then
                rptname = 9
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(10, 1) = 1 Then
                rptname = 10
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(11, 1) = 1 Then
                rptname = 11
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(12, 1) = 1 Then
                rptname = 12
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(13, 1) = 1 Then
                rptname = 13
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(14, 1) = 1 Then
                rptname = 14
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(15, 1) = 1 Then
                rptname = 15
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(16, 1) = 1 Then
                rptname = 16
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(17, 1) = 1 Then
                rptname = 17
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(18, 1) = 1 Then
                rptname = 18
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(19, 1) = 1 Then
                rptname = 19
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(20, 1) = 1 Then
                rptname = 20
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(21, 1) = 1 Then
                rptname = 21
            ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(22, 1) = 1 Then
                rptname = 22

            End If

        End If


        ' Reports 1 to 21 each receive the same form, connection string, date switch, date range,
        ' display stack, record array and operator. Their last three arguments are always "", ""
        ' and 0. Report 22 instead receives W_Pass and WArea1 after the operator. Each routine's
        ' result is kept in W_Return.
        If rptname = 1 Then

            W_Return = Sk_SaleRegister_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)
        ElseIf rptname = 2 Then

            W_Return = Sk_PurchaseRegister_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 3 Then

            W_Return = Sk_PartyCreditRegister_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 4 Then

            W_Return = Sk_CreditNoteRegister_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 5 Then

            W_Return = Sk_DebitNoteRegister_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 6 Then

            W_Return = Sk_MoneyReceiptRegister_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 7 Then

            W_Return = Sk_CashDaybook_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 8 Then

            W_Return = Sk_CompanyWiseSaleRegister_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 9 Then

            W_Return = SaleRoadPermitRpt_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)
        ElseIf rptname = 10 Then

            W_Return = PurchaseRoadPermitRpt_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 11 Then

        ElseIf rptname = 12 Then

            W_Return = Sk_PartyProdCreditRegister_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 13 Then

            W_Return = Sk_PartyProdDebitRegister_NOV2009_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 14 Then

            W_Return = RG_DailySalesummary(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 15 Then

            W_Return = RG_MonthlySalesummary(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 16 Then

            W_Return = RG_StockDetailProductMonth_DateWise(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)


        ElseIf rptname = 17 Then

            W_Return = RG_StockSummaryTransactedRateWise(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)


        ElseIf rptname = 18 Then

            W_Return = RG_PartyWiseProductPointReport(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 19 Then

            W_Return = RG_DateWiseProductStock(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 20 Then

            W_Return = MR_Salesoutstanding(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)

        ElseIf rptname = 21 Then

            W_Return = MR_Purchaseoutstanding(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, "", "", 0)
        ElseIf rptname = 22 Then

            W_Return = RG_VatWise_ProductInputCredit_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, W_Pass, WArea1)

        Else
            ' Any rptname outside 1 to 22 reaches this branch and returns Nothing without calling
            ' a report.
            Form11Registers = Nothing
            If Ocn.State = ObjectStateEnum.adStateOpen Then Ocn.Close()
            Exit Function
        End If

        ' The chosen report's return value becomes the function's result. Ocn is closed only after
        ' the report has returned.
        Form11Registers = W_Return
        If Ocn.State = ObjectStateEnum.adStateOpen Then Ocn.Close()

    End Function


End Class
