Partial Public Class EvneVex

    ' SALE REGISTER of cdt1..cdt2: SK2StrOpt 1 sale bills, 2 transfer-out bills, 3 both; with the
    ' sales, SK2Dctr = 1 adds the bill returns and SK2Rctr = 1 the credit notes as minus rows.
    ' SK2CommoType 1 date-wise (SK2MLFAMT 3 month-wise), 2 bill-wise (series Billstr, in month
    ' order or, SK2forSeriesMonth = 1, series order), 3 party-wise for the parties Salebllno
    ' (SK2PartyCommoType 2 detail, else summary). The ON/NET/SALE AMT columns show as their flags
    ' say; Typeselected names the chosen basis in the title.
    Public Sub Sk_SaleRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal Sk2DateFromStr As String, ByVal Sk2DateToStr As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal SK2StrOpt As Integer, ByVal SK2Dctr As Integer, ByVal SK2Rctr As Integer, ByVal SK2OnAmtCtr As Integer, ByVal SK2NetAmtCtr As Integer, ByVal SK2SaleAmt As Integer, ByVal SK2CommoType As Integer, ByVal SK2MLFAMT As Integer, ByVal SK2TurnAmt As Integer, ByVal Typeselected As String, ByVal SK2CrSaleBill As Integer, ByVal Repcur As Integer, ByVal Billstr As String, ByVal SK2forSeriesMonth As Integer, ByVal PRTYGROUP As Integer, ByVal SK2StrGrp As Integer, ByVal SK2PartyCommoType As Integer, ByVal Salebllno As String, ByVal SK2Crioption As Integer, ByVal Fdate As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Rpt_BillRegister(myform, constring, False, cdt1, cdt2, SK2StrOpt, SK2Dctr, SK2Rctr, SK2OnAmtCtr, SK2NetAmtCtr, SK2SaleAmt, SK2CommoType, SK2MLFAMT = 3, Typeselected, Billstr, SK2forSeriesMonth = 1, SK2PartyCommoType = 2, Salebllno, LoginOperator)
    End Sub

End Class
