' Builds report figures from an ADO database, and each method that needs data opens its own
' connection from the given string and closes it before returning. Quantities are split into cases
' and loose units, invoice numbers linked to company orders are joined into display strings,
' quantities from four order and invoice tables are netted into an opening figure, and a grid
' selection of orders drives inserts into the Temp table. Comma lists from callers pass through
' NumericList before they are placed inside IN clauses. Every public method except MR_Searchstr
' runs under On Error Resume Next, so a failing step is skipped and later steps use whatever
' values were left.
Imports System.Data.OleDb
Imports ADODB.Recordset
Imports VB = Microsoft.VisualBasic
Imports System.Resources
Partial Public Class EvneVex
    ''' <summary>
    ''' Splits Qty into whole cases of size noofcase and the units left over. ReturnType 0 gives
    ''' "cases-units", 1 gives cases only, and 2 gives the units only. For example, noofcase 12 and
    ''' Qty 30 give "2-6", "2" and "6". Any other ReturnType returns an empty string.
    ''' </summary>
    Public Function CaseConvFull(ByVal noofcase As Integer, ByVal Qty As Double, Optional ByVal ReturnType As Integer = 0) As Object
        On Error Resume Next
        Dim Pmserror As New clsPmsErrorLog
        Dim tempval As String : tempval = ""
        Dim pcase As Double : pcase = 0.0
        pcase = noofcase
        Dim mobileqty As Double : mobileqty = Qty
        ' A case size of zero or less would make the division meaningless, so it returns "0" for
        ' every ReturnType, and so does a zero quantity.
        If mobileqty = 0 Or pcase <= 0 Then
            CaseConvFull = "0" : Exit Function
        End If
        If ReturnType = 0 Then '(Cases-Unit if any)
            tempval = LTrim(Str(Int(mobileqty / pcase)))
            ' Int drops any fractional part of the remainder, so Qty 30.5 with case size 12 still
            ' gives "2-6".
            tempval = tempval & "-" & LTrim(Str(Int(mobileqty Mod pcase)))
        ElseIf ReturnType = 1 Then '(CasesOnly)
            tempval = LTrim(Str(Int(mobileqty / pcase)))
        ElseIf ReturnType = 2 Then
            ' When the quantity divides evenly, tempval stays empty, so type 2 returns "" rather
            ' than "0". For example, Qty 24 with case size 12 gives "".
            If Int(mobileqty Mod pcase) > 0 Then
                tempval = LTrim(Str(Int(mobileqty Mod pcase)))
            End If
        End If
        CaseConvFull = tempval
    End Function
    ''' <summary>
    ''' Gathers the invoices linked to the given company order serial numbers. P_Type 0 gives
    ''' "sales|:|:|transfers", 1 gives "sales::transfers" (or just the sales when there are no
    ''' transfers), and 2 gives "first To last". When no rows are found, or P_Type is any other
    ''' value, mbilldetails is never assigned.
    ''' </summary>
    Public Function Sk_GetCompOrderBilldetails(ByVal constring As String, ByVal P_Sno As Object, Optional ByVal P_Type As Long = 0) As Object
        On Error Resume Next
        Dim Pmserror As New clsPmsErrorLog
        Dim mconn As New ADODB.Connection : mconn.Open(constring)
        Dim msql As String, mbilldetails As String, i As Integer, p_Sno1 As String
        Dim mcd As String, md As String, mt As String, mTrefno As String, mSalerefno As String
        Dim msrch As New ADODB.Recordset
        ' Quotes are stripped so that a quoted list such as '3','5' becomes 3,5 before NumericList
        ' checks that every item is a number.
        p_Sno1 = NumericList(Replace(P_Sno, "'", ""))
        msql = "SELECT * From CompanyOrderbilldetails Where Sno IN (" & p_Sno1 & ") Order By Len(Invno),Invno"
        msrch = Nothing
        msrch = New ADODB.Recordset
        ' Sorting by length first puts "9" before "10", so numeric invoice numbers of different
        ' widths come out in numeric order for the range used by P_Type 2.
        msrch.Open("SELECT * From CompanyOrderbilldetails Where Sno IN (" & p_Sno1 & ") Order By Len(Invno),Invno", mconn, ADODB.CursorTypeEnum.adOpenStatic)
        i = msrch.RecordCount
        If i > 0 Then
            While Not msrch.EOF
                ' mcd keeps the first invoice and md is overwritten on each row, ending on the
                ' last one. The P_Type 2 range therefore spans every row, whatever its Type.
                If mcd = "" Then
                    mcd = msrch!Invno
                End If
                If msrch!Type = "SALE" Then
                    If mSalerefno = "" Then
                        mSalerefno = msrch!Invno
                    Else
                        mSalerefno = mSalerefno & "," & msrch!Invno
                    End If
                ElseIf msrch!Type = "TOUT" Then
                    If mTrefno = "" Then
                        mTrefno = msrch!Invno
                    Else
                        mTrefno = mTrefno & "," & msrch!Invno
                    End If
                End If
                md = msrch!Invno
                msrch.MoveNext()
            End While
            If P_Type = 0 Then
                mbilldetails = mSalerefno & "|:|:|" & mTrefno
            ElseIf P_Type = 1 Then
                If mTrefno <> "" Then
                    mbilldetails = mSalerefno & "::" & mTrefno
                Else
                    mbilldetails = mSalerefno
                End If
            ElseIf P_Type = 2 Then
                ' For example, rows 101, 102 and 105 give "101 To 105", while a single row gives
                ' just its invoice number.
                If mcd = md Then
                    mbilldetails = mcd
                Else
                    mbilldetails = mcd & " To " & md
                End If
            End If
        End If
        If Not IsNothing(msrch) Then
            If msrch.State = 1 Then msrch.Close()
            msrch = Nothing
        End If
        If mconn.State = 1 Then mconn.Close()
        Sk_GetCompOrderBilldetails = mbilldetails
    End Function
    ''' <summary>
    ''' Nets quantities, including free ones, for the listed salespersons and products from the day
    ''' before the year start through the day before cdt_2. Company orders and transfers out are
    ''' added, while OrderIn lines and sales (with replacement quantity) are subtracted. For
    ''' example, 100 ordered, 10 in, 60 sold and 5 transferred give 100 - 10 - 60 + 5 = 35.
    ''' </summary>
    Public Function Nk_OpennigBalance(ByVal cdt_2 As Date, ByVal form11var As Object, ByVal ppno As Object, ByVal constring As String)
        On Error Resume Next
        Dim Pmserror As New clsPmsErrorLog
        Dim mconn As New ADODB.Connection : mconn.Open(constring)
        Dim OPQTY As Double
        Dim msql As String, myearfrom As Date, mdate1, mdate2 As String
        OPQTY = 0
        Dim msrch As New ADODB.Recordset
        Dim mppsrch As New ADODB.Recordset
        msql = "SELECT yearfrom, yearto,prefix From company"
        msrch = Nothing
        msrch = New ADODB.Recordset
        msrch.Open(msql, mconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The range starts one day before the company yearfrom. If cdt_2 is earlier than that day,
        ' no range exists and 0 is returned.
        myearfrom = CDate(msrch!yearfrom).AddDays(-1)
        If myearfrom > cdt_2 Then
            msrch.Close() : mconn.Close()
            Nk_OpennigBalance = OPQTY : Exit Function
        End If
        ' The dates are built month first to match the order inside the #...# date literals below.
        mdate1 = Format(myearfrom, "MM/dd/yyyy")
        mdate2 = Format(cdt_2.AddDays(-1), "MM/dd/yyyy")
        ' Both lists are reduced to plain numbers before they are placed in the IN clauses.
        form11var = NumericList(form11var) : ppno = NumericList(ppno)
        msql = "select sum(companyorderdetail.quantity+companyorderdetail.free)as isqty from companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno where companyorder.salespersonno in (" & form11var & ") and companyorder.date between # " & mdate1 & "# and # " & mdate2 & "#  and companyorderdetail.pno1 in(" & ppno & ")"
        mppsrch = Nothing
        mppsrch = New ADODB.Recordset
        mppsrch.Open(msql, mconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' A SUM over no matching rows is NULL, and it is skipped so the running total is
        ' unchanged.
        If Not IsDBNull(mppsrch!isqty) Then
            OPQTY = OPQTY + Val(mppsrch!isqty)
        End If
        If Not IsNothing(mppsrch) Then
            If mppsrch.State = 1 Then mppsrch.Close()
            mppsrch = Nothing
        End If
        msql = "select sum(OrderIndetail.quantity+OrderIndetail.free)as isqty from OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno where OrderIn.salespersonno in(" & form11var & ") and OrderIn.date between # " & mdate1 & "# and # " & mdate2 & "# and OrderIndetail.pno1 in(" & ppno & " )"
        mppsrch = Nothing
        mppsrch = New ADODB.Recordset
        mppsrch.Open(msql, mconn, ADODB.CursorTypeEnum.adOpenStatic)
        If Not IsDBNull(mppsrch!isqty) Then
            OPQTY = OPQTY - Val(mppsrch!isqty)
        End If
        If Not IsNothing(mppsrch) Then
            If mppsrch.State = 1 Then mppsrch.Close()
            mppsrch = Nothing
        End If
        msql = "select sum(saledetail.quantity+saledetail.freequantity+saledetail.repqty) as isqty from (saledetail left join sale on sale.invno=saledetail.invno) where sale.salespersonno in(" & form11var & ") and sale.invdate between # " & mdate1 & "# and # " & mdate2 & "# and saledetail.pno1 in (" & ppno & " )"
        mppsrch = Nothing
        mppsrch = New ADODB.Recordset
        mppsrch.Open(msql, mconn, ADODB.CursorTypeEnum.adOpenStatic)
        If Not IsDBNull(mppsrch!isqty) Then
            OPQTY = OPQTY - Val(mppsrch!isqty)
        End If
        If Not IsNothing(mppsrch) Then
            If mppsrch.State = 1 Then mppsrch.Close()
            mppsrch = Nothing
        End If
        msql = "select sum(transferoutdetail.quantity+transferoutdetail.freequantity+transferoutdetail.repqty) as isqty from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno) where transferout.salespersonno in(" & form11var & ") and transferout.invdate between # " & mdate1 & "# and # " & mdate2 & "# and transferoutdetail.pno1 in (" & ppno & " )"
        mppsrch = Nothing
        mppsrch = New ADODB.Recordset
        mppsrch.Open(msql, mconn, ADODB.CursorTypeEnum.adOpenStatic)
        If Not IsDBNull(mppsrch!isqty) Then
            OPQTY = OPQTY + Val(mppsrch!isqty)
        End If
        If Not IsNothing(mppsrch) Then
            If mppsrch.State = 1 Then mppsrch.Close()
            mppsrch = Nothing
        End If
        If Not IsNothing(mppsrch) Then
            If mppsrch.State = 1 Then mppsrch.Close()
            mppsrch = Nothing
        End If
        If mconn.State = 1 Then mconn.Close()
        Nk_OpennigBalance = OPQTY
    End Function
    ''' <summary>
    ''' Lists the distinct company orders in the date range that have bill details, limited to the
    ''' given salespersons when a list is given. It then shows them in the Sk_ModCusparty grid and
    ''' reads back the chosen serial numbers. Temp is refilled with the linked invoices, and the
    ''' chosen numbers are returned as a comma list. An empty result means no orders were found or
    ''' offered.
    ''' </summary>
    Public Function Sk_SalesmanBillsToTemp(ByVal P_Salespersonno As String, ByVal P_Date1 As Date, ByVal P_Date2 As Date, ByVal constring As String, Optional ByVal ChallanSettle As Object = 0, Optional ByVal C_BeforeAfter As Object = 0) As Object
        On Error Resume Next
        Dim Pmserror As New clsPmsErrorLog
        Dim mconn As New ADODB.Connection : mconn.Open(constring)
        Dim mdate1 As String, mdate2 As String, msql As String, Mcmd As String, I As Integer, J As Integer, K As Object, Mskstring As String, mcls As String
        Dim Msrch As New ADODB.Recordset
        Mskstring = ""
        mcls = """"
        mdate1 = Format(P_Date1, "MM/dd/yyyy")
        mdate2 = Format(P_Date2, "MM/dd/yyyy")
        If P_Salespersonno <> "" Then
            Mskstring = "SELECT DISTINCT companyorder.sno  FROM companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno Where CompanyOrder.salespersonno in (" & NumericList(P_Salespersonno) & ") And companyorder.date Between #" & mdate1 & "# And #" & mdate2 & "#  Order BY companyorder.sno"
        Else
            Mskstring = "SELECT DISTINCT companyorder.sno FROM companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno Where companyorder.date Between #" & mdate1 & "# And #" & mdate2 & "# Order BY companyorder.sno"
        End If
        Mcmd = Mskstring
        Msrch = Nothing
        Msrch = New ADODB.Recordset
        Msrch.Open(Mcmd, mconn, ADODB.CursorTypeEnum.adOpenStatic)
        I = Msrch.RecordCount
        ' When no orders are found, the function returns before the grid is shown and before Temp
        ' is touched.
        If Val(I) = 0 Then
            Msrch.Close() : mconn.Close() : Sk_SalesmanBillsToTemp = "" : Exit Function
        End If
        Dim P_mcols, P_mcoll, P_cnt, P_billno, P_Billsal, P_Billtout As String
        Dim P_Billnos As Integer
        P_mcols = "Select Invoice Type"
        Sk_ModCusparty.Sk_LoadCusparty(Mskstring, 0, "Select Sno", "4000", "1", 1, mconn, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, P_mcols, "", "", False)
        ' The loops below start at row 1, so a row count of 1 leaves no order rows to take.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            If Msrch.State = 1 Then Msrch.Close()
            mconn.Close()
            Sk_SalesmanBillsToTemp = "" : Exit Function
        End If
        P_Billnos = 0
        For K = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' A row counts as chosen when column 1 holds 1, and its serial number is taken from
            ' column 2.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 1) = 1 Then
                If P_billno = "" Then
                    P_billno = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 2)
                Else
                    P_billno = P_billno & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 2)
                End If
                P_Billnos = P_Billnos + 1
            End If
        Next
        ' When no row is marked, every listed order is taken, so an unmarked grid means all
        ' orders.
        If P_Billnos = 0 Then
            For K = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If P_billno = "" Then
                    P_billno = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 2)
                Else
                    P_billno = P_billno & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 2)
                End If
            Next
        End If
        If Not IsNothing(Msrch) Then
            If Msrch.State = 1 Then Msrch.Close()
            Msrch = Nothing
        End If
        Msrch = Nothing : Msrch = New ADODB.Recordset
        ' Temp is cleared first so that, after both inserts, it holds only the invoices for this
        ' call's orders.
        Msrch.Open("Delete * From Temp", mconn, ADODB.CursorTypeEnum.adOpenStatic)
        Msrch = Nothing : Msrch = New ADODB.Recordset
        ' dlong tags each invoice by source: 1 for Sale and 2 for Transferout. DISTINCT keeps an
        ' invoice that is linked to several chosen orders to a single row.
        Msrch.Open("INSERT INTO temp ( dstring,dlong ) SELECT DISTINCT Sale.invno,1 FROM Sale INNER JOIN CompanyOrderbilldetails ON Sale.invno = CompanyOrderbilldetails.Invno Where CompanyOrderbilldetails.Sno In (" & NumericList(P_billno) & ") And CompanyOrderbilldetails.Type = 'SALE' Order By Sale.Invno", mconn, ADODB.CursorTypeEnum.adOpenStatic)
        Msrch = Nothing : Msrch = New ADODB.Recordset
        Msrch.Open("INSERT INTO temp ( dstring,dlong ) SELECT DISTINCT Transferout.invno,2 FROM Transferout INNER JOIN CompanyOrderbilldetails ON Transferout.invno = CompanyOrderbilldetails.Invno Where CompanyOrderbilldetails.Sno In (" & NumericList(P_billno) & ") And CompanyOrderbilldetails.Type = 'TOUT' Order By Transferout.Invno", mconn, ADODB.CursorTypeEnum.adOpenStatic)
        If Not IsNothing(Msrch) Then
            If Msrch.State = 1 Then Msrch.Close()
            Msrch = Nothing
        End If
        Sk_SalesmanBillsToTemp = P_billno : mconn.Close() : Exit Function
    End Function
    ''' <summary>
    ''' Rebuilds a comma list from numbers only. Each trimmed item must parse as a float in the
    ''' invariant culture, or the whole result becomes "". Parsed items are written back in
    ''' round-trip form, so " 5 , 7.50,1e3" becomes "5,7.5,1000". A null or empty input also returns
    ''' "".
    ''' </summary>
    Private Function NumericList(ByVal list As String) As String
        If String.IsNullOrEmpty(list) Then Return ""
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each item As String In list.Split(","c)
            Dim value As Double
            If Not Double.TryParse(item.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return ""
            parts.Add(value.ToString("R", Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", parts)
    End Function

#Region "MR resources"
    ''' <summary>
    ''' Returns "1" when some element of arr equals ustr exactly, and "0" otherwise. Array.Find
    ''' yields Nothing when no element matches, and comparing Nothing to "" is True in Visual Basic.
    ''' </summary>
    Public Function MR_Searchstr(ByVal arr As String(), ByVal ustr As String)
        Dim i As Integer : i = 0
        Dim st As String : st = ""
        st = Array.Find(arr, Function(s) s = ustr)
        If st = "" Then
            MR_Searchstr = "0"
        Else
            MR_Searchstr = "1"
        End If
    End Function
#End Region '*** END OF CLASS ***
End Class
