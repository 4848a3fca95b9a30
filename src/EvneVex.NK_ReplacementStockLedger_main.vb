' Runs a replacement stock ledger report. It settles the date range, lets the user pick products
' that have replacement movement, records the run on a display stack and hands off to the report
' builder. The range comes from the caller or, when those dates are unusable, from the company
' table's year bounds, and the date dialog can end the run. A picker is filled from a union of
' detail tables, and its checked rows and option grid become a comma-joined product list and
' flags. The same values are stored in DispRecord at a new stack level, and the depth and array
' are returned through retval11.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports ADODB
Imports System.Collections.Specialized
Imports EvneVex.clsPmsErrorLog
Imports EvneVex.Clsdbconnect
Imports EvneVex.smsclass

Partial Public Class EvneVex

#Region "NK_ReplacementStockLedger_main"
    Public Function NK_ReplacementStockLedger_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' Any runtime error moves on to the next statement, so a failed open, query or grid read
        ' lets the following steps run with whatever values they already hold.
        On Error Resume Next

        Dim k As New clsPmsErrorLog
        Dim Read_rs_com As New ADODB.Connection
        ' One ADODB connection serves both the fiscal-year query and the product picker, and it is
        ' closed before each exit below.
        Read_rs_com.Open(constring)
        ' Clears the caller's grid, label and caption before anything is loaded.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.Text = ""

        ' cdt1 and cdt2 are shared fields rather than locals, and they hold the working range from
        ' here on.
        cdt1 = cddt1
        cdt2 = cddt2
        ' With the universal report date off, the date dialog is always shown and the company year
        ' bounds fill in unusable dates; with it on, the dialog appears only for unusable dates.
        If UseReportDateUniv = False Then
            Dim Read_rs_company_fisdate As New ADODB.Recordset
            Dim yf1 As Date

            Dim qstring4 As String
            qstring4 = "SELECT yearfrom, yearto,prefix From company"
            Read_rs_company_fisdate.Open(qstring4, Read_rs_com, 3)
            ' A Date left at its default equals the time-only literal "12:00:00 AM", so this test
            ' catches a range the caller never set.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = Read_rs_company_fisdate("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Read_rs_company_fisdate("yearto").Value
                cdt1.AddDays(1)
                yf1 = Read_rs_company_fisdate("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Read_rs_company_fisdate.Close()
            Dim CallDateDlgResult As Integer
            CallDateDlgResult = Sk_CallDateDialog(constring, 0)
            ' A dialog result of 5 ends the run with the connection closed and nothing returned.
            If CallDateDlgResult = 5 Then
                Read_rs_com.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                Dim CallDateDlgResult As Integer
                CallDateDlgResult = Sk_CallDateDialog(constring, 0)
                If CallDateDlgResult = 5 Then
                    Read_rs_com.Close()
                    Exit Function
                End If
            End If
        End If
        Dim datepickervalue1 As String
        ' Both ends are formatted month-first, so 31 March 2024 becomes "03/31/2024". These
        ' strings and the Date values travel together to the report and into the stack record.
        datepickervalue1 = Format(cdt1, "MM/dd/yyyy")
        Dim datepickervalue2 As String
        datepickervalue2 = Format(cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments do not reach the caller.
        cddt1 = cdt1
        cddt2 = cdt2

        Dim sqlstring As String
        ' UNION drops duplicates, so a product found in several tables is listed once. Most
        ' branches require a positive replacement quantity, but the replace-in and replace-out
        ' detail tables count any line.
        sqlstring = "select product.pname,product.pno1 from product inner join saledetail on saledetail.pno1=product.pno1 where saledetail.repqty >0 union " &
                "select product.pname,product.pno1 from product inner join TRANSFERoutdetail on TRANSFERoutdetail.pno1=product.pno1 where transferoutdetail.repqty > 0 union " &
                "select product.pname,product.pno1 from product inner join purchasedetail on purchasedetail.pno1=product.pno1 where purchasedetail.qtyrepl >0 union " &
                "select product.pname,product.pno1 from product inner join TRANSFERindetail on TRANSFERindetail.pno1=product.pno1 where transferindetail.qtyrepl>0 union " &
                "select product.pname,product.pno1 from product inner join replaceindetail on  replaceindetail.pno1=product.pno1 union " &
                "select product.pname,product.pno1 from product inner join replaceoutdetail on  replaceoutdetail.pno1=product.pno1 union " &
                "select product.pname,product.pno1 from product inner join packdetail on product.pno1=packdetail.pno1 where packdetail.repqty>0"


        sqlstring = sqlstring & " union select product.pname,product.pno1 from product inner join sampledetail on product.pno1=sampledetail.pno1 where sampledetail.repqty>0"
        ' ORDER BY applies to the whole union, so the picker is sorted by product name.
        sqlstring = sqlstring & " order by product.pname"
        Dim HeadCaption As String
        Dim ColsWidth As String
        Dim ColsAlign As String
        Dim SkCallFrom As String
        Dim WindowCaption1 As String
        Dim IsdateFormatCol1 As String
        Dim IsdateFormatCol1Value As String
        Dim WindowCaption As String
        ' These strings configure the picker form, and the comma-separated heading, width and
        ' alignment values pair up by position.
        HeadCaption = "Product Name, Pno1"
        ColsWidth = "3000,1800"
        ColsAlign = "1,1"
        SkCallFrom = "INCLUDE WEIGHT, INCLUDE CASE"
        IsdateFormatCol1 = "SELECT TYPE"
        IsdateFormatCol1Value = "1"
        WindowCaption1 = "3000"
        WindowCaption = "Select Product Wise Report"
        Call Sk_LoadCusparty(sqlstring, 0, HeadCaption, ColsWidth, ColsAlign, 1, Read_rs_com, 0, "", "INCLUDE ALL TRANSACTION", SkCallFrom, 1, _
                             IsdateFormatCol1, WindowCaption1, IsdateFormatCol1Value, 1, Read_rs_com, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", _
                             0, 0, 0, 0, 0, 0, 0, False, WindowCaption, "", "", False)
        ' The picker form is read after the call returns, and a checked reject box ends the run
        ' with the connection closed.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Read_rs_com.Close()
        Else
            Dim i As Integer
            Dim y As Integer
            Dim Totalchecked As Integer
            Totalchecked = 0
            Dim compname As String
            ' A single row is only the header, so there is nothing to choose from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Read_rs_com.Close()
                Exit Function
            End If
            ' Column 1 holds the check flag and column 3 supplies the joined value. For example,
            ' checked rows whose column 3 holds A and C give "A,C".
            For y = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 1) = 1 Then
                    If compname = "" Then
                        compname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 3)
                    Else
                        compname = compname & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 3)
                    End If
                    i = i + 1
                    Totalchecked = Totalchecked + 1
                End If
            Next
            ' When nothing is checked, every listed row is taken, so an empty selection means all
            ' products.
            If Totalchecked = 0 Then
                For y = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If compname = "" Then
                        compname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 3)
                    Else
                        compname = compname & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 3)
                    End If
                    i = i + 1
                Next
            End If

            Dim OptionSubTitleIncludeWeight As Integer
            Dim OptionSubTitleIncludeCase As Integer
            Dim xyz As Integer
            If SK_FrmCusparty.Check1.Checked = True Then
                OptionSubTitleIncludeWeight = 1
            Else
                OptionSubTitleIncludeWeight = 0
            End If
            ' Row 1 of the second grid sets the include-case flag and row 2 sets xyz. Both stay 0
            ' when unchecked.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                OptionSubTitleIncludeCase = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                xyz = 1
            End If
            ' The options are read before the form closes because its grids are the source.
            Call SK_FrmCusparty.Close()
            Read_rs_com.Close()
            If compname = "" Then
                Exit Function
            End If


            ' DispStack is ByVal, so the caller sees the new depth only through the returned
            ' collection. DispRecord is an array, so writes into it reach the caller's array.
            DispStack = DispStack + 1
            ' Slot 0 holds the report tag, and slots 1 to 10 hold the values passed to the builder
            ' below, in the same order.
            DispRecord(DispStack, 0) = "REPLACEMENT STOCK LEDGER |PMS|" & 5

            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring

            DispRecord(DispStack, 3) = datepickervalue1
            DispRecord(DispStack, 4) = datepickervalue2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)


            DispRecord(DispStack, 7) = CStr(OptionSubTitleIncludeWeight)
            DispRecord(DispStack, 8) = compname
            DispRecord(DispStack, 9) = CStr(OptionSubTitleIncludeCase)
            DispRecord(DispStack, 10) = CStr(xyz)

            ' The operator, menu path, legend and letter format pass straight through to the
            ' builder without being stored on the stack.
            NK_ReplacementStockLedger_g160318(myform, constring, datepickervalue1, datepickervalue2, cdt1, cdt2, OptionSubTitleIncludeWeight, compname, OptionSubTitleIncludeCase, xyz, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            ' Keys "1" and "2" carry the stack depth and the record array back to the caller.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        End If

    End Function

#End Region

End Class
