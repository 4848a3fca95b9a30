' The MIS Reports entries from MultipleYearSaleReportComp to ProductWiseDebitNoteRegister, run from the menu.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class MultiYearSaleToDebitNoteRegisterTests
    Private ReadOnly Year As Action(Of Form) = Period(#4/1/2024#, #3/31/2025#)

    ' The multi-year reports list the years from the company list (birthdaychallandebit.sql: this year's file); none ticked = this year alone.
    <Test>
    Public Sub MultipleYearSaleReportComp()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "SK_MultipleYearSaleReportComp_090210_Main", Pick(), Year, Pick()))
        Assert.That(rows, Has.Some.Matches("^PARACETAMOL 500 TAB\t0\t0.00\t90\t1800\t50\t1000\t.*\t140\t2800$"))
        Assert.That(rows, Has.Some.Matches("^COMPANY TOTAL\t0\t0.00\t80\t2280.00\t25\t900.00\t.*\t105\t3180.00$"))
        Assert.That(rows, Has.Some.Matches("^TOTAL\t0\t0.00\t190\t5080.00\t120\t4360.00\t.*\t310\t9440.00$"))
    End Sub

    ' A year whose file is missing is left out: ticking this year's file counts it once more, not twice.
    <Test>
    Public Sub MultipleYearSaleReportCompMissingYear()
        Dim rows = Cells(RunEntryOn("missingyear", "SK_MultipleYearSaleReportComp_090210_Main", Pick("EVNEVEX TEST DISTRIBUTORS"), Year, Pick()))
        Assert.That(rows, Has.Some.Matches("^TOTAL\t.*\t620\t18880.00$"))
    End Sub

    ' By group, with the company ALPHA LABS and the group TABLETS ticked: only ALPHA LABS' tablets are listed.
    <Test>
    Public Sub MultipleYearSaleReportCompByGroup()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "SK_MultipleYearSaleReportComp_090210_Main", Pick(), Year, Pick("ALPHA LABS", "GROUP BY GROUP"), Pick("TABLETS")))
        Assert.That(rows, Has.Some.Matches("^PARACETAMOL 500 TAB\t0\t0.00\t90\t1800\t50\t1000\t.*\t140\t2800$"))
        Assert.That(rows, Has.None.Contains("VITAMIN C TAB").And.None.Contains("AMOXYCILLIN 250 CAP"))
    End Sub

    ' A period from January (tests/data/extra/febsale.sql) lies in the calendar year after the year's start: only the
    ' sale of 12/02/25 is in it.
    <TestCase("SK_MultipleYearSaleReportComp_090210_Main", "^ALPHA LABS\t10\t200$")>
    <TestCase("SK_MultipleYearSaleReportHqr_090210_Main", "^KOCHI\t10\t200\t10\t200$")>
    Public Sub MultipleYearSaleReportFromJanuary(ByVal routine As String, ByVal row As String)
        Dim rows = Cells(RunEntryOn("febsale", routine, Pick(), Period(#1/1/2025#, #3/31/2025#), Pick("ONLY HEAD-QTR SUMMARY")))
        Assert.That(rows, Has.Some.Matches(row))
    End Sub

    <Test>
    Public Sub MultipleYearSaleReportHqr()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "SK_MultipleYearSaleReportHqr_090210_Main", Pick(), Year, Pick()))
        Assert.That(rows, Has.Some.Matches("^HQR TOTAL\t0\t0.00\t125\t3680.00\t80\t2500.00\t.*\t205\t6180.00$"))
        Assert.That(rows, Has.Some.Matches("^HQR TOTAL\t0\t0.00\t65\t1400.00\t40\t1860.00\t.*\t105\t3260.00$"))
        Assert.That(rows, Has.Some.Matches("^TOTAL\t0\t0.00\t190\t5080.00\t120\t4360.00\t.*\t310\t9440.00$"))
    End Sub

    ' This year's file ticked as a second year: each party's two rows merge into one that keeps its HQ and phone.
    <Test>
    Public Sub MultipleYearSaleReportHqrParty()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "SK_MultipleYearSaleReportHqrParty_090210_main", Pick("EVNEVEX TEST DISTRIBUTORS"), Year, Pick()))
        Assert.That(rows, Has.Some.Matches("^CITY MEDICALS\tKOCHI\t0484-200301\t0\t0.00\t140\t4000.00\t160\t5000.00\t.*\t300\t9000\t"))
        Assert.That(rows, Has.Some.Matches("^TOTAL : \t\t\t0\t0.00\t380\t10160.00\t240\t8720.00\t.*\t620\t18880\t"))
    End Sub

    ' By period (MONTHLY BREAK UP unticked), this year alone: each HQ's quantity and amount under the year's column.
    <Test>
    Public Sub MultipleYearSaleReportHqrPartyPeriod()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "SK_MultipleYearSaleReportHqrParty_090210_main", Pick(), Year, Pick("ONLY HQtr SUMMARY")))
        Assert.That(rows, Has.Some.EqualTo("KOCHI" & vbTab & "205" & vbTab & "6180"))
    End Sub

    ' By period with a second year's file: the layout has no HQ or phone column, so no phone lands among the figures.
    <Test>
    Public Sub MultipleYearSaleReportHqrPartyPeriodTwoYears()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "SK_MultipleYearSaleReportHqrParty_090210_main", Pick("EVNEVEX TEST DISTRIBUTORS"), Year, Pick("ONLY HQtr SUMMARY")))
        Assert.That(rows, Has.None.Contains("0484-200302"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL : " & vbTab & "620" & vbTab & "18880.00"))
    End Sub

    <Test>
    Public Sub OrderinBillwise()
        Dim rows = Cells(RunEntry("NK_OrderinBillwise210713_Main", Year, Pick()))
        Assert.That(rows, Has.Some.EqualTo(vbTab & "CITY MEDICALS" & New String(CChar(vbTab), 8)))
        Assert.That(rows, Has.Some.StartsWith("1" & vbTab & "03/05/24" & vbTab & "2" & vbTab & "2500.00" & vbTab & "0.00" & vbTab & "2500.00" & vbTab & "MONTHLY ORDER"))
        Assert.That(rows, Has.Some.StartsWith(vbTab & "G TOTAL : 1" & vbTab & vbTab & "2500.00" & vbTab & "0.00" & vbTab & "2500.00"))
    End Sub

    <Test>
    Public Sub OrderinProductwise()
        Dim rows = Cells(RunEntry("NK_OrderinProductwise220713_Main", Year, Pick()))
        Assert.That(rows, Has.Some.EqualTo("PARACETAMOL 500 TAB" & vbTab & "100.0" & vbTab & "0.0" & vbTab & "2000.00"))
        Assert.That(rows, Has.Some.EqualTo("AMOXYCILLIN 250 CAP" & vbTab & "10.0" & vbTab & "0.0" & vbTab & "500.00"))
        Assert.That(rows, Has.Some.EqualTo("G TOTAL : 2" & vbTab & "110.0" & vbTab & "0.0" & vbTab & "2500.00"))
    End Sub

    <Test>
    Public Sub OutletTraker()
        Dim rows = Cells(RunEntry("as_OutletTraker_290712_Main", Year, Pick()))
        Assert.That(rows, Has.Some.Matches("^CITY MEDICALS\t0.00\t0.00\t.*SALE-1001\t06/05/24\t2000.00\t.*SALE-1005\t18/06/24\t2500.00"))
        Assert.That(rows, Has.Some.Matches("^SUN AGENCIES\t.*SALE-1004\t05/06/24\t960.00"))
        Dim total = rows.Single(Function(r) r.StartsWith("G TOTAL : "))
        Assert.That(total, Does.Contain(vbTab & "1" & vbTab & vbTab & "2000.00" & vbTab & "1" & vbTab & vbTab & "1680.00" & vbTab & "2" & vbTab & vbTab & "1400.00" & vbTab & "0" & vbTab & vbTab & "0.00" & vbTab & "2" & vbTab & vbTab & "1860.00"))
    End Sub

    ' The year's last day gets a week column: transfer 6301 (toutlastday) of 31/03/25 is listed.
    <Test>
    Public Sub OutletTrakerLastDay()
        Dim rows = Cells(RunEntryOn("toutlastday", "as_OutletTraker_290712_Main", Year, Pick("Distribution", "TransferOut")))
        Assert.That(rows, Has.Some.Matches("^CITY MEDICALS\t.*TOUT-6301\t31/03/25\t200.00"))
    End Sub

    ' A sale and a transfer of the same amount in the months before (lastmonthtout.sql) both count.
    <Test>
    Public Sub OutletTrakerSaleAndTransfer()
        Dim rows = Cells(RunEntryOn("lastmonthtout", "as_OutletTraker_290712_Main", Period(#6/1/2024#, #3/31/2025#), Pick("Distribution", "TransferOut")))
        Assert.That(rows, Has.Some.StartsWith("CITY MEDICALS" & vbTab & "1333.33" & vbTab & "4000.00"))
    End Sub

    <Test>
    Public Sub PartyCompReport()
        Dim rows = Cells(RunEntry("SK_PartyCompReport_Main", Year, Pick(), Pick()))
        Assert.That(rows(0), [Is].EqualTo("PARTY NAME" & vbTab & "ALPHA LABS" & vbTab & "BETA PHARMA" & vbTab & "GAMMA HEALTH" & vbTab & "TOTAL"))
        Assert.That(rows, Has.Some.EqualTo("NEW HEALTH STORES" & vbTab & "800.00" & vbTab & "600.00" & vbTab & "0.00" & vbTab & "1400.00"))
        Assert.That(rows, Has.Some.EqualTo("GRAND TOTAL : " & vbTab & "5300.00" & vbTab & "3180.00" & vbTab & "960.00" & vbTab & "9440.00"))
    End Sub

    <Test>
    Public Sub PartyPurchTranSferInReport()
        Dim rows = Cells(RunEntry("SK_PartyPurchTranSferInReport_Main", Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("BETA PHARMA" & vbTab & "SIPCOT, " & vbTab & vbTab & "PUR-2" & vbTab & "BP/55" & vbTab & "03/06/24" & vbTab & "01/06/24" & vbTab & "COUGH SYRUP 100ML" & vbTab & "3" & vbTab & "150" & vbTab & "4200.00"))
        Assert.That(rows, Has.Some.Matches("^\t\tGRAND TOTAL : \t+550\t13000.00\t0.00\t13000.00\t0.00\t0.00\t0.00\t13000.00$"))
    End Sub

    <Test>
    Public Sub PartySaleTranSferOutReport()
        Dim rows = Cells(RunEntry("SK_PartySaleTranSferOutReport_Main", Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("SUN AGENCIES" & vbTab & "WEST MASI STREET, " & vbTab & vbTab & "SALE-1004" & vbTab & "05/06/24" & vbTab & "COUGH SYRUP 100ML"))
        Assert.That(rows, Has.Some.Matches("^\t\tINV TOTAL : \t+80\t2500.00\t0.00\t2500.00\t"))
        Assert.That(rows, Has.Some.Matches("^\t\tGRAND TOTAL : \t+310\t9440.00\t0.00\t9440.00\t0.00\t0.00\t0.00\t9440.00$"))
    End Sub

    ' June 2024 (a day up to 12 first, read day-first): the June bills only, not May's SALE-1001;
    ' bill 35001 (dupline.sql) holds the same line twice and both count with both types ticked.
    <Test>
    Public Sub PartySaleTranSferOutReportJune()
        Dim rows = Cells(RunEntryOn("dupline", "SK_PartySaleTranSferOutReport_Main", Period(#6/1/2024#, #6/30/2024#), Pick("Sale", "Transferout")))
        Assert.That(rows, Has.None.Contains("SALE-1001"))
        Assert.That(rows, Has.Some.Matches("^\t\tINV TOTAL : \t+20\t400.00\t"))
    End Sub

    <Test>
    Public Sub PartySummaryReport()
        Dim rows = Cells(RunEntry("SK_PartySummaryReport_Main", Year, Pick()))
        Assert.That(rows, Has.Some.EqualTo("MRT-1" & vbTab & "10/06/24" & vbTab & vbTab & vbTab & vbTab & "1000.00"))
        Assert.That(rows, Has.Some.EqualTo("CDT-1" & vbTab & "12/06/24" & vbTab & vbTab & vbTab & "180.00" & vbTab))
        Assert.That(rows, Has.Some.EqualTo("GRAND TOTAL : " & vbTab & vbTab & "9440.00" & vbTab & "0.00" & vbTab & "180.00" & vbTab & "2400.00"))
    End Sub

    <Test>
    Public Sub ProductStockReport()
        Dim rows = Cells(RunEntry("SK_ProductStockReport_Main", Year, Pick()))
        Assert.That(rows, Has.Some.Matches("^COUGH SYRUP 100ML\t100\t2800.00\t0\t150\t0\t5\t.*\t55\t.*\t200\t5600.00$"))
        Assert.That(rows, Has.Some.Matches("^GRAND TOTAL : \t\t15100.00\t+20895.00$"))
    End Sub

    ' COUGH SYRUP 100ML's only batch entered on the year's last day (tests/data/extra/latebatch.sql): it has no rate, so its
    ' amounts are 0, not the rate of the product above it.
    <Test>
    Public Sub ProductStockReportNoRate()
        Dim rows = Cells(RunEntryOn("latebatch", "SK_ProductStockReport_Main", Year, Pick()))
        Assert.That(rows, Has.Some.Matches("^COUGH SYRUP 100ML\t100\t0.00\t.*\t200\t0.00$"))
    End Sub

    ' Asked by Args_SK_ProductStockReport_g221218 as the Transacted Products entry asks: the same report.
    <Test>
    Public Sub ProductStockReportComparative()
        Dim rows = Cells(RunEntry("SK_ProductStockReport_g221218", Year, Pick()))
        Assert.That(rows, Has.Some.Matches("^PARACETAMOL 500 TAB\t100\t1500.00\t0\t200\t.*\t145\t.*\t155\t2325.00$"))
        Assert.That(rows, Has.Some.Matches("^GRAND TOTAL : \t\t15100.00\t+20895.00$"))
    End Sub

    ' Credit register, the sale-return type ticked: the credit note's line with its rates.
    <Test>
    Public Sub PartyProdCreditRegister()
        Dim rows = Cells(RunEntry("Sk_PartyProdCreditRegister_NOV2009_g25022019", Year, Pick("SALES RETURN")))
        Assert.That(rows, Has.Some.EqualTo("LIFE CARE PHARMACY" & vbTab & "CDT-1" & vbTab & "12/06/24" & vbTab & "COUGH SYRUP 100ML" & vbTab & "5" & vbTab & "36.00" & vbTab & "36.00" & vbTab & "0.00" & vbTab & "180.00" & vbTab & "SALES RET"))
    End Sub

    <Test>
    Public Sub PrepairReportBillSalesmanWise()
        Dim rows = Cells(RunEntry("AS_PrepairReport_041211", Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("18/06/24" & vbTab & "SALE-1005" & vbTab & "CITY MEDICALS" & vbTab & "KOCHI" & vbTab & "2500.00"))
        Assert.That(rows, Has.Some.StartsWith("SM TOTAL : 2" & vbTab & vbTab & vbTab & vbTab & "3260.00"))
        Assert.That(rows, Has.Some.StartsWith("GRAND TOTAL : 2" & vbTab & vbTab & vbTab & vbTab & "9440.00"))
    End Sub

    ' A product is listed when its rate over the period's months is below its rate over twelve: a 14-month period.
    <Test>
    Public Sub NonMvngStkReportVolVal()
        Dim rows = Cells(RunEntry("nk_NonMvngStkReportVolVal", Period(#4/1/2024#, #5/31/2025#), Pick()))
        Assert.That(rows, Has.Some.StartsWith("4" & vbTab & "PARACETAMOL 500 TAB" & vbTab & vbTab & "145" & vbTab & "12.08" & vbTab & "10.36" & vbTab & vbTab & "0" & vbTab & "95" & vbTab & "2" & vbTab & "50" & vbTab & "1"))
        Assert.That(rows, Has.Exactly(1).Contains(vbTab & "AMOXYCILLIN 250 CAP" & vbTab & vbTab & "52" & vbTab))
    End Sub

    ' Birth and important days (birthdaychallandebit.sql) within 30 days from the period's start; the age depends on today, so it is not asserted.
    <Test>
    Public Sub PartyBirthDateAndImportantDateReport()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "As_PartyBirthDateAndImportantDateReport_040611_MAIN", Year, Pick("IN 30 DAYS FROM 01/04/24")))
        Assert.That(rows, Has.Some.Matches("^03/04\t\t\d+\tCITY MEDICALS\t.*\tKOCHI\tKERALA\t.*\t03/04/80\t$"))
        Assert.That(rows, Has.Some.Matches("^\t20/04\t\d*\tSUN AGENCIES\t.*\t20/04/15$"))
    End Sub

    ' The salesman in service (birthdaychallandebit.sql) in April 2025: his load less his sale, product by product.
    <Test>
    Public Sub ProductChallan()
        Dim report = RunEntryOn("birthdaychallandebit", "ProductChallan_MAIN", Period(#4/1/2025#, #4/30/2025#), Pick("ANIL MENON"))
        Dim rows = Cells(report)
        Assert.That(report.Label3.Text, Does.StartWith("SalesMan Wise Challan ANIL MENON As On  30/04/25"))
        Assert.That(rows, Has.Some.EqualTo("PARACETAMOL 500 TAB" & vbTab & vbTab & "60" & vbTab & "42" & vbTab & "18"))
        Assert.That(rows, Has.Some.EqualTo("COUGH SYRUP 100ML" & vbTab & vbTab & "10" & vbTab & "0" & vbTab & "10"))
    End Sub

    ' Road challan of the same salesman: issued 60, sold 42 (boxes-units), sale amount 840.
    <Test>
    Public Sub ProductLedgerBySalesManTime()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "ProductLedgerBySalesMan_Time_Main_Original", Period(#4/1/2025#, #4/30/2025#), Pick("ANIL MENON"), Pick()))
        Assert.That(rows, Has.Some.StartsWith("PARACETAMOL 500 TAB" & vbTab & "840.00" & vbTab & "0-60" & vbTab & "0-18" & vbTab & "0-42" & vbTab & "0-18" & vbTab & "25.00"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL : " & vbTab & "840.00"))
    End Sub

    ' A product with no units a case (nocaseprod.sql) after one of 100 a case: its 30 issued show as 30 cases of one, not as the other's 0-30.
    <Test>
    Public Sub ProductLedgerBySalesManTimeNoCase()
        Dim rows = Cells(RunEntryOn("nocaseprod", "ProductLedgerBySalesMan_Time_Main_Original", Period(#4/1/2025#, #4/30/2025#), Pick("VINOD NAIR"), Pick()))
        Assert.That(rows, Has.Some.StartsWith("ZINC TAB" & vbTab & "100.00" & vbTab & "30-0" & vbTab & "20-0" & vbTab & "10-0"))
    End Sub

    ' The invoice type dialog answered with neither type ticked.
    Private Shared Function NoInvoiceType() As Action(Of Form)
        Return Sub(f As Form)
                   DirectCast(f, SK_FrmCuspartyForm).MSHFlexGrid1.set_TextMatrix(1, 1, "0")
                   Pick()(f)
               End Sub
    End Function

    ' Use Ready Stock ticked and neither invoice type: the products come from the union of the order, sale and transfer lists; issued 60.
    <Test>
    Public Sub ProductLedgerBySalesManTimeReadyStock()
        Dim ready As Action(Of Form) = Sub(f As Form)
                                           DirectCast(f, SK_FrmCuspartyForm).Check1.Checked = True
                                           Pick("ANIL MENON")(f)
                                       End Sub
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "ProductLedgerBySalesMan_Time_Main_Original", Period(#4/1/2025#, #4/30/2025#), ready, NoInvoiceType()))
        Assert.That(rows, Has.Some.StartsWith("PARACETAMOL 500 TAB" & vbTab & "0" & vbTab & "0" & vbTab & "0-60"))
    End Sub

    ' The later entry with neither invoice type ticked: its transfer-out part has the sale part's columns, so the
    ' ledger runs as for a sale (issued 60, sold 42).
    <Test>
    Public Sub ProductLedgerBySalesManTimeMainNoType()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "ProductLedgerBySalesMan_Time_Main", Period(#4/1/2025#, #4/30/2025#), Pick("ANIL MENON"), NoInvoiceType()))
        Assert.That(rows, Has.Some.StartsWith("PARACETAMOL 500 TAB" & vbTab & "840.00" & vbTab & "0-60" & vbTab & "0-18" & vbTab & "0-42"))
    End Sub

    ' Debit note 4001 (birthdaychallandebit.sql, April 2025) returned to BETA PHARMA.
    <Test>
    Public Sub ProductWiseReturnSupplier()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN", Period(#4/1/2025#, #4/30/2025#), Pick()))
        Assert.That(rows, Has.Some.EqualTo(vbTab & "BETA PHARMA" & New String(CChar(vbTab), 6)))
        Assert.That(rows, Has.Some.EqualTo("3" & vbTab & "COUGH SYRUP 100ML" & vbTab & "5" & vbTab & "0.00" & vbTab & "0" & vbTab & "5.00" & vbTab & "0" & vbTab & "5"))
        Assert.That(rows, Has.Some.EqualTo("4" & vbTab & "VITAMIN C TAB" & vbTab & vbTab & "3" & vbTab & "0" & vbTab & "3.00" & vbTab & "0" & vbTab & "3"))
    End Sub

    ' Purchase and transfer-in replace 2 each of the 5 returned (rplunion.sql): 4 replaced, 1 left.
    <Test>
    Public Sub ProductWiseReturnSupplierEqualReplacements()
        Dim rows = Cells(RunEntryOn("rplunion", "NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN", Period(#5/1/2025#, #5/31/2025#), Pick("PURCHASE", "TRANSFER IN")))
        Assert.That(rows, Has.Some.EqualTo("3" & vbTab & "COUGH SYRUP 100ML" & vbTab & "5" & vbTab & "0.00" & vbTab & "0" & vbTab & "5.00" & vbTab & "4" & vbTab & "1"))
    End Sub

    ' Both debit note registers group the same note by kind; the price difference line is left out.
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN", "G TOTAL : 1")>
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN_G140318", "GRAND TOTAL : 1")>
    Public Sub ProductWiseDebitNoteRegister(ByVal routine As String, ByVal total As String)
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", routine, Period(#4/1/2025#, #4/30/2025#), Pick(), Pick()))
        Assert.That(rows, Has.Some.EqualTo("VITAMIN C TAB" & vbTab & "P004" & vbTab & "V4A" & vbTab & "3" & vbTab & "0" & vbTab & "54.00"))
        Assert.That(rows, Has.Some.EqualTo("COUGH SYRUP 100ML" & vbTab & "P003" & vbTab & "C3A" & vbTab & "5" & vbTab & "0" & vbTab & "140.00"))
        Assert.That(rows, Has.Some.EqualTo(total & vbTab & vbTab & vbTab & "8" & vbTab & "0" & vbTab & "194.00"))
    End Sub

    ' Two equal purchase return lines of one bill (purretdup.sql) are both counted, in every layout; grouped by
    ' invoice, both lines are listed and their status subtotal carries their tax.
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN", "COMPANY WISE", "")>
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN", "SUPPLIER WISE", "")>
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN_G140318", "COMPANY WISE", "")>
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN_G140318", "SUPPLIER WISE", "")>
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN", "COMPANY WISE", "GROUP BY INVOICE")>
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN", "SUPPLIER WISE", "GROUP BY INVOICE")>
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN_G140318", "COMPANY WISE", "GROUP BY INVOICE")>
    <TestCase("AS_ProductWiseDebitNoteRegister_090311_MAIN_G140318", "SUPPLIER WISE", "GROUP BY INVOICE")>
    Public Sub DebitNoteRegisterEqualReturnLines(ByVal routine As String, ByVal layout As String, ByVal grouping As String)
        Dim rows = Cells(RunEntryOn("purretdup", routine, Period(#4/1/2025#, #4/30/2025#), Pick(layout, "INCLUDE PURCHASE RETURN"), If(grouping = "", Pick(), Pick(grouping))))
        If grouping = "" Then
            Assert.That(rows, Has.Some.EqualTo("COUGH SYRUP 100ML" & vbTab & "P003" & vbTab & "C3A" & vbTab & "4" & vbTab & "0" & vbTab & "112.00"))
        Else
            Assert.That(rows.Where(Function(r) r.StartsWith("COUGH SYRUP 100ML" & vbTab)).Count(), [Is].EqualTo(2))
            Assert.That(rows, Has.Some.Matches("^TOTAL PURCHASE RETURN : 2\t+4\t\t112\.00\t\t\t\t10\.00\t"))
        End If
    End Sub

    ' Production 4001 under plan PLAN-4001 (birthdaychallandebit.sql, April 2025); the two versions of each report take the same path.
    <TestCase("ProcessingReportDateWise_MAIN")>
    <TestCase("ProcessingReportDateWise_MAIN_g190318")>
    Public Sub ProcessingReportDateWise(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", routine, Period(#4/1/2025#, #4/30/2025#), Pick()))
        Assert.That(rows, Has.Some.Matches("^PRC-4001\t08/04/25\tPLAN-4001\tB4001\t04/2025\t.*\t0\t\t20\tTEST BATCH\t$"))
        Assert.That(rows, Has.Some.StartsWith("Total-1"))
    End Sub

    ' A plan whose name holds an apostrophe (quoteplan.sql).
    <TestCase("ProcessingReportDateWise_MAIN")>
    <TestCase("ProcessingReportDateWise_MAIN_g190318")>
    Public Sub ProcessingReportDateWiseQuotePlan(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("quoteplan", routine, Period(#4/1/2025#, #4/30/2025#), Pick()))
        Assert.That(rows, Has.Some.StartsWith("PRC-4002" & vbTab & "08/04/25" & vbTab & "O'NEIL PLAN"))
    End Sub

    ' The report's entry goes on the display stack as a new top.
    <Test>
    Public Sub ProcessingReportDateWiseStack()
        RunEntryOn("birthdaychallandebit", "ProcessingReportDateWise_MAIN_g190318", Period(#4/1/2025#, #4/30/2025#), Pick())
        Assert.That(Module1.DispStack, [Is].EqualTo(1))
        Assert.That(Module1.DispRecord(1, 0), [Is].EqualTo("Production Report Date Wise"))
    End Sub

    <TestCase("ProcessingReportDateWiseProduct_MAIN")>
    <TestCase("ProcessingReportDateWiseProduct_MAIN_g170318")>
    Public Sub ProcessingReportDateWiseProduct(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", routine, Period(#4/1/2025#, #4/30/2025#), Pick("PLAN-4001")))
        Assert.That(rows, Has.Some.EqualTo("3" & vbTab & "COUGH SYRUP 100ML" & vbTab & "10" & vbTab))
        Assert.That(rows, Has.Some.EqualTo("5" & vbTab & "ANTACID GEL 200ML" & vbTab & vbTab & "20"))
    End Sub

    ' Two-month cycles (the dialog's default): each party's sale quantity per cycle.
    <Test>
    Public Sub PartyWiseQtyWiseSaleReport()
        Dim rows = Cells(RunEntry("SK_PartyWiseQtyWiseSaleReport_MAIN", Year, Pick()))
        Assert.That(rows, Has.Some.EqualTo("CITY MEDICALS" & vbTab & "KOCHI" & vbTab & "150" & vbTab & "70" & vbTab & "80" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0"))
        Assert.That(rows, Has.Some.EqualTo("SUN AGENCIES" & vbTab & "MADURAI" & vbTab & "40" & vbTab & "0" & vbTab & "40" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0"))
        Assert.That(rows, Has.Some.EqualTo("G TOTAL : " & vbTab & vbTab & "310" & vbTab & "190" & vbTab & "120" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0"))
    End Sub

    ' --- Branches these reports rest on ---

    ' No salesman ticked: the code's own message box (Mono draws its text, so only the box is seen), and no report.
    <Test>
    Public Sub ProductChallanNoSalesman()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "ProductChallan_MAIN", Period(#4/1/2025#, #4/30/2025#), Pick()))
        Assert.That(Messages, Has.Count.EqualTo(1))
        Assert.That(rows, Has.None.Contains("PARACETAMOL"))
    End Sub

    ' Birth days only, in 7 days: the important day on 20 April is left out.
    <Test>
    Public Sub PartyBirthDateOnlyInSevenDays()
        Dim rows = Cells(RunEntryOn("birthdaychallandebit", "As_PartyBirthDateAndImportantDateReport_040611_MAIN", Year, Pick("BIRTH DATE", "IN 7 DAYS FROM 01/04/24")))
        Assert.That(rows, Has.Some.Contains(vbTab & "CITY MEDICALS" & vbTab))
        Assert.That(rows, Has.None.Contains("SUN AGENCIES"))
    End Sub

    ' 30 days from 1 April end on 30 April, so LIFE CARE's important day on 15 May (birthdaychallandebit.sql) is left out. The address
    ' column and the label show the party's address and the report's title.
    <Test>
    Public Sub PartyBirthDateInThirtyDays()
        Dim report = RunEntryOn("birthdaychallandebit", "As_PartyBirthDateAndImportantDateReport_040611_MAIN", Year, Pick("IN 30 DAYS FROM 01/04/24"))
        Assert.That(Cells(report), Has.None.Contains("LIFE CARE PHARMACY").And.Some.Contains(vbTab & "CITY MEDICALS" & vbTab & "MG ROAD" & vbTab))
        Assert.That(report.Label3.Text, Does.StartWith("Party Birth Date"))
    End Sub

    ' Bills of one salesman only: his subtotal, and no grand total.
    <Test>
    Public Sub PrepairReportOneSalesman()
        Dim rows = Cells(RunEntry("AS_PrepairReport_041211", Year, Pick("SUNIL DAS")))
        Assert.That(rows, Has.None.Contains("RAVI KUMAR").And.None.Contains("GRAND TOTAL"))
        Assert.That(rows, Has.Some.StartsWith("SM TOTAL : 2" & vbTab & vbTab & vbTab & vbTab & "3260.00"))
    End Sub

    ' A footer entry on a bill with no discount columns (multidiscount 0): its party's column, right after CASH DISC,
    ' shows the 50, and the gross amount stays.
    <Test>
    Public Sub PrepairReportFooterSplit()
        Dim rows = Cells(RunEntryOn("footersplit", "AS_PrepairReport_041211", Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("SALESMAN / DATE" & vbTab & "BILL NO" & vbTab & "PARTY NAME" & vbTab & "HQtr NAME" & vbTab & "SALE AMT" & vbTab & "OTHER DISC" & vbTab & "TAX" & vbTab & "CASH DISC" & vbTab & "FREIGHT A/C" & vbTab & "R OFF" & vbTab & "GROSS AMT"))
        Assert.That(rows, Has.Some.Matches("^18/06/24\tSALE-1005\tCITY MEDICALS\tKOCHI\t2500.00\t[^\t]*\t[^\t]*\t[^\t]*\t50.00\t[^\t]*\t2500.00\t"))
    End Sub

    ' A quarter with no sale: the products sold in the year are listed, with no sale in the period (TY blank).
    <Test>
    Public Sub NonMvngStkReportVolValQuarter()
        Dim rows = Cells(RunEntry("nk_NonMvngStkReportVolVal", Period(#10/1/2024#, #12/31/2024#), Pick()))
        Assert.That(rows, Has.Some.StartsWith("4" & vbTab & "PARACETAMOL 500 TAB" & vbTab & vbTab & "145" & vbTab & "12.08" & vbTab & vbTab & vbTab & "0" & vbTab))
    End Sub

    ' Cancelling the period asked by an Args_ function: the entry is not called and the grid stays empty.
    <Test>
    Public Sub ArgsPeriodCancelled()
        Dim report = RunEntry("Sk_PartyProdCreditRegister_NOV2009_g25022019", Cancel())
        Assert.That(Cells(report), Has.All.Matches("^\s*$"))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' One party ticked in the selection list: that party alone, with its total and no grand total.
    <Test>
    Public Sub PartySummaryOneParty()
        Dim rows = Cells(RunEntry("SK_PartySummaryReport_Main", Year, Pick("NEW HEALTH STORES")))
        Assert.That(rows, Has.Some.EqualTo("NEW HEALTH STORES" & vbTab & vbTab & vbTab & vbTab & vbTab))
        Assert.That(rows, Has.None.Contains("CITY MEDICALS").And.None.Contains("GRAND TOTAL"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : " & vbTab & vbTab & "1400.00" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "1400.00"))
    End Sub

    ' With opening (box ticked): TWIN MEDICALS' opening sale balance and its sale before the year are equal (opendup); both count.
    <Test>
    Public Sub PartySummaryWithOpeningEqualAmounts()
        Dim rows = Cells(RunEntryOn("opendup", "SK_PartySummaryReport_Main", Year, UseLevel()))
        Assert.That(rows, Has.Some.EqualTo(String.Join(vbTab, "TWIN MEDICALS", "", "OP : 1000 Dr", "", "CL : 1000 Dr", "", "", "")))
    End Sub

    ' Cancelling the selection dialog ends the entry quietly, before the report.
    <Test>
    Public Sub PartySummaryCancelled()
        Dim report = RunEntry("SK_PartySummaryReport_Main", Year, Cancel())
        Assert.That(Messages, [Is].Empty)
        Assert.That(Cells(report), Has.None.Contains("TOTAL"))
    End Sub

    ' COMPANY / PARTY chosen: the second dialog lists companies first, and the grid turns round.
    <Test>
    Public Sub PartyCompReportCompanyFirst()
        Dim rows = Cells(RunEntry("SK_PartyCompReport_Main", Year, Pick("COMPANY / PARTY"), Pick("BETA PHARMA")))
        Assert.That(rows, Has.Some.StartsWith("BETA PHARMA" & vbTab))
        Assert.That(rows, Has.None.StartsWith("ALPHA LABS"))
    End Sub
End Class
