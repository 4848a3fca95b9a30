' Lists the bill adjustments of a period for chosen salesmen, HQtrs and collectors, grouped by the
' ticked levels. An inner query joins the names, turns missing keys into 0 and turns missing names
' into BLANK. An outer query builds the group label and takes its ORDER BY from
' AS_GetOrderText_230911. The rows then fill a grouped grid.
Partial Public Class EvneVex
    ' Bill collection detail (BillAdjustment rows of rfdt..rtdt, MM/dd/yyyy) for the salesman codes
    ' party_str, HQtr numbers product_str and collector codes company_str (0 = blank); ckflag, ckflag1,
    ' ckflag2 group by salesman, HQtr, collected-by.
    Public Sub as_PrepairBillWiseCollectionReport_230911(ByVal myform As Object, ByVal constring As String, ByVal party_str As String, ByVal product_str As String, ByVal company_str As String, ByVal ckflag As Boolean, ByVal ckflag1 As Boolean, ByVal ckflag2 As Boolean, ByVal rfdt As String, ByVal rtdt As String, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim g As String = ""
        ' The group label joins the ticked columns with ' / '; e.g. salesman and collector ticked
        ' give SalesMan & ' / ' & CollectedBy. With none ticked, every row falls in 'ALL'.
        If ckflag Then g = "SalesMan"
        If ckflag1 Then g = g & If(g = "", "", " & ' / ' & ") & "HeadQtr"
        If ckflag2 Then g = g & If(g = "", "", " & ' / ' & ") & "CollectedBy"
        If g = "" Then g = "'ALL'"
        ' The two dates go first, and SkIn then appends the salesman, HQtr and collector codes in
        ' the order their In lists appear.
        Dim vals As New List(Of Object) From {Rpt_MDY(rfdt), Rpt_MDY(rtdt)}
        ' A null salesman, district or collector compares as 0, so a list holding 0 takes the rows
        ' where that field is empty.
        Dim query As String = "SELECT " & g & " As grp, sno, sdate, Party, mop, total, discount, gross, chqamt FROM (SELECT BillAdjustment.Sno As sno, BillAdjustment.Sdate As sdate, iif(party.pname Is Null, 'BLANK', party.pname) As SalesMan, iif(district.districtname Is Null, 'BLANK', district.districtname) As HeadQtr, iif(Party_1.pname Is Null, 'BLANK', Party_1.pname) As CollectedBy, Party_2.pname As Party, BillAdjustment.Mop As mop, BillAdjustment.Total As total, BillAdjustment.Discount As discount, BillAdjustment.Gross As gross, BillAdjustment.ChqAmt As chqamt FROM (((BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) LEFT JOIN district ON BillAdjustment.districtno = district.districtno) LEFT JOIN party As Party_1 ON BillAdjustment.Collectedby = Party_1.pcode) LEFT JOIN party As Party_2 ON BillAdjustment.Pcode = Party_2.pcode WHERE BillAdjustment.Sdate Between ? And ? And iif(BillAdjustment.Salespersonno Is Null, 0, BillAdjustment.Salespersonno) In " & SkIn(party_str, vals) & " And iif(BillAdjustment.districtno Is Null, 0, BillAdjustment.districtno) In " & SkIn(product_str, vals) & " And iif(BillAdjustment.Collectedby Is Null, 0, BillAdjustment.Collectedby) In " & SkIn(company_str, vals) & ")" & AS_GetOrderText_230911(constring, ckflag, ckflag1, ckflag2)
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, query, vals.ToArray()))
        Dim h() As String = {"BILL NO", "DATE", "PARTY", "MODE", "BILL AMT", "DISCOUNT", "COLLECTED", "CHEQUE AMT"}
        ' The title reorders the MM/dd/yyyy strings by position: characters 4 to 5 are the day, 1
        ' to 2 the month, and the last four the year.
        SkFillGroupedGrid(myform, rs, h, New Integer() {1500, 1100, 3500, 800, 1400, 1200, 1400, 1400}, 4, "|| Bill Collection Detail Report ||", "Bill Collection Detail Report From : " & Mid(rfdt, 4, 2) & "/" & Left(rfdt, 2) & "/" & Right(rfdt, 4) & " To " & Mid(rtdt, 4, 2) & "/" & Left(rtdt, 2) & "/" & Right(rtdt, 4))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
