' Builds a tax-wise input-credit report in the MSHFlexGrid of a form passed in by the caller. For
' each product batch with positive closing stock over the period, it traces that stock back to the
' purchase lines that supplied it and shows each line's supplier, quantity, amount, discount, tax
' and net. One Access-style query unions every stock movement into a closing quantity per batch.
' That query is limited to tax plans whose names match a rate used on the period's purchases or
' transfers in, and it is walked in order of tax plan, product and batch. Each batch's quantity is
' matched to purchases newest first: first in constring's database, then optionally in the
' r_CnnStr database, and any remainder is priced from the stock table as an OPENING row. Per-batch
' subtotals and running grand totals are built alongside the rows, and a progress display can
' cancel the run between records.
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' myform is used late-bound and must expose MSHFlexGrid1, Label3, Text and Show. p_Dt1 and
    ''' p_Dt2 are spliced verbatim between # delimiters in every query, so they must be date text
    ''' the database accepts; cdt1 and cdt2 only appear in captions. P_Tax goes straight into an IN
    ''' list of party codes and must already be a comma-separated, correctly quoted list. An empty
    ''' r_CnnStr turns off the second purchase lookup.
    ''' </summary>
    Public Sub RG_VatWise_ProductInputCredit(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Tax As String, ByVal r_CnnStr As String)
        ' With this in force, a run-time error moves execution to the next statement instead of
        ' leaving the method, so a failed query or field read leaves the affected cells as they
        ' were and the report carries on.
        On Error Resume Next
        Dim ch As Object
        Dim myStock, myQuery, mybatch, mytaxper As Object
        Dim i, n, r As Object
        Dim SSQL, SSQL1, SSQL2, SSQL3, SSQL4, SSQL5, sIn6, myPurchase, mySale, mySalDbCr, myPurDbCr As Object
        Dim rsApply As ADODB.Recordset
        Dim Rs1 As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim Cn1 As ADODB.Connection
        Dim co, cl As Object
        Dim closingquantity As Object
        Dim r1, mycp As Object
        Dim myprodno As Double
        Dim rcol As Object
        Dim mybatchname As String
        Dim m1, m2 As Double
        Dim mt3, mt1, mt2, mt4, mt5, mt6, mt7 As Double
        Dim tcol As Integer

        Dim rs As ADODB.Recordset
        Dim SelectedRS As ADODB.Recordset
        Dim SSql_purchase, SSql_sales As String
        Dim purchasecaption, saleCaption As String
        Dim msample As String
        Dim savebatch As String
        Dim iq, jq, kq As Object
        Dim opQty As Single
        Dim clQty As Single
        Dim clval As Single
        Dim pprate As Double
        Dim dis, tax As Double
        Dim av, mqty As Double

        Dim countRow, colPosition As Integer
        Dim Paraname, tparaname As Object
        Dim ObjClass As clsPmsErrorLog
        Dim EcConn As ADODB.Connection
        Dim rsPur As ADODB.Recordset


        Dim rsPur1 As ADODB.Recordset
        Dim rsPur2 As ADODB.Recordset
        Dim spinqty As Double
        Dim strsquery As String
        Dim strsquery1 As String
        Dim EcConn1 As ADODB.Connection
        Dim pl_condition As String

        Dim taxamt As Double
        Dim gtotal As Double
        Dim GNET As Double
        Dim gmrp As Double
        Dim gquantity As Double
        Dim tmrp As Single
        Dim oldbatchno As Object
        Dim BlnFlag As Boolean
        Dim PrtStr1, PrtStr2 As Object
        Dim PO1 As Double
        Dim RCTQTY As Object
        Dim PTOTAL As Object
        Dim disamt As Object
        Dim msno As Object
        Dim EcConn2 As ADODB.Connection
        Dim STR2 As Object
        Dim total, Tax1, gt8 As Double
        Dim pdtotal As Double
        Dim pname As Object
        Dim str3 As String
        Dim m As Object

        Dim cc As New clsPmsErrorLog
        Dim pd As Object
        ' Cn1 carries every query except the optional second purchase lookup, which uses ecconn4.
        Cn1 = New ADODB.Connection
        Cn1.Open(constring)
        rsPur1 = New ADODB.Recordset
        rs2 = New ADODB.Recordset
        Rs1 = New ADODB.Recordset

        Dim ecconn4 As Connection = New Connection
        ' ecconn4 is opened only for a non-empty r_CnnStr, and the one block that reads from it is
        ' guarded by the same test.
        If r_CnnStr <> "" Then
            ecconn4.Open(r_CnnStr)
        End If
        ' The two halves list the tax rates (taxper) on purchase lines and on transfer-in lines
        ' flagged postinginreport within the period; the outer distinct folds the UNION ALL down
        ' so each rate appears once.
        SSql_purchase = "select distinct taxper from (purchasedetail left join purchase on purchase.sno=purchasedetail.sno) where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by purchasedetail.pno1,batchno,purchasedetail.taxper"
        SSql_sales = "select distinct taxper from (transferindetail left join transferin on transferindetail.sno=transferin.sno) where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  postinginreport=true group by transferindetail.pno1,batchno,transferindetail.taxper"
        str3 = SSql_purchase & vbCr & " UNION ALL " & vbCr & SSql_sales & vbCr
        str3 = "Select distinct taxper from (" & str3 & ")"
        Rs1.Open(str3, Cn1, ADODB.CursorTypeEnum.adOpenStatic)
        ' pd becomes a quoted IN list of those rates for the main query's taxplan.taxname filter.
        ' It starts as a quoted empty literal, so the list is never syntactically empty and the pd
        ' = "" branch is not reached: rates 5 and 12 give '','5','12'. Embedded quotes are doubled
        ' so a rate's text cannot end its literal early.
        pd = "''"
        If Rs1.State = 1 Then
            If Rs1.RecordCount > 0 Then
                Do While Not Rs1.EOF
                    If pd = "" Then
                        pd = "'" & Replace(CStr(Rs1.Fields("taxper").Value), "'", "''") & "'"
                    Else
                        pd = pd & "," & "'" & Replace(CStr(Rs1.Fields("taxper").Value), "'", "''") & "'"
                    End If
                    Rs1.MoveNext()
                Loop
            End If
            Rs1.Close()
            Rs1 = Nothing
        End If

        ' Paraname is used 1-based; 25 of its 38 slots are filled, and n ends at 25 because the
        ' last heading is not followed by an increment.
        ReDim Paraname(37)
        n = 1
        Paraname(n) = "PNo" : n = n + 1
        Paraname(n) = "Product" : n = n + 1
        Paraname(n) = "Group" : n = n + 1
        Paraname(n) = "unit" : n = n + 1
        Paraname(n) = "pack" : n = n + 1
        Paraname(n) = "company" : n = n + 1
        Paraname(n) = "HSN/SAC" : n = n + 1
        ' Column 7's heading comes from BatchName(constring) rather than fixed text.
        Paraname(n) = BatchName(constring) : n = n + 1
        Paraname(n) = "CL Qty" : n = n + 1
        Paraname(n) = "Rec no" : n = n + 1
        Paraname(n) = "Rec date" : n = n + 1
        Paraname(n) = "inv no" : n = n + 1
        Paraname(n) = "inv date" : n = n + 1
        Paraname(n) = "Supplier" : n = n + 1
        Paraname(n) = "TIN/GST No" : n = n + 1
        Paraname(n) = "Address" : n = n + 1
        Paraname(n) = "City" : n = n + 1
        Paraname(n) = "State" : n = n + 1
        Paraname(n) = "Pur Qty" : n = n + 1
        Paraname(n) = "Pur Rate" : n = n + 1
        Paraname(n) = "PUR AMT" : n = n + 1
        Paraname(n) = "DIS%" : n = n + 1
        Paraname(n) = "Dis Amt" : n = n + 1
        Paraname(n) = "TAX AMT" : n = n + 1
        Paraname(n) = "NET AMT"
        ' n is 25 here, so the grid gets columns 0 to 24. Row 0 is the fixed heading row and data
        ' starts at row 2, leaving row 1 blank.
        myform.MSHFlexGrid1.set_Cols(n)
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.FixedRows = 1

        ' The upper bound is evaluated once from n = 25, giving 0 to 24, and heading n + 1 of the
        ' 1-based array goes to column n.
        For n = 0 To (n - 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, n, UCase(Paraname(n + 1)))
        Next

        ' Each block below sets alignment and width for one column in order, 0 to 24. In the flex
        ' grid's settings 1 is left-centre and 7 is right-centre, so CL Qty (8) and Pur Qty
        ' through NET AMT (18 to 24) are right aligned; widths are in twips.
        n = 0
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1000)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 3500)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 2000)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1500)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1500)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 3000)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 2000)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1500)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        myform.MSHFlexGrid1.set_ColWidth(n, 1500)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1000)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1200)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1300)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1200)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 3000)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 2000)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 3000)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1700)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 1)
        myform.MSHFlexGrid1.set_ColWidth(n, 1700)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        myform.MSHFlexGrid1.set_ColWidth(n, 1700)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        myform.MSHFlexGrid1.set_ColWidth(n, 1700)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        myform.MSHFlexGrid1.set_ColWidth(n, 1700)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        myform.MSHFlexGrid1.set_ColWidth(n, 1000)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        myform.MSHFlexGrid1.set_ColWidth(n, 1700)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        myform.MSHFlexGrid1.set_ColWidth(n, 1700)
        n = n + 1
        myform.MSHFlexGrid1.set_ColAlignment(n, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n, 7)
        myform.MSHFlexGrid1.set_ColWidth(n, 1700)
        n = n + 1

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "TAX WISE PRODUCT INPUT CREDIT"
        ' The caption shows only cdt2, while the progress title built in the loop shows cdt1 To
        ' cdt2.
        myform.Label3.Text = "TAX WISE PRODUCT INPUT CREDIT As On " & cdt2

        ' Each movement query returns the same five columns, OQTY, INQTY, OUTQTY, pno1 and
        ' batchno, with zero in the quantity columns it does not fill. That lets them be joined by
        ' UNION ALL and summed per batch. This first one gives opening stock including free
        ' quantity.
        mybatch = "select sum(prodstockopening.quantity+prodstockopening.quantityfree) as OQTY ,0 AS INQTY,0 AS OUTQTY,pno1,batchno from prodstockopening group by pno1,batchno"
        ' Inward sources here: purchases; transfers in (mySale reads transferindetail into INQTY);
        ' finalised credits (status 'F'); and surplus entries.
        myPurchase = "select 0 AS OQTY,sum(qtybilled+qtyfree+qtyrepl) as INQTY,0 AS OUTQTY,pno1,batchno from purchasedetail left join purchase on purchase.sno=purchasedetail.sno where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        mySale = "select 0 AS OQTY,sum(qtybilled+qtyfree+qtyrepl) as INQTY,0 AS OUTQTY,pno1,batchno from transferindetail left join transferin on transferindetail.sno=transferin.sno where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  postinginreport=true group by pno1,batchno"
        mySalDbCr = "select 0 AS OQTY,sum(creditdetail.quantity+quantityfree) as INQTY,0 AS OUTQTY,pno1,batchno from creditdetail left join credit on credit.creditno=creditdetail.creditno where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"
        myPurDbCr = "select 0 AS OQTY,sum(surplusdetail.quantity+freequantity) as INQTY,0 AS OUTQTY,pno1,batchno from surplusdetail left join surplus on surplusdetail.invno=surplus.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        ' Outward sources: sales, transfers out, samples, finalised debits, shortages, breakage
        ' (sIn6) and hold entries, each summed with free and replacement quantity where its table
        ' has them.
        SSQL = "select 0 AS OQTY,0 AS INQTY,sum(saledetail.quantity+freequantity+repqty) as OUTQTY,pno1,batchno from saledetail left join sale on sale.invno=saledetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# GROUP BY pno1,batchno"
        SSQL1 = "select 0 AS OQTY,0 AS INQTY,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,pno1,batchno from transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  postinginreport=true group by pno1,batchno"
        SSQL2 = "select 0 AS OQTY,0 AS INQTY,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,pno1,batchno from sampledetail left join sample on sample.invno=sampledetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        SSQL3 = "select 0 AS OQTY,0 AS INQTY,sum(debitdetail.quantity+quantityfree) as OUTQTY,pno1,batchno from debitdetail left join debit on debit.creditno=debitdetail.creditno where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"
        SSQL4 = "select 0 AS OQTY,0 AS INQTY,sum(shortagedetail.quantity+freequantity) AS OUTQTY,pno1,batchno from shortagedetail left join shortage on shortage.invno=shortagedetail.invno  where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        sIn6 = "select 0 AS OQTY,0 AS INQTY,sum(breakagedetail.quantity+freequantity) as OUTQTY,breakagedetail.pno1,batchno from breakagedetail left join breakage on breakagedetail.invno=breakage.invno  where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by pno1,batchno"
        SSQL5 = "select 0 AS OQTY,0 AS INQTY,sum(holddetail.quantity+freequantity) as OUTQTY,pno1,batchno from holddetail left join hold on hold.invno=holddetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        Dim Scheme1 As String
        ' Challan quantity counts as inward after subtracting convqty, so a line with 10 billed, 2
        ' free and 4 converted adds 8.
        Scheme1 = "select 0 AS OQTY,sum(qtybilled+qtyfree-convqty) as INQTY, 0 AS OUTQTY,pno1,batchno from challandetail left join challan on challandetail.sno=challan.sno where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        Dim strsquery2 As String
        ' strsquery to strsquery3 add inward returns, releases and replacements in; sales and
        ' transfer-out returns are dated by the original document's invdate through their creditno
        ' join.
        strsquery = "select 0 AS OQTY,sum(salesreturndetail.quantity+quantityfree) as INQTY ,0 AS OUTQTY,pno1,batchno from salesreturndetail left join sale on sale.invno=salesreturndetail.creditno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"
        strsquery1 = "select 0 AS OQTY,sum(toutreturndetail.quantity+quantityfree) as INQTY,0 AS OUTQTY,pno1,batchno from toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' and postinginreport=true group by pno1,batchno"
        strsquery2 = "select 0 AS OQTY,sum(releasedetail.quantity+freequantity) as INQTY,0 AS OUTQTY,pno1,batchno from releasedetail left join release on release.invno=releasedetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        Dim strsquery3 As String
        strsquery3 = "select 0 AS OQTY,sum(replaceindetail.quantity+quantityfree) as INQTY,0 AS OUTQTY,pno1,batchno from replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"
        Dim strsquery4 As String
        ' Pack lines count as outward net of convqty and only where convert=false; strsquery9
        ' mirrors this for pack returns as inward.
        strsquery4 = "select 0 AS OQTY,0 AS INQTY,sum(packdetail.quantity+freequantity+repqty-convqty) as OUTQTY,pno1,batchno from packdetail left join pack on packdetail.invno=pack.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and convert=false group by pno1,batchno"

        Dim strsquery5 As String
        strsquery5 = "select 0 AS OQTY,0 AS INQTY,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,pno1,batchno from replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        Dim strsquery7 As String
        ' Transfer-in and purchase returns are outward and are dated by the original transferin or
        ' purchase sdate.
        strsquery7 = "select 0 AS OQTY,0 AS INQTY, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,pno1,batchno from TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno where transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' and  postinginreport=true group by pno1,batchno"
        Dim strsquery8 As String
        strsquery8 = "select 0 AS OQTY,0 AS INQTY, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,pno1,batchno from PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno where purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"
        Dim strsquery9 As String
        strsquery9 = "select 0 AS OQTY, sum(packreturndetail.quantity+quantityfree) as INQTY, 0 AS OUTQTY,pno1,batchno from packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO where pACK.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' and convert=false group by pno1,batchno"
        Dim strsquery10 As String
        ' Processing output items (outpno1) add stock and processing input items (inpno1) remove
        ' it, both dated by PROCESSING.dateofprocessing and aliased to pno1 and batchno to fit the
        ' union.
        strsquery10 = "select 0 AS OQTY, sum(processingoutdetail.outpno1qty) as INQTY ,0 AS OUTQTY,processingoutdetail.outpno1 as pno1,processingoutdetail.BatchNo as batchno from processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname where PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by processingoutdetail.outpno1,processingoutdetail.BatchNo"
        Dim strsquery11 As String
        strsquery11 = "select 0 AS OQTY, 0 as INQTY, sum(processingINdetail.INpno1qty) AS OUTQTY,processingINdetail.inpno1 as pno1,processingINdetail.BatchNo as batchno from processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname where PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by processingINdetail.inpno1,processingINdetail.BatchNo"

        ' mybatch becomes one UNION ALL of 24 movement queries, opening stock plus 23 others;
        ' their order does not matter because the rows are only summed.
        mybatch = mybatch & " union all " & myPurchase & " UNION ALL " & mySale & " UNION ALL " & mySalDbCr & " UNION ALL " & myPurDbCr & " UNION ALL " & SSQL & " UNION ALL " & SSQL1 & " UNION ALL " & SSQL2 & " UNION ALL " & SSQL3 & " UNION ALL " & SSQL4 & " UNION ALL " & sIn6 & " UNION ALL " & SSQL5 & " UNION ALL " & Scheme1 & " UNION ALL " & strsquery & " UNION ALL " & strsquery1 & " UNION ALL " & strsquery2 & " UNION ALL " & strsquery3 & " UNION ALL " & strsquery4 & " UNION ALL " & strsquery5 & " UNION ALL " & strsquery7 & " UNION ALL " & strsquery8 & " UNION ALL " & strsquery9 & " UNION ALL " & strsquery10 & " UNION ALL " & strsquery11
        Dim strsquery6 As String

        ' CLOSINGQTY sums OQTY + INQTY − OUTQTY over every movement row of a product and batch, so
        ' opening 50, purchases 100 and sales 30 give 120. Left joins then add product, company,
        ' unit and packing text. temp maps each product (dlong1 = pno1) to a tax plan name in
        ' dstring1, which leads on to the tax plan, its account party and the taxplanstructure
        ' row.
        strsquery6 = "select p_data.BatchNo, SUM(p_data.OQTY+p_data.INQTY-p_data.OUTQTY) AS CLOSINGQTY,p_data.pno1,product.pname as product,taxplan.account as acccode,  taxplan.taxname as taxacc,party1.pname as prodcompany, product.groupname, "
        strsquery6 = strsquery6 & "ltrim(str(product.pack1))+'X'+ltrim(str( product.pack2)) as Packing, product.ProdPack,iif(isnull(unit.unitname),'',unit.unitname) as unitname from (((((((" & mybatch & ") as p_data " & " left join product on p_data.pno1=product.pno1)left join temp on product.pno1=temp.dlong1)" & " left join taxplan on  temp.dstring1=taxplan.taxname) left join party on taxplan.account=party.pcode)LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) left join party as party1 on product.company=party1.pcode) left join unit on product.unit=unit.unitno "
        ' These tests read columns of left-joined tables, so a batch whose product has no matching
        ' tax plan or account party drops out. P_Tax and pd are inserted as ready-made lists.
        strsquery6 = strsquery6 & "WHERE GSTTYPE<>0  and party.pcode in (" & P_Tax & ") and taxplan.taxname in(" & pd & ")"
        ' Ordering by tax plan name first keeps each plan's batches together, which the header
        ' test in the loop (cl against co) relies on; within a plan, rows run by product name and
        ' then batch.
        strsquery6 = strsquery6 & " group by p_data.batchno,p_data.pno1,product.pname,taxplan.account ,taxplan.taxname,party1.pname, product.groupname, product.pack1,product.pack2, "
        strsquery6 = strsquery6 & " product.ProdPack,unit.unitname order by taxplan.taxname,product.pname,p_data.BatchNo"
        rs = New ADODB.Recordset
        rsPur = New ADODB.Recordset
        If rs.State = 1 Then rs.Close()
        rs = New ADODB.Recordset
        rs.Open(strsquery6, Cn1, ADODB.CursorTypeEnum.adOpenStatic)
        ' myStock is the grid row being written. Rows is reset to 3 just below, so Rows starts at
        ' myStock + 1, and each later increment of myStock is paired with one more grid row.
        myStock = 2
        n = 0

        myform.MSHFlexGrid1.Rows = 3
        Do While Not rs.EOF
            ' r1 is the 1-based position of the current record. It is read before zero-stock
            ' records are skipped, so the progress display is set up once, on the first record,
            ' and checked for cancellation on each later pass.
            r = rs.AbsolutePosition
            r1 = r

            Dim Title As String
            Title = "TAX WISE PRODUCT INPUT CREDIT " & cdt1 & " To " & cdt2

            If Val(r1) = 1 Then
                m = pmsSetProcess("Please Wait !!! Preparing Report.....", Title)
            Else
                ' A True result from pmsProcessStatus leaves the method at once, so a cancelled
                ' run never shows the form.
                If pmsProcessStatus(m, "") = True Then Exit Sub
            End If
            tparaname = "Gathering Information....."

            ' Batches whose closing quantity is zero or negative are skipped. Reaching the end
            ' while skipping ends the report loop, so a trailing run of such batches adds no rows.
            Do Until rs.Fields("CLOSINGQTY").Value > 0
                rs.MoveNext()
                If rs.EOF = True Then Exit Do
            Loop
            If rs.EOF = True Then
                Exit Do
            End If


            cl = rs.Fields("taxacc").Value

            ' A change of tax plan name writes a header row, with the name in column 1 on yellow,
            ' before the batch row. co is still unset for the first record, so the first plan
            ' normally gets a header too.
            If cl <> co Then
                myform.MSHFlexGrid1.Row = myStock
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(myStock, 1, rs.Fields("taxacc").Value)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myStock = myStock + 1
            End If
            ' Columns 0 to 8 take the batch's product details and closing quantity; column 4
            ' receives the pack1Xpack2 text and column 6 receives ProdPack.
            n = 0
            myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rs.Fields("pno1").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rs.Fields("product").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rs.Fields("groupname").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rs.Fields("unitname").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rs.Fields("Packing").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rs.Fields("prodcompany").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rs.Fields("ProdPack").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rs.Fields("batchno").Value)
            n = n + 1
            myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rs.Fields("CLOSINGQTY").Value)
            n = n + 1
            ' mqty is the quantity still to be matched to purchases. It is consumed newest
            ' purchase first, and whatever is left at the end is shown as an OPENING row.
            mqty = rs.Fields("CLOSINGQTY").Value

            myprodno = rs.Fields("pno1").Value
            ' Quotes in the batch number are doubled before it goes into a literal; myprodno is
            ' inserted as a number.
            savebatch = Replace(CStr(rs.Fields("batchno").Value), "'", "''")
            ' This text is used as a subquery: the purchase snos that have a line for this product
            ' and batch whose taxper matches some tax plan name. The outer query lists those lines
            ' within the period, newest sdate first, so recent purchases are matched before older
            ' ones.
            myPurchase = "SELECT DISTINCT purchasedetail.sno FROM taxplan INNER JOIN purchasedetail ON taxplan.taxname = purchasedetail.taxper where purchasedetail.pno1=" & myprodno & " and purchasedetail.batchno='" & savebatch & "'"
            mycp = "Select purchasedetail.TOTAL, purchasedetail.scheme, party.bstno, purchase.sno, purchase.invno, purchase.invdate, purchase.sdate, party.pname, party.address1, party.address2, party.city, party.state, purchasedetail.qtybilled, purchasedetail.qtyfree, purchasedetail.discountamount, purchasedetail.discountper, purchasedetail.purchaserate, purchasedetail.salerate, purchasedetail.mrp, purchasedetail.batchno, purchasedetail.taxper FROM (purchase LEFT JOIN purchasedetail On purchase.sno = purchasedetail.sno) LEFT JOIN party On purchase.pcode = party.pcode where purchasedetail.pno1=" & myprodno & " And purchasedetail.batchno='" & savebatch & "' and purchase.sno in (" & myPurchase & ") and purchase.sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by purchase.sdate desc"
            If rsPur.State = 1 Then rsPur.Close()
            rsPur.Open(mycp, Cn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' colPosition (9, the Rec no column) is where every purchase, OPENING and TOTAL row
            ' for this batch starts; columns 0 to 8 are written only on the batch's first row.
            colPosition = n
            ' m1, m2, mt3, mt4 and mt5 are this batch's subtotals of quantity, amount, discount,
            ' tax and net. pdtotal, pprate, dis, total and gt8 are the report's grand totals and
            ' are never reset.
            m1 = 0
            m2 = 0
            mt3 = 0
            mt4 = 0
            mt5 = 0
            Dim ret_val As Double

            ' tq counts the detail rows written for this batch, including an OPENING row; a TOTAL
            ' row is added only when it exceeds 1.
            Dim tq As Integer
            tq = 0
            Do While Not rsPur.EOF
                ' Together the two tests take a line whenever mqty is positive or its qtybilled is
                ' not above mqty, so once mqty reaches 0 only lines billed at 0 or less still
                ' qualify. Only billed quantity is matched, while CLOSINGQTY also includes free
                ' and replacement quantities.
                If (mqty >= rsPur.Fields("qtybilled").Value) Or (mqty > 0 And mqty < rsPur.Fields("qtybilled").Value) Then
                    n = colPosition
                    tq = tq + 1
                    RCTQTY = 0
                    PTOTAL = 0
                    disamt = 0
                    ' A partial line is priced pro rata. Closing 150 against newest lines of 100
                    ' and 80 first takes 100 at that line's own total and discount amount. It then
                    ' takes 50 at 50 × purchaserate, with discount 50 × rate × discountper / 100,
                    ' which leaves mqty at 0.
                    If mqty < rsPur.Fields("qtybilled").Value Then
                        RCTQTY = mqty
                        PTOTAL = mqty * rsPur.Fields("purchaserate").Value
                        disamt = (PTOTAL * rsPur.Fields("discountper").Value) / 100
                    Else
                        RCTQTY = rsPur.Fields("qtybilled").Value
                        PTOTAL = rsPur.Fields("total").Value
                        disamt = rsPur.Fields("discountamount").Value
                    End If

                    m1 = m1 + RCTQTY
                    m2 = m2 + PTOTAL
                    mt3 = mt3 + disamt
                    pdtotal = pdtotal + RCTQTY
                    pprate = pprate + PTOTAL
                    dis = dis + disamt
                    ' Columns 9 to 17 get receipt number and date, invoice number and date,
                    ' supplier name, bstno, address1, city and state, with dates shown as
                    ' dd/MM/yy.
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur.Fields("sno").Value)
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(rsPur.Fields("sdate").Value, "dd/MM/yy"))
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur.Fields("invno").Value)
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(rsPur.Fields("invdate").Value, "dd/MM/yy"))
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur.Fields("pname").Value)
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur.Fields("bstno").Value)
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur.Fields("address1").Value)
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur.Fields("city").Value)
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur.Fields("state").Value)
                    n = n + 1
                    ' Columns 18 to 22 hold the matched quantity, purchase rate, amount, discount
                    ' percent and discount amount.
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, RCTQTY)
                    n = n + 1

                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(rsPur.Fields("purchaserate").Value, "########0.00"))
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(Val(PTOTAL), "########0.00"))
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur.Fields("discountper").Value)
                    n = n + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(Val(disamt), "########0.00"))
                    n = n + 1


                    ' RG_ReturnTaxValue's result fills TAX AMT for the matched quantity, given the
                    ' line's rate, mrp, discount percent and taxper plus P_Tax; it also feeds NET
                    ' AMT.
                    ret_val = RG_ReturnTaxValue(constring, rsPur.Fields("purchaserate").Value, rsPur.Fields("mrp").Value, Val(RCTQTY), 0, rsPur.Fields("discountper").Value, rsPur.Fields("taxper").Value, P_Tax)

                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(ret_val, "########0.00"))
                    n = n + 1
                    ' NET AMT is rate × matched quantity plus tax less discount: 50 at 10 with a
                    ' 5% discount and tax T shows 500 + T − 25.
                    myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(((rsPur.Fields("purchaserate").Value * RCTQTY) + ret_val - Val(disamt)), "########0.00"))


                    mt4 = mt4 + Val(ret_val)
                    ' mt5 and gt8 add the NET AMT cell as displayed, to two decimals, so the
                    ' totals agree with the visible rows.
                    mt5 = mt5 + Val(myform.MSHFlexGrid1.get_TextMatrix(myStock, n))
                    total = total + ret_val
                    gt8 = gt8 + Val(myform.MSHFlexGrid1.get_TextMatrix(myStock, n))
                    ' The next match goes on a new row; the first match shares the batch's row
                    ' with its product details.
                    myStock = myStock + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    ' Reducing mqty by the matched quantity is what stops older lines being taken
                    ' once the closing stock is covered.
                    mqty = mqty - RCTQTY
                End If
                rsPur.MoveNext()
            Loop
            ' When r_CnnStr is set and stock is still unmatched, the same matching runs against
            ' the second database. This query has no date limit, and the myPurchase subquery text
            ' also runs on that database, so it needs the same tables.
            If r_CnnStr <> "" And mqty > 0 Then
                mycp = "SELECT purchasedetail.TOTAL, purchasedetail.scheme, party.bstno, purchase.sno, purchase.invno, purchase.invdate, purchase.sdate, party.pname, party.address1, party.address2, party.city, party.state, purchasedetail.qtybilled, purchasedetail.qtyfree, purchasedetail.discountamount, purchasedetail.discountper, purchasedetail.purchaserate, purchasedetail.salerate, purchasedetail.mrp, purchasedetail.batchno, purchasedetail.taxper FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN party ON purchase.pcode = party.pcode where purchasedetail.pno1=" & myprodno & " and purchasedetail.batchno='" & savebatch & "' and purchase.sno in (" & myPurchase & ") "
                mycp = mycp & " order by purchase.sdate desc"
                If rsPur1.State = 1 Then rsPur1.Close()
                rsPur1.Open(mycp, ecconn4, ADODB.CursorTypeEnum.adOpenStatic)
                Do While Not rsPur1.EOF
                    ' Matching follows the same rules as the first pass and continues from the
                    ' leftover mqty; subtotals, grand totals and tq accumulate across both passes.
                    If mqty >= rsPur1.Fields("qtybilled").Value Or (mqty > 0 And mqty < rsPur1.Fields("qtybilled").Value) Then
                        n = colPosition
                        tq = tq + 1
                        RCTQTY = 0
                        PTOTAL = 0
                        disamt = 0
                        If mqty < rsPur1.Fields("qtybilled").Value Then
                            RCTQTY = mqty
                            PTOTAL = mqty * rsPur1.Fields("purchaserate").Value
                            disamt = (PTOTAL * rsPur1.Fields("discountper").Value) / 100
                        Else
                            RCTQTY = rsPur1.Fields("qtybilled").Value
                            PTOTAL = rsPur1.Fields("total").Value
                            disamt = rsPur1.Fields("discountamount").Value
                        End If

                        m1 = m1 + RCTQTY
                        m2 = m2 + PTOTAL
                        mt3 = mt3 + disamt
                        pdtotal = pdtotal + RCTQTY
                        pprate = pprate + PTOTAL
                        dis = dis + disamt
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur1.Fields("sno").Value)
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(rsPur1.Fields("sdate").Value, "dd/MM/yy"))
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur1.Fields("invno").Value)
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(rsPur1.Fields("invdate").Value, "dd/MM/yy"))
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur1.Fields("pname").Value)
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur1.Fields("bstno").Value)
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur1.Fields("address1").Value)
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur1.Fields("city").Value)
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur1.Fields("state").Value)
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, RCTQTY)
                        n = n + 1

                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(rsPur1.Fields("purchaserate").Value, "########0.00"))
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(Val(PTOTAL), "########0.00"))
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, rsPur1.Fields("discountper").Value)
                        n = n + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(Val(disamt), "########0.00"))
                        n = n + 1


                        ret_val = RG_ReturnTaxValue(constring, rsPur1.Fields("purchaserate").Value, rsPur1.Fields("mrp").Value, Val(RCTQTY), 0, rsPur1.Fields("discountper").Value, rsPur1.Fields("taxper").Value, P_Tax)

                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(ret_val, "########0.00"))
                        n = n + 1
                        ' On this pass NET AMT is rate × matched quantity plus tax: 50 at 10 with
                        ' tax T shows 500 + T.
                        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(((rsPur1.Fields("purchaserate").Value * RCTQTY) + ret_val), "########0.00"))


                        mt4 = mt4 + ret_val
                        mt5 = mt5 + Val(myform.MSHFlexGrid1.get_TextMatrix(myStock, n))
                        gt8 = gt8 + Val(myform.MSHFlexGrid1.get_TextMatrix(myStock, n))
                        total = total + ret_val
                        myStock = myStock + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        mqty = mqty - RCTQTY
                    End If
                    rsPur1.MoveNext()
                Loop
            End If
            ' Closing stock still unmatched becomes one OPENING row priced from the stock table's
            ' purchaserate, with a null rate or mrp read as 0.
            If mqty > 0 Then
                n = colPosition
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, "OPENING")
                n = n + 1
                ' n moves from 10 to 18 so the remaining quantity lands in Pur Qty, leaving the
                ' supplier columns 10 to 17 empty.
                n = n + 8
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, mqty)
                n = n + 1

                If rsPur.State = 1 Then rsPur.Close()
                rsPur.Open("select iif(isnull(purchaserate),0,purchaserate) as purrate ,  iif(isnull(mrp),0,mrp) as mrp1 from stock where pno1=" & myprodno & " and batchno='" & savebatch & "'", Cn1, ADODB.CursorTypeEnum.adOpenStatic)
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(rsPur.Fields("purrate").Value, "########0.00"))
                n = n + 1
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(rsPur.Fields("purrate").Value * mqty, "########0.00"))
                n = n + 1
                ' DIS% and Dis Amt are written as 0, and the tax call below also gets 0 discount,
                ' so an opening row's net is rate × quantity plus tax.
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, 0)
                n = n + 1

                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, 0)
                n = n + 1

                ret_val = 0
                ' Purchase rows pass the line's taxper here, but this call passes the batch's tax
                ' plan name (taxacc).
                ret_val = RG_ReturnTaxValue(constring, rsPur.Fields("purrate").Value, rsPur.Fields("mrp1").Value, mqty, 0, 0, rs.Fields("taxacc").Value, P_Tax)

                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(ret_val, "########0.00"))
                n = n + 1
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(((rsPur.Fields("purrate").Value * mqty) + ret_val), "########0.00"))

                ' The OPENING row adds to the same subtotals and grand totals as a matched
                ' purchase line and counts toward tq. myStock is not advanced here; the increment
                ' for the TOTAL row, or the one at the end of the batch, moves past it.
                m1 = m1 + mqty
                mt4 = mt4 + ret_val
                mt5 = mt5 + Val(myform.MSHFlexGrid1.get_TextMatrix(myStock, n))
                m2 = m2 + rsPur.Fields("purrate").Value * mqty
                tq = tq + 1
                pdtotal = pdtotal + mqty
                total = total + ret_val
                gt8 = gt8 + Val(myform.MSHFlexGrid1.get_TextMatrix(myStock, n))
                pprate = pprate + rsPur.Fields("purrate").Value * mqty
            End If
            ' With two purchase rows at S and S+1, myStock is left at S+2, so TOTAL lands at S+3
            ' and S+2 stays blank. With purchases at S and S+1 plus an OPENING row at S+2, TOTAL
            ' also lands at S+3. A single detail row gets no TOTAL.
            If tq > 1 Then
                myStock = myStock + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                n = colPosition
                myform.MSHFlexGrid1.Col = n
                myform.MSHFlexGrid1.Row = myStock
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, "TOTAL")

                ' From column 9 the offsets put the subtotals in Pur Qty (18), PUR AMT (20), Dis
                ' Amt (22), TAX AMT (23) and NET AMT (24), leaving Pur Rate and DIS% blank. Row
                ' and Col are set first because CellFontBold applies to the current cell.
                n = n + 9
                myform.MSHFlexGrid1.Col = n
                myform.MSHFlexGrid1.Row = myStock
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, m1)
                n = n + 2
                myform.MSHFlexGrid1.Col = n
                myform.MSHFlexGrid1.Row = myStock
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(m2, "########0.00"))
                n = n + 2
                myform.MSHFlexGrid1.Col = n
                myform.MSHFlexGrid1.Row = myStock
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(mt3, "########0.00"))
                n = n + 1
                myform.MSHFlexGrid1.Col = n
                myform.MSHFlexGrid1.Row = myStock
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(mt4, "########0.00"))
                n = n + 1
                myform.MSHFlexGrid1.Col = n
                myform.MSHFlexGrid1.Row = myStock
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(mt5, "########0.00"))


            End If

            ' co keeps this batch's tax plan name so the next record's header test can see a
            ' change.
            co = rs.Fields("taxacc").Value
            ' This advance moves past an OPENING or TOTAL row; after a batch whose last purchase
            ' row already moved myStock on, it leaves one blank row instead.
            myStock = myStock + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rs.MoveNext()

        Loop
        ' The grand-total row comes one row further on, in bold on yellow, using the same column
        ' offsets as the per-batch TOTAL rows.
        myStock = myStock + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' colPosition keeps its last value, 9. If no batch was written it is still 0, and the
        ' label and totals land at columns 0, 9, 11, 13, 14 and 15.
        n = colPosition
        myform.MSHFlexGrid1.Col = n
        myform.MSHFlexGrid1.Row = myStock
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, "G TOTAL")

        n = n + 9
        myform.MSHFlexGrid1.Col = n
        myform.MSHFlexGrid1.Row = myStock
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' pdtotal, pprate, dis, total and gt8 cover every matched and OPENING row across all tax
        ' plans and both databases.
        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, pdtotal)
        n = n + 2
        myform.MSHFlexGrid1.Col = n
        myform.MSHFlexGrid1.Row = myStock
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(pprate, "########0.00"))
        n = n + 2
        myform.MSHFlexGrid1.Col = n
        myform.MSHFlexGrid1.Row = myStock
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(dis, "########0.00"))
        n = n + 1
        myform.MSHFlexGrid1.Col = n
        myform.MSHFlexGrid1.Row = myStock
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(total, "########0.00"))
        n = n + 1
        myform.MSHFlexGrid1.Col = n
        myform.MSHFlexGrid1.Row = myStock
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(myStock, n, Format(gt8, "########0.00"))

        ' The form is shown only once the whole grid is filled, and then the progress display from
        ' pmsSetProcess is closed.
        myform.Show()
        pmsCloseProcess(m)

    End Sub


End Class
