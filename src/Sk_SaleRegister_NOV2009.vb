Partial Public Class EvneVex

    ' SALE REGISTER of cdt1..cdt2: SK2StrOpt 1 sale bills, 2 transfer-out bills, 3 both; with the
    ' sales, SK2Dctr = 1 adds the bill returns and SK2Rctr = 1 the credit notes as minus rows.
    ' SK2CommoType 1 date-wise (SK2MLFAMT 3 month-wise), 2 bill-wise (series Billstr, in month
    ' order or, SK2forSeriesMonth = 1, series order), 3 party-wise for the parties Salebllno
    ' (SK2PartyCommoType 2 detail, else summary). The ON/NET/SALE AMT columns show as their flags
    ' say; Typeselected names the chosen basis in the title.
    Public Sub Sk_SaleRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal Sk2DateFromStr As String, ByVal Sk2DateToStr As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal SK2StrOpt As Integer, ByVal SK2Dctr As Integer, ByVal SK2Rctr As Integer, ByVal SK2OnAmtCtr As Integer, ByVal SK2NetAmtCtr As Integer, ByVal SK2SaleAmt As Integer, ByVal SK2CommoType As Integer, ByVal SK2MLFAMT As Integer, ByVal SK2TurnAmt As Integer, ByVal Typeselected As String, ByVal SK2CrSaleBill As Integer, ByVal Repcur As Integer, ByVal Billstr As String, ByVal SK2forSeriesMonth As Integer, ByVal PRTYGROUP As Integer, ByVal SK2StrGrp As Integer, ByVal SK2PartyCommoType As Integer, ByVal Salebllno As String, ByVal SK2Crioption As Integer, ByVal Fdate As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim vals As New List(Of Object)
        Dim ser() As Object = Rpt_Items(Billstr).Select(Function(x) CObj(x & "%")).ToArray()
        Dim pcs() As Object = Rpt_Items(Salebllno)
        Dim sf As String = If(ser.Length > 0, " and " & Rpt_LikeAny("{t}.invno", ser.Length), "")
        Dim pf As String = If(SK2CommoType = 3, " and {t}.pcode in (" & Rpt_Marks(pcs) & ")", "")
        Dim fv() As Object = If(SK2CommoType = 3, New Object() {ser, pcs}, New Object() {ser})
        Dim src As String = Rpt_BillSrc(If(SK2StrOpt < 1 Or SK2StrOpt > 3, 3, SK2StrOpt), cdt1, cdt2, sf & pf, fv, vals)
        If SK2StrOpt <> 2 And SK2Dctr = 1 Then src = src & " union all " & Rpt_NoteSrc("sale", -1, cdt1, cdt2, sf & pf, fv, vals)
        If SK2StrOpt <> 2 And SK2Rctr = 1 Then src = src & " union all " & Rpt_NoteSrc("credit", -1, cdt1, cdt2, pf, If(SK2CommoType = 3, New Object() {pcs}, New Object() {}), vals)
        Dim amts As String = ""
        If SK2OnAmtCtr = 1 Then amts = "ON AMT=onamt"
        If SK2NetAmtCtr = 1 Or (SK2OnAmtCtr <> 1 And SK2SaleAmt <> 1) Then amts = amts & If(amts = "", "", "|") & "NET AMT=netamt"
        If SK2SaleAmt = 1 Then amts = amts & If(amts = "", "", "|") & "SALE AMT=saleamt"
        Dim grp As Integer = If(SK2CommoType = 2, 2, If(SK2CommoType = 3, If(SK2PartyCommoType = 2, 4, 3), 1))
        Rpt_ShowBills(myform, cn, src, vals, grp, SK2MLFAMT = 3, amts, "SALE REGISTER", "SALE REGISTER (" & Typeselected & ") FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy"), If(SK2forSeriesMonth = 1, "bno, dt", "dt, bno"))
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
