<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class R8Tests
    ' Record statistics: entries of each kind in the period, with the last date; IN (SELECT ...) inside a union.
    <Test>
    Public Sub StatReportDatewise()
        Dim rows = Cells(RunEntry("SK_StatReportDatewise_main", Period(#5/1/2024#, #6/30/2024#)))
        Assert.That(rows, Has.Some.EqualTo("SALE" & vbTab & "5" & vbTab & "18/06/24" & vbTab & "5"))
        Assert.That(rows, Has.Some.EqualTo("MONEY" & vbTab & "2" & vbTab & "20/06/24" & vbTab & "2"))
        Assert.That(rows, Has.Some.EqualTo("CREDIT" & vbTab & "1" & vbTab & "12/06/24" & vbTab & "1"))
    End Sub

    ' Cheque detail: the seeded cheque receipt with its bank and clearing date.
    <Test>
    Public Sub VoucherReportCheque()
        Dim rows = Cells(RunEntry("SK_VoucherReportCheque_MAIN", Period(#5/1/2024#, #6/30/2024#), Tick("ALL", "MDATE")))
        Assert.That(rows, Has.Some.StartsWith("RECEIPT-2" & vbTab & "20/06/24" & vbTab & "123456" & vbTab & "20/06/24" & vbTab & "0.00" & vbTab & "1400.00" & vbTab & "NEW HEALTH STORES"))
    End Sub
End Class
