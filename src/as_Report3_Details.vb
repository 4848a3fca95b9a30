' Runs the executive group sale report at level 3, listing each executive's sales by product group
' and product.
Partial Public Class EvneVex
    ' Executive group sales, product-wise detail layout: the report of as_Report2_Summary at level 3.
    Public Sub as_Report3_Details(ByVal myform As Object, ByVal s As String, ByVal decimalformat As String, ByVal exe_incdec_per As Double, ByVal cq1 As Integer, ByVal SMan As String, ByVal SManName As String, ByVal SMe1 As String, ByVal SMe2 As String, ByVal tit_inc_dec As String, ByVal chk_p As Boolean, ByVal RetGrp As Boolean, ByVal constring As String, ByVal CheckItem1 As Boolean, ByVal CheckItem2 As Boolean, ByVal isselect As String, ByVal onlygrid As Boolean, ByVal uptodt1 As Date, ByVal cdate1 As String, ByVal cdate2 As String)
        ' Every argument is passed on unchanged, and only the trailing 3 chooses the product-wise
        ' detail layout.
        as_Report2_Summary(myform, s, decimalformat, exe_incdec_per, cq1, SMan, SManName, SMe1, SMe2, tit_inc_dec, chk_p, RetGrp, constring, CheckItem1, CheckItem2, isselect, onlygrid, uptodt1, cdate1, cdate2, 3)
    End Sub
End Class
