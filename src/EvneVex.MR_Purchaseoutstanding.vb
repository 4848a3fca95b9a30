' Builds the purchase outstanding report for a date range and a set of suppliers, then hands the
' work to MR_Purchasegduereport to fill the form. It settles the period first, from the passed
' dates, the company year or a date dialog. It then lists the suppliers that have unpaid type-2
' purchases due in that period in a tick-box picker. The chosen supplier codes become a comma list
' that is passed on and also stored as a new DispRecord entry with the form, connection string and
' dates. DispStack and DispRecord come back to the caller through retval11.
Imports System.Drawing.Printing
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex
    Function MR_Purchaseoutstanding(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and execution goes on with the next one, so a bad
        ' connection or query shows up only as empty results.
        On Error Resume Next
        Dim tbmax As Integer
        Dim TbLookup As Integer
        Dim tbExtax As Integer
        Dim tbLabour As Integer
        Dim tbBudget As Integer
        Dim tbLcess As Integer
        Dim tbLed As Integer
        Dim tbDms As Integer
        Dim tbDcust As Integer

        Dim dbSk As New clsPmsErrorLog
        Dim txtsql, txtsql1, txtstring2, txtType, Txttype1, TxtItemCode, TxtParty, TxtChequeNo, TxtPartyName, TxtLorryNo, TxtBuilty, Txtpur, TxtBroker, TxtIACcode, TxtContAcc, TxtBcAcc, TxtLoan, TxtOP, txtitem, txtFcat, TxtLevy, TxtMcode, TxtSudCode, TxtMCode1, Txtsud1, TxtRoy, TxtEx, TxtDis, TxtTcode, TxtEav, TxtVakalatCode, TxtChequeNos, TxtBankName As String
        Dim txtGodown, TxtStockCode, TXtState, TXtLocation, TXtGroup, TxtCity, TxtSaleTypeDebit, TxtSaletypeCredit, TxtTermCodeDebit, TxtTermCodeCredit, txtdispatchFrom As String
        Dim TxtCgroup, TxtClocation, TxtCunit, TxtBalancePmt, TxtOpAc, TxtSubCode, txtSaletype, TxtNarr, TxtBank, TxtFile, CHKNode, Txttds, TxtCredit, TxtDebit, TxtCP, TxtGL As String 'for unit passing to trial balance report
        Dim TxtCGFilter, TxtClocFilter, TxtMainAc, TxtFirm As String

        Dim tbname, txtsql4, txtstring5, txtstring8, nodeCaption, dtFrom, Txtgrpcode, Txtaccode, txtgrp, bstyle As String
        Dim dtTo As Date
        Dim OKBtnClick As Boolean
        Dim AddColName As String
        Dim NarrTxt As String
        Dim NarrCond As String
        Dim LoginPmt As String
        Dim TxtPmtCompare As String
        Dim Year_IS As String


        Dim rsSk As ADODB.Recordset 'Stable Purpose

        Dim rsTemp1 As ADODB.Recordset

        'Variables For Generating CS AND PL Account
        Dim AccountCode As String
        Dim AccountName As String
        Dim Balancetype As String
        Dim AccountCategory As String
        Dim bstyle1 As String
        Dim TbStock As Integer
        Dim rssk2 As ADODB.Recordset
        Dim rsTemp As ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim rstemp2 As ADODB.Recordset
        Dim Rstemp3 As ADODB.Recordset 'testing for main ac.

        Dim nodeMData As String
        Dim SortFild As String
        Dim TbPmt As Integer
        Dim WillOpeningCharges As Boolean

        Dim i As Integer

        Dim Cn As New ADODB.Connection
        Dim sOldNew As String
        Dim NewTable As String, TxtNoOfYrs, TxtOldTable As String
        Dim OpDrCr As String
        Dim OpTot As Double


        Cn.Open(constring)
        ' Clears the grid and captions so nothing from an earlier report stays visible if this one
        ' exits early.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim TxtSno As Integer 'for hiding those acounts for which no movement has been done in current fin. year
        rsSk = New ADODB.Recordset

        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        Dim TbBill As Integer
        Dim TBDue As Integer
        Dim TBDisc As Integer
        Dim SSQL As String
        Dim TBPurchase As Integer
        ' When report dates are not shared across reports, the company's financial year is the
        ' fallback period.
        If UseReportDateUniv = False Then
            TBDisc = 0

            Dim rsFin As New ADODB.Recordset
            SSQL = "SELECT yearfrom, yearto,prefix From company"
            rsFin.Open(SSQL, Cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date equal to plain midnight (the default Date value) counts as not set, the same
            ' as an invalid date.
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                cdt1 = CType(rsFin.Fields("yearfrom").Value, Date)
                cdt1.AddDays(-1)
                cdt2 = CType(rsFin.Fields("yearto").Value, Date)
                cdt1.AddDays(+1)
                dtTo = CType(rsFin.Fields("yearfrom").Value, Date)
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2


            End If
            rsFin.Close()
            ' A dialog result of 5 abandons the report, so the connection is closed before
            ' leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function
        Else
            ' With shared report dates, the dialog appears only when the stored dates are missing
            ' or invalid.
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function
            End If
        End If

        Dim dtTo1 As String
        Dim dtFrom1 As String
        ' The dates are formatted month first for the # date literals below. dtTo1 holds the start
        ' date and dtFrom1 holds the end date.
        dtTo1 = Format(cdt1, "MM/dd/yyyy")
        dtFrom1 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        ' Lists each supplier once, and only if it has a type-2 purchase due in the range with at
        ' least 1 unit still unpaid. Int truncates the gap, so 0.75 left unpaid does not qualify.
        txtsql4 = "select distinct party.pname,party.pcode from purchase left join party on purchase.pcode=party.pcode " & _
                " where purchase.duedate between # " & dtTo1 & "# and # " & dtFrom1 & " # and int(purchase.gross-purchase.paid)> 0 and purchase.invoicetype=2 " & _
                "order by party.pname"
        txtstring2 = "SUPPLIER,CODE"
        txtstring5 = "2500,800"
        txtstring8 = "1,1"
        nodeCaption = "Select Supplier Wise Report"
        ' Shows the supplier picker with a supplier column and a code column, 2500 and 800 wide.
        Call Sk_LoadCusparty(txtsql4, 0, txtstring2, txtstring5, txtstring8, 1, Cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, nodeCaption, "", "", False)
        ' Rejecting the picker cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_FrmCusparty.Close() : Cn.Close() : Exit Function
        ' A grid with a single row holds only the header, so no supplier has anything outstanding.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            Cn.Close()
            Exit Function
        Else
            Dim j As Object
            Dim rowcount As Integer = 0
            ' The list starts with "0", so each code is added after a comma. For example, ticking
            ' codes 12 and 15 gives "0,12,15".
            txtsql1 = "0"
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Column 1 holds the tick flag (1 means ticked) and column 3 holds the supplier
                ' code.
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1)) = 1 Then
                    If txtsql1 = "" Then
                        txtsql1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        txtsql1 = txtsql1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    TbPmt = TbPmt + 1
                    rowcount = rowcount + 1
                End If
            Next j
            ' When nothing is ticked, every unticked row is added instead, so the report covers
            ' all listed suppliers.
            If rowcount = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1)) = 0 Then
                        If txtsql1 = "" Then
                            txtsql1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        Else
                            txtsql1 = txtsql1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        End If
                    End If
                Next j
            End If


        End If


        SK_FrmCusparty.Close()

        ' Pushes a new entry onto the display stack so that this report's settings can be reached
        ' again later.
        DispStack = DispStack + 1

        ' The caption, module tag and number are joined with "|" into a single field.
        DispRecord(DispStack, 0) = "Purchase Outstanding Report" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dtTo1
        DispRecord(DispStack, 4) = dtFrom1
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = txtsql1

        ' The start and end dates are passed both as formatted strings and as Date values,
        ' together with the code list.
        Call MR_Purchasegduereport(myform, constring, dtTo1, dtFrom1, cdt1, cdt2, txtsql1, LoginOperator)

        ' The stack depth is returned under key "1" and the record array under key "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Cn.Close()

        MR_Purchaseoutstanding = retval11

        Exit Function


    End Function


End Class
