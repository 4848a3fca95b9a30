Partial Public Class EvneVex

    ' One company file's block of the COMPARATIVE ANALYSIS SALE R: the bills of cdt1..cdt2 in the
    ' file of constring, brflags = 1 sales and brpcost = 1 transfers out (neither: both), of the
    ' series in bstring6value ("INVNO LIKE 'A%' OR ..."), written from grid row itotal with the
    ' amount on the basis bcurr1 (1 SALE AMT, 2 NET AMT, 3 ON AMT), then a bold company total; the
    ' first company (SKBACKBar 0) also writes the headings.
    Public Sub SalesRegisterR(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal cdate1 As String, ByVal cdate2 As String, ByVal brflags As Integer, ByVal brpcost As Integer, ByVal bstring6value As String, ByVal bcurr1 As Integer, ByVal bflexchk1 As Boolean, ByVal brwpcost As Integer, ByVal cyearnew As Object, ByVal bsrlmfg As String, ByVal itotal As Long, ByVal SKBACKBar As Integer, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim h() As String = {"DATE", "BILL NO", "PARTY", "TYPE", Choose(If(bcurr1 = 1 Or bcurr1 = 2, bcurr1, 3), "SALE AMT", "NET AMT", "ON AMT"), "TAX", "BILL AMOUNT"}
        Dim c As Integer
        If SKBACKBar = 0 Then
            myform.Text = "COMPARATIVE ANALYSIS SALE R"
            myform.Label3.Text = "COMPARATIVE ANALYSIS SALE REGISTER FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy")
            myform.MSHFlexGrid1.set_Cols(h.Length)
            For c = 0 To h.Length - 1
                myform.MSHFlexGrid1.set_TextMatrix(0, c, h(c))
                myform.MSHFlexGrid1.set_ColWidth(c, If(c = 2, 3500, 1300))
                myform.MSHFlexGrid1.set_ColAlignment(c, If(c < 4, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
            Next
            myform.MSHFlexGrid1.FixedRows = 1
        End If
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim ser() As Object = Rpt_Likes(bstring6value)
        Dim vals As New List(Of Object)
        Dim src As String = Rpt_BillSrc(If(brflags = 1 And brpcost <> 1, 1, If(brpcost = 1 And brflags <> 1, 2, 3)), cdt1, cdt2, If(ser.Length > 0, " and " & Rpt_LikeAny("{t}.invno", ser.Length), ""), New Object() {ser}, vals)
        Dim rs As New ADODB.Recordset
        Dim amt As String = Choose(If(bcurr1 = 1 Or bcurr1 = 2, bcurr1, 3), "saleamt", "netamt", "onamt")
        rs.Open(Rpt_CmdT(cn, "select format(dt,'dd/mm/yyyy'), bno, pn, kind, " & amt & ", tax, netamt from (" & src & ") as x order by dt, bno", vals.ToArray()))
        Dim tot(h.Length - 1) As Double
        myform.MSHFlexGrid1.Rows = itotal
        Rpt_AddRows(myform, rs, 4, tot)
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        cn.Close()
        Rpt_TotalRow(myform, "TOTAL", ",4,5,6,", tot)
        WriteUserlog("COMPARATIVE ANALYSIS SALE R", Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
