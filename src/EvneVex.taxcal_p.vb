Partial Public Class EvneVex

    ''' <summary>
    ''' TaxCal with the purchase-side argument order (connection string last): the tax of the
    ''' named plan on one line, or only the part posted to account acname when it is above 0.
    ''' con is passed as Nothing by every caller.
    ''' </summary>
    Function taxcal_p(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Object, ByVal acname As Integer, ByVal ddd As Double, ByVal RsDis As Double, ByVal con As Object, ByVal constring As String) As Object
        Return TaxCal(constring, Rate1, Mrp1, Qty1, Free1, Dis1, TaxPlan1, Addl, acname, ddd, RsDis)
    End Function

End Class
