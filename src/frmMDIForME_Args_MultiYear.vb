' The arguments of the multi-year sale register, state sale and supplier product entries: the
' standard parameters, the data files' password and the folder of the open company file
' (MultiYearArgs).
Partial Class frmMDIForME
    Private Function Args_MR_SalesRegisterParty_main(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function

    Private Function Args_MR_SalesRegisterR_Main(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function

    Private Function Args_SK_MultiYearSaleStateMonthly_090210_Main(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function

    Private Function Args_SupplierProductByPurchaseMULTI_Main(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function
End Class
