' Builds a day-by-day stock register for a list of products and writes it into the MSHFlexGrid of
' a late-bound form, using one ADO connection. It first sums the minor stock movements over the
' caller's period to decide whether the optional OTHER IN and OTHER OUT columns appear, and then
' lays out the headers. Next it opens four recordsets: opening balances before the start date,
' per-day other movements, per-day purchases and challans, and per-day sales and packs. A loop
' over each product and each day filters those recordsets to one product and one date, computes
' opening, total and closing stock, and carries each closing into the next day's opening. Godown
' restrictions are added as SQL fragments only when the Godown table has rows.
Partial Public Class EvneVex

    ''' <summary>
    ''' P_TPROD1, P_TPROD2 and P_TPROD3 are parallel comma-separated lists. They hold the product
    ''' numbers, which go into SQL IN lists and ADO filters, the display names, and the per-product
    ''' divisors used when chkval is True. p_Dt1 and p_Dt2 bound only the first summary query, while
    ''' cdt1 and cdt2 drive the opening-stock cutoff and the day loop. trans = 1 lets a day with no
    ''' movement be overwritten by the next day. myform is late bound and must expose MSHFlexGrid1,
    ''' Label3, Text and Show.
    ''' </summary>
    Public Sub MR_STOCKRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, ByVal trans As Integer, ByVal chkval As Boolean, ByVal P_TPROD3 As String, ByVal G_DWN1 As String, ByVal G_DWN2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)

        ' With Resume Next, a failing statement such as a query that cannot open is skipped and
        ' execution carries on. A recordset that did not open stays closed, which is why most
        ' reads below test State = 1 before touching data.
        On Error Resume Next
        Dim LRO As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' The connection opened from constring serves every recordset in the method and is closed
        ' once, after the grid is filled.
        cn.Open(constring)
        Dim uptopen As Object = 0
        ' tmpsdate walks from cdt1 towards tmpedate (cdt2) one day at a time in the day loop.
        Dim tmpsdate As Date
        Dim tmpedate As Date
        Dim intCtr As Integer
        Dim j As Integer
        Dim l_ctr As Integer
        Dim strdate As String
        Dim l_Reportname As String
        Dim uptext1 As Integer
        Dim l_proccount As Integer
        Dim m_count As Long
        Dim i As Long
        Dim strQuery2 As String
        Dim strQuery As String
        Dim strQueryCRNOTE As String
        Dim strQuerySur As String
        Dim strQueryTOutRETN As String
        Dim strQueryCSNOTE As String
        Dim strqueryprc As String
        Dim strQueryBrke As String
        Dim strQueryOpStock As String
        Dim strQueryHoldall As String
        Dim strQueryPurRETN As String
        Dim strQuerysal As String
        Dim strQueryTOtin As String
        Dim strQueryRelease As String
        Dim strQueryRepat As String
        Dim strQueryRepaOut As String
        Dim str1 As String
        Dim Str4 As String
        Dim Str5 As String
        Dim Str6 As String
        Dim Str7 As String
        Dim Str8 As String
        Dim Str9 As String
        Dim strQueryTRANSIN As String
        Dim Str11 As String
        Dim Str12 As String
        Dim Str13 As String
        Dim newstr_temp As String
        Dim strQuery6 As String
        Dim strget As String
        Dim strquery4 As String
        Dim cn1 As String
        Dim P_Dt As String
        Dim strBatchNo As String
        Dim L_str As String
        Dim gitem As String
        Dim OSBQty As Double
        ' L_OpStk carries the running balance: the opening stock before the first day, then each
        ' day's closing figure.
        Dim L_OpStk As Double
        ' Inside the day loop, INAmt holds the purchase and challan quantity read from an INQTY
        ' field, INQty the other-in total, OUTQty1 the sales and packs, and OUTQty the other-out
        ' total. All four are reset at the start of every day.
        Dim INQty As Double
        Dim INAmt As Double
        Dim OUTQty As Double
        Dim OUTQty1 As Double
        Dim TotStQty As Double
        ' flag marks that the OTHER OUT column exists and flag1 that the OTHER IN column exists.
        ' Both are fixed before the headers are laid out and are read again for every row written.
        Dim flag As Boolean
        Dim flag1 As Boolean
        Dim str_stno1(), str_trno1() As String
        Dim colwi() As String
        Dim ColNo As Object
        Dim l_rowcount As Object
        Dim prodno As Object

        ' Of these recordsets, rsproddet, rspurchase, rsstk and rsopqty carry the report data.
        ' Each is opened once with all products and then narrowed with Filter inside the loops.
        Dim rsproddet As New ADODB.Recordset
        Dim rspurchase As New ADODB.Recordset
        Dim rsstk As New ADODB.Recordset
        Dim rsstk1 As New ADODB.Recordset
        Dim rschk As New ADODB.Recordset
        Dim rschk1 As New ADODB.Recordset
        Dim rschk2 As New ADODB.Recordset
        Dim rschk3 As New ADODB.Recordset
        Dim rschk4 As New ADODB.Recordset
        Dim rsop As New ADODB.Recordset
        Dim rsopqty As New ADODB.Recordset
        Dim rsin As New ADODB.Recordset
        Dim rsout As New ADODB.Recordset
        Dim rsin2 As New ADODB.Recordset
        Dim rsin3 As New ADODB.Recordset
        Dim rsout2 As New ADODB.Recordset
        Dim rssurp As New ADODB.Recordset
        Dim rsholdin As New ADODB.Recordset
        Dim rssale As New ADODB.Recordset
        Dim rssample As New ADODB.Recordset
        Dim rscredit As New ADODB.Recordset
        Dim rspur As New ADODB.Recordset
        Dim rstout As New ADODB.Recordset
        Dim rsdebit As New ADODB.Recordset
        Dim rsbreak As New ADODB.Recordset
        Dim rsop1 As New ADODB.Recordset
        Dim rsprocessingout As New ADODB.Recordset

        rsprocessingout = Nothing
        rsprocessingout = New ADODB.Recordset
        ' A static cursor makes RecordCount report the real number of rows, and the godown count
        ' depends on that. The fresh New replaces the object created by the declaration.
        rsprocessingout.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim l_NoOfGodn As Object
        ' Only the number of godown rows matters here. It decides whether the godown clauses below
        ' are filled or left empty.
        If rsprocessingout.RecordCount > 0 Then
            l_NoOfGodn = 0
            l_NoOfGodn = rsprocessingout.RecordCount
        Else
            l_NoOfGodn = 0
        End If
        If rsprocessingout.State = 1 Then rsprocessingout.Close()

        '==================================For Selected Godowns=========================================================
        Dim s_DWN As String, p_DWN As String, c_DWN As String, H_DWN As String, tp_DWN As String, m_DWN As String
        Dim sr_DWN As String, sp_DWN As String, st_DWN As String, prr_DWN As String, bk_DWN As String, sk_DWN As String, ss_DWN As String
        Dim spk_DWN As String, stk_DWN As String, stk1_DWN As String
        Dim tot_DWN As String, pk_DWN As String, chal_DWN As String, sr1_DWN As String, t1_DWN As String, pk1_DWN As String
        Dim prc_DWN As String, prc1_DWN As String, st_DWN2 As String, st_DWN3 As String
        ' When the Godown table has any row, every transaction table gets its own "and
        ' <table>.godownname in (G_DWN2)" fragment, so G_DWN2 must already be a comma-separated
        ' list of SQL literals. With no godowns every fragment is empty and no godown restriction
        ' applies. Each fragment names its table because the same list is spliced into queries
        ' over different detail tables.
        If (Val(l_NoOfGodn) > 0) Then
            s_DWN = " And prodstockopening.godownname in (" & G_DWN2 & ")"
            p_DWN = " and purchasedetail.godownname In (" & G_DWN2 & ") "
            c_DWN = " And creditdetail.godownname In (" & G_DWN2 & ") "
            tp_DWN = " and transferindetail.godownname in (" & G_DWN2 & ") "
            m_DWN = " and holddetail.godownname in (" & G_DWN2 & ") "
            H_DWN = " and surplusdetail.godownname in (" & G_DWN2 & ") "
            sp_DWN = " and saledetail.godownname in (" & G_DWN2 & ") "
            prr_DWN = " and sampledetail.godownname in (" & G_DWN2 & ") "
            st_DWN = " and transferoutdetail.godownname in (" & G_DWN2 & ") "
            prc_DWN = " and debitdetail.godownname in (" & G_DWN2 & ") "
            prc1_DWN = " and purreturndetail.godownname in (" & G_DWN2 & ") "
            pk1_DWN = " and tinreturndetail.godownname in (" & G_DWN2 & ") "
            sk_DWN = " and breakagedetail.godownname in (" & G_DWN2 & ") "
            bk_DWN = " and shortagedetail.godownname in (" & G_DWN2 & ") "
            ss_DWN = " and replaceindetail.godownname in (" & G_DWN2 & ") "
            sr_DWN = " and replaceoutdetail.godownname in (" & G_DWN2 & ") "
            st_DWN2 = " and releasedetail.godownname in (" & G_DWN2 & ") "
            st_DWN3 = " and packdetail.godownname in (" & G_DWN2 & ") "
            chal_DWN = " and challandetail.godownname in (" & G_DWN2 & ") "
            sr1_DWN = " and salesreturndetaiL.godownname in (" & G_DWN2 & ") "
            t1_DWN = " and toutreturndetail.godownname in (" & G_DWN2 & ") "
            pk_DWN = " and packreturndetail.godownname in (" & G_DWN2 & ") "
            tot_DWN = " and processingoutdetail.godownname in (" & G_DWN2 & ") "
            spk_DWN = " and processingINdetail.godownname in (" & G_DWN2 & ") "
            ' Stock transfers carry two godown columns. ToGno filters the incoming side and
            ' FromGno the outgoing side, so a transfer into a selected godown counts as stock in
            ' and one out of a selected godown counts as stock out. A transfer between two
            ' selected godowns appears on both sides and nets to zero.
            stk_DWN = " and stocktransfer.ToGno in (" & G_DWN2 & ") "
            stk1_DWN = " and stocktransfer.FromGno in (" & G_DWN2 & ") "

        Else
            s_DWN = ""
            p_DWN = ""
            c_DWN = ""
            tp_DWN = ""
            m_DWN = ""
            H_DWN = ""
            sp_DWN = ""
            prr_DWN = ""
            st_DWN = ""
            prc_DWN = ""
            prc1_DWN = ""
            pk1_DWN = ""
            sk_DWN = ""
            bk_DWN = ""
            ss_DWN = ""
            sr_DWN = ""
            st_DWN2 = ""
            st_DWN3 = ""
            chal_DWN = ""
            sr1_DWN = ""
            t1_DWN = ""
            pk_DWN = ""
            tot_DWN = ""
            spk_DWN = ""
            stk_DWN = ""
            stk1_DWN = ""

        End If

        '========================End For selected Godowns=========================================================================

        Dim strcount5(100) As Object

        ' The first block of queries sums the minor movements over the caller's p_Dt1 to p_Dt2
        ' period for all products in P_TPROD1. Every branch returns the same six columns in the
        ' same order (OQTY, OAMT, INQTY, INAMT, OUTQTY, OUTAMT) with zeros in the unused slots,
        ' because UNION ALL pairs columns by position. Detail rows are tied to STOCK by product
        ' and by the WHERE test on matching batchno.
        strQuery = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((transferindetail left join transferin on transferindetail.sno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFERINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TRANSFERINDETAIL.PNO1 IN(" & P_TPROD1 & ") " & tp_DWN & _
                   " and sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and STOCK.batchno=TRANSFERINDETAIL.batchno  "
        ' Credit note lines count as incoming stock. As with the other return and note tables
        ' here, only lines with status 'F' are included.
        strQueryCRNOTE = "select 0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CREDITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where CREDITDETAIL.PNO1 IN(" & P_TPROD1 & ") " & c_DWN & _
                         " and creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and CREDITDETAIL.status='F' and STOCK.batchno=CREDITDETAIL.batchno  "
        strQuerySur = "select 0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT from ((surplusdetail left join surplus on surplusdetail.invno=surplus.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SURPLUSDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SURPLUSDETAIL.PNO1 IN(" & P_TPROD1 & ") " & H_DWN & _
                      " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=SURPLUSDETAIL.batchno  "
        ' Transfer-out lines are an outflow, so their quantity, free quantity and replacement
        ' quantity go into OUTQTY while INQTY stays zero.
        strQueryTOutRETN = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TransferoutDETAIL.PNO1 IN(" & P_TPROD1 & ") " & st_DWN & _
                           " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and STOCK.batchno=TRANSFEROUTDETAIL.batchno  "
        strQueryCSNOTE = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT from ((sampledetail left join sample on sample.invno=sampledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SAMPLEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SAMPLEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & prr_DWN & _
                         " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=SAMPLEDETAIL.batchno  "
        strqueryprc = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=DEBITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where DEBITDETAIL.PNO1 IN(" & P_TPROD1 & ") " & prc_DWN & _
                      " and creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and DEBITDETAIL.status='F' and STOCK.batchno=DEBITDETAIL.batchno  "
        strQueryBrke = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT from ((shortagedetail left join shortage on shortage.invno=shortagedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SHORTAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where  SHORTAGEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & bk_DWN & _
                       " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=SHORTAGEDETAIL.batchno  "
        ' This branch reads breakagedetail and counts it as outgoing. strQueryBrke just above is
        ' the one that reads shortagedetail.
        strQueryOpStock = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT from ((breakagedetail left join breakage on breakagedetail.invno=breakage.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=BREAKAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & sk_DWN & _
                          " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=breakagedetail.batchno  "
        strQueryHoldall = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT from ((holddetail left join hold on hold.invno=holddetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=HOLDDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where holddetail.PNO1 IN(" & P_TPROD1 & ") " & m_DWN & _
                          " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=holddetail.batchno  "
        strQuerysal = "select 0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT from ((salesreturndetail left join sale on sale.invno=salesreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALESRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SALESRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") " & sr1_DWN & _
                      " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and SALESRETURNDETAIL.status='F' and STOCK.batchno=SALESRETURNDETAIL.batchno  "
        strQueryTOtin = "select 0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TOUTRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TOUTRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") " & t1_DWN & _
                        " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TOUTRETURNDETAIL.status='F' and STOCK.batchno=TOUTRETURNDETAIL.batchno    "
        strQueryRelease = "select 0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((releasedetail left join release on release.invno=releasedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=RELEASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where RELEASEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & st_DWN2 & _
                          " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=RELEASEDETAIL.batchno  "
        strQueryRepat = "select 0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where REPLACEINDETAIL.PNO1 IN(" & P_TPROD1 & ") " & ss_DWN & _
                        " and creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and REPLACEINDETAIL.status='F' and STOCK.batchno=REPLACEINDETAIL.batchno  "
        strQueryRepaOut = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT from ((replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & sr_DWN & _
                          " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=replaceoutdetail.batchno  "
        ' Returns against transfers in count as outgoing and are dated by the parent
        ' transferin.sdate, not by a date on the return line.
        str1 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT from ((TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TINRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TinReturnDetail.PNO1 IN(" & P_TPROD1 & ") " & pk1_DWN & _
               " and transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TinReturnDetail.status='F' and STOCK.batchno=TinReturnDetail.batchno     "
        ' Purchase returns count as outgoing and are dated by the parent purchase.sdate, with only
        ' status 'F' lines included.
        Str4 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT  from ((PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PurReturnDetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PurReturnDetail.PNO1 IN(" & P_TPROD1 & ") " & prc1_DWN & _
               " and purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and PurReturnDetail.status='F' and STOCK.batchno=PurReturnDetail.batchno   "
        ' Pack returns count as incoming only when the pack row has convert = false and the line
        ' status is 'F'. The date tested is the parent PACK.INVDATE.
        Str5 = "select 0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=packreturndetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & pk_DWN & _
               " and pACK.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and packreturndetail.status='F' and convert=false and STOCK.batchno=packreturndetail.batchno  "
        ' Processing output (outpno1) is stock produced, so it counts as incoming. Str7 below
        ' counts processing input (inpno1) as consumed, outgoing stock. Both are dated by
        ' PROCESSING.dateofprocessing.
        Str6 = "select 0 AS OQTY,0 AS OAMT, sum(processingoutdetail.outpno1qty) as INQTY, sum(processingoutdetail.outpno1qty*processingOUTdetail.rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGOUTDETAIL.outpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGOUTDETAIL.outpno1 IN(" & P_TPROD1 & ") " & tot_DWN & _
               " and PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and STOCK.batchno=PROCESSINGOUTDETAIL.batchno   "
        Str7 = "select 0 AS OQTY,0 AS OAMT, 0 as INQTY, 0 as INAMT,sum(processingINdetail.INpno1qty) AS OUTQTY,sum(processingINdetail.INpno1qty*processingINdetail.rate) AS OUTAMT from ((processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGINDETAIL.INpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGINDETAIL.inpno1 IN(" & P_TPROD1 & ") " & spk_DWN & _
               " and PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and STOCK.batchno=PROCESSINGINDETAIL.batchno   "
        ' The transfer queries use columns suffixed with 2. strQueryTRANSIN wraps them, sums them
        ' and renames them to the six standard names, so the pair joins the big UNION ALL as a
        ' single row.
        Str8 = " SELECT 0 AS OQTY2,0 AS OAMT2, Sum(StockTransfer.quantity) as INQTY2, 0 as INAMT2,0 AS OUTQTY2,0 AS OUTAMT2 FROM StockTransfer  LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stk_DWN & _
               " and StockTransfer.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
        Str9 = " SELECT 0 AS OQTY2,0 AS OAMT2,0 AS INQTY2,0 AS INAMT2,Sum(StockTransfer.quantity) as OUTQTY2,0 as OUTAMT2 FROM StockTransfer LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stk1_DWN & _
               " and StockTransfer.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
        strQueryTRANSIN = "SELECT sum(OQTY2) as OQTY,sum(OAMT2) as OAMT,sum(INQTY2) as INQTY,sum(INAMT2) as INAMT,sum(OUTQTY2) as OUTQTY,sum(OUTAMT2) as OUTAMT from(" & Str8 & " union all " & Str9 & ")"
        ' strquery4 is the union of all twenty movement branches. Purchases, challans, sales and
        ' packs are not part of it, because they get their own IN QTY and OUT QTY columns later.
        strquery4 = strQuery & " UNION ALL " & strQueryCRNOTE & " UNION ALL " & strQuerySur & " UNION ALL " & strQueryTOutRETN & " UNION ALL " & strQueryCSNOTE & " UNION ALL " & strqueryprc & " UNION ALL " & strQueryBrke & " UNION ALL " & strQueryOpStock & " UNION ALL " & strQueryHoldall & " UNION ALL " & strQuerysal & " UNION ALL " & strQueryTOtin & " UNION ALL " & strQueryRelease & " UNION ALL " & strQueryRepat & " UNION ALL " & _
            strQueryRepaOut & " UNION ALL " & str1 & " UNION ALL " & Str4 & " UNION ALL " & Str5 & " UNION ALL " & Str6 & " UNION ALL " & _
            Str7 & " UNION ALL " & strQueryTRANSIN

        rsopqty = Nothing
        rsopqty = New ADODB.Recordset
        ' Summing the union gives one row with the total other-in and other-out quantity for all
        ' listed products over the period. These two totals are used only to decide whether the
        ' OTHER IN and OTHER OUT columns exist.
        Str11 = "Select sum(INQTY) as INQTY2,sum(OUTQTY) as OUTQTY2 from(" & strquery4 & ")"
        rsopqty.Open(Str11, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        flag = False
        flag1 = False
        ' rsopqty is read only if it opened. An empty result is closed at once, and the line after
        ' the block closes it in every other open case.
        If rsopqty.State = 1 Then

            If rsopqty.RecordCount > 0 Then

                ' A column is added only when its total is positive and not null. Example: INQTY2
                ' = 0 and OUTQTY2 = 12 leave flag1 False and set flag True, so the grid gets OTHER
                ' OUT but not OTHER IN.
                If Val(rsopqty("INQTY2").Value) > 0 Then
                    If Not (IsDBNull(rsopqty("INQTY2").Value)) Then
                        flag1 = True

                    End If
                End If

                If Val(rsopqty("OUTQTY2").Value) > 0 Then
                    If Not (IsDBNull(rsopqty("OUTQTY2").Value)) Then
                        flag = True
                    End If
                End If
            Else
                rsopqty.Close()
            End If
        End If

        If rsopqty.State = 1 Then rsopqty.Close()

        ' Headers are assigned in display order, and the two optional columns are slotted in only
        ' when their flag is set. intCtr therefore ends as the column count: six without either
        ' optional column, eight with both.
        intCtr = 1
        strcount5(intCtr) = "DATE"
        intCtr = intCtr + 1
        strcount5(intCtr) = "OP STOCK"
        intCtr = intCtr + 1
        strcount5(intCtr) = "IN QTY"

        If flag1 = True Then
            intCtr = intCtr + 1
            strcount5(intCtr) = "OTHER IN "
        End If

        intCtr = intCtr + 1
        strcount5(intCtr) = "TOTAL STOCK"

        intCtr = intCtr + 1
        strcount5(intCtr) = "OUT QTY"

        If flag = True Then
            intCtr = intCtr + 1
            strcount5(intCtr) = "OTHER OUT"
        End If

        intCtr = intCtr + 1
        strcount5(intCtr) = "CLOSING STOCK"

        ' Row 0 is the header, row 1 stays blank, and row 2 receives the first product's name (j
        ' starts at 2 below). Further rows are appended as the loops run.
        myform.MSHFlexGrid1.rows = 3
        myform.MSHFlexGrid1.set_Cols(intCtr)

        ' strcount5 is 1-based while grid columns are 0-based, hence l_ctr - 1.
        For l_ctr = 1 To intCtr
            myform.MSHFlexGrid1.set_TextMatrix(0, l_ctr - 1, strcount5(l_ctr).ToString)
        Next
        ' Widths and alignments follow the same optional-column pattern as the headers. ColNo
        ' steps past OTHER IN and OTHER OUT only when flag1 and flag are set, so each column's
        ' settings match its header. Column 0, which holds dates and product names, is 2800 wide
        ' with alignment 1 (left, centred vertically). The numeric columns are 1500 wide with
        ' alignment 7 (right, centred vertically).
        ColNo = 0
        myform.MSHFlexGrid1.set_Colwidth(ColNo, 2800)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 1)

        ColNo = ColNo + 1
        myform.MSHFlexGrid1.set_Colwidth(ColNo, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)

        ColNo = ColNo + 1
        myform.MSHFlexGrid1.set_Colwidth(ColNo, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)

        ColNo = ColNo + 1
        If flag1 = True Then
            myform.MSHFlexGrid1.set_Colwidth(ColNo, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)
            ColNo = ColNo + 1
        End If

        myform.MSHFlexGrid1.set_Colwidth(ColNo, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)

        ColNo = ColNo + 1
        myform.MSHFlexGrid1.set_Colwidth(ColNo, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)

        ColNo = ColNo + 1
        If flag = True Then
            myform.MSHFlexGrid1.set_Colwidth(ColNo, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)
            ColNo = ColNo + 1
        End If

        myform.MSHFlexGrid1.set_Colwidth(ColNo, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)

        ' One fixed row keeps the header in place while the data rows scroll beneath it.
        myform.MSHFlexGrid1.FixedRows = 1

        With myform
            ' The form is shown before the slow queries run, so it is on screen while the report
            ' is built.
            .Show()

            m_count = 1000

            l_rowcount = l_rowcount + 1
            ' l_proccount starts at zero in this method, so i is 1 and pmsSetProcess is called on
            ' every run. Its return value, uptext1, is later passed to pmsProcessStatus and
            ' pmsCloseProcess.
            l_proccount = l_proccount + 1

            i = l_proccount

            ' The text passed along with the wait message reads like "Stock Register From -
            ' 01/04/24 To 30/04/24", using dd/MM/yy for both bounds.
            strdate = "Stock Register From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(i) = 1 Then
                uptext1 = pmsSetProcess("Please Wait !!! Preparing Report.....", strdate)
            End If
            l_Reportname = "Gathering Information....."

            ' Label3's font is replaced by a bold font of the same family and size.
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)

            myform.Text = "STOCK REGISTER"
            myform.Label3.Text = "STOCK REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            l_ctr = 1

            gitem = "purchaserate"

            strBatchNo = P_TPROD1

            ' The three lists are split at commas and indexed together by prodno. They must
            ' therefore hold the same number of entries in the same order: a product's label is
            ' str_trno1(prodno) and its divisor colwi(prodno).
            str_stno1 = Split(P_TPROD1, ",")

            str_trno1 = Split(P_TPROD2, ",")

            colwi = Split(P_TPROD3, ",")

            j = 2

            ' If pmsProcessStatus returns True here, the method jumps to exitsub and skips the
            ' queries, the grid fill and all the closing code below.
            If pmsProcessStatus(uptext1, "") Then
                GoTo exitsub
            End If

            ' p_Dt1 is reused as the opening-stock cutoff: cdt1 in MM/dd/yy form. Every branch
            ' below tests date < cutoff, so movements dated on the start date fall into the first
            ' day's row, not into the opening balance.
            p_Dt1 = Format(cdt1, "MM/dd/yy")

            '===========================================================================================================
            strget = "select PNO1,sum(quantity+quantityfree) as temp from prodstockopening WHERE prodstockopening.PNO1 IN(" & P_TPROD1 & ") " & s_DWN & "  GROUP BY PNO1"
            ' Opening stock is a signed sum per product: the prodstockopening quantity plus every
            ' receipt dated before cdt1, minus every issue (the branches multiplied by -1).
            ' Example: opening 100, earlier purchases 40, earlier sales 25 and an earlier breakage
            ' of 5 give 100 + 40 - 25 - 5 = 110. Each branch groups by PNO1 so the outer query can
            ' add them per product.
            strget = strget & " union all " & _
                     "select  PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on purchasedetail.sno = purchase.sno WHERE purchasedetail.PNO1 IN(" & P_TPROD1 & ") " & p_DWN & _
                     " AND  purchase.sdate < # " & p_Dt1 & "#  GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+quantityfree) as temp from creditdetail inner join credit on creditdetail.creditno = credit.creditno WHERE creditdetail.PNO1 IN(" & P_TPROD1 & ") " & c_DWN & _
                     " AND  credit.creditdate < # " & p_Dt1 & "#  and status='F' GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on transferindetail.sno = transferin.sno WHERE transferindetail.PNO1 IN(" & P_TPROD1 & ") " & tp_DWN & _
                     " AND  (sdate < # " & p_Dt1 & "#  ) GROUP BY PNO1"

            ' Hold lines reduce stock, hence the factor of -1. The surplus lines in the next
            ' branch add to it.
            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+freequantity)*(-1) as temp from holddetail inner join hold on holddetail.invno = hold.invno WHERE PNO1 IN(" & P_TPROD1 & ") " & m_DWN & _
                     " AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+freequantity) as temp from surplusdetail inner join surplus on surplusdetail.invno = surplus.invno WHERE surplusdetail.PNO1 IN(" & P_TPROD1 & ") " & H_DWN & _
                     " AND invdate < # " & p_Dt1 & "#  GROUP BY PNO1"

            ' Sales before the cutoff are part of the opening balance. In-period sales are read
            ' separately into rsproddet.
            strget = strget & " Union all " & _
                     "select PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from saledetail inner join sale on saledetail.invno = sale.invno WHERE saledetail.PNO1 IN(" & P_TPROD1 & ") " & sp_DWN & _
                     " AND sale.invdate < # " & p_Dt1 & "#   GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from sampledetail inner join sample on sampledetail.invno = sample.invno WHERE sampledetail.PNO1 IN(" & P_TPROD1 & ") " & prr_DWN & _
                     " AND (invdate < # " & p_Dt1 & "#  )GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno WHERE transferoutdetail.PNO1 IN(" & P_TPROD1 & ") " & st_DWN & _
                     " AND invdate < # " & p_Dt1 & "#    GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+quantityfree)*(-1) as temp from debitdetail inner join debit on debitdetail.creditno = debit.creditno WHERE debitdetail.PNO1 IN(" & P_TPROD1 & ") " & prc_DWN & _
                     " AND creditdate < # " & p_Dt1 & "#  and status='F' GROUP BY PNO1"

            ' Purchase returns are limited through a subquery on the parent purchase's sdate. The
            ' product and godown tests sit inside that subquery but refer to the outer
            ' purreturndetail row.
            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail where (creditno in (select purchase.sno from purchase WHERE purreturndetail.PNO1 IN(" & P_TPROD1 & ") " & prc1_DWN & _
                     " AND sdate < # " & p_Dt1 & "#  )) and status='F' GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin WHERE tinreturndetail.PNO1 IN(" & P_TPROD1 & ") " & pk1_DWN & _
                     " AND sdate < # " & p_Dt1 & "#  )) and status='F' GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+freequantity)*(-1) as temp from breakagedetail inner join breakage on breakagedetail.invno = breakage.invno WHERE breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & sk_DWN & _
                     " AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+freequantity)*(-1) as temp from shortagedetail inner join shortage on shortagedetail.invno = shortage.invno  WHERE shortagedetail.PNO1 IN(" & P_TPROD1 & ") " & bk_DWN & _
                     " AND (invdate < # " & p_Dt1 & "#  ) GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select PNO1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno WHERE replaceindetail.PNO1 IN(" & P_TPROD1 & ") " & ss_DWN & _
                     " AND creditdate < # " & p_Dt1 & "#   and status='F' GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+freequantity)*(-1) as temp from replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno WHERE  replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & sr_DWN & _
                     " AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno WHERE releasedetail.PNO1 IN(" & P_TPROD1 & ") " & st_DWN2 & _
                     " AND invdate < # " & p_Dt1 & "#  GROUP BY PNO1"

            ' Pack lines are issued stock less any converted quantity, so quantity + free +
            ' replacement - convqty is negated. Example: 10 packed with 2 converted reduces stock
            ' by 8.
            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from packdetail inner join pack on packdetail.invno = pack.invno WHERE packdetail.PNO1 IN(" & P_TPROD1 & ") " & st_DWN3 & _
                     " AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"

            ' Challan lines add received stock less converted quantity. Example: qtybilled 20,
            ' qtyfree 2 and convqty 5 add 17.
            strget = strget & " Union all " & _
                     "select PNO1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno WHERE challandetail.PNO1 IN(" & P_TPROD1 & ") " & chal_DWN & _
                     " AND sdate < # " & p_Dt1 & "#   GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+quantityfree) as temp from salesreturndetail where creditno in (select sale.invno from sale WHERE salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") " & sr1_DWN & _
                     " AND invdate < # " & p_Dt1 & "#  ) and status='F' GROUP BY PNO1"

            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+quantityfree) as temp from toutreturndetail where creditno in (select transferout.invno from transferout WHERE toutreturndetail.PNO1 IN(" & P_TPROD1 & ") " & t1_DWN & _
                     " AND invdate < # " & p_Dt1 & "#  ) and status='F' GROUP BY PNO1"

            ' Pack returns raise the opening balance only when the parent pack is dated before the
            ' cutoff and has convert = false, and the line has status 'F'.
            strget = strget & " Union all " & _
                     "select  PNO1,sum(quantity+quantityfree) as temp from packreturndetail where creditno in (select pack.invno from pack WHERE  (invdate < # " & p_Dt1 & "# ) and convert=false)  and packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & pk_DWN & _
                     " AND status='F' GROUP BY PNO1"

            ' Processing output adds to stock and processing input removes it. Both alias their
            ' product column to pno1 so they group with the other branches.
            strget = strget & " Union all " & _
                     "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname) WHERE processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") " & tot_DWN & _
                     " AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY outPNO1"

            strget = strget & " Union all " & _
                     "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname) WHERE processingINdetail.INPNO1 IN(" & P_TPROD1 & ") " & spk_DWN & _
                     " AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY inPNO1"

            ' Transfers are netted in their own sub-union. Str12 adds quantities arriving in the
            ' selected godowns and Str13 subtracts those leaving them. With no godown filter both
            ' sides see every transfer, so each one contributes +q and -q and nets to zero.
            Str12 = " SELECT StockTransfer.pno1, Sum(StockTransfer.quantity) AS temp2 FROM StockTransfer  LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stk_DWN & _
                    " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "

            Str13 = " SELECT StockTransfer.pno1,Sum(StockTransfer.quantity)*(-1) AS temp2 FROM StockTransfer LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stk1_DWN & _
                    " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "

            newstr_temp = "SELECT pno1,sum(temp2) AS temp from(" & Str12 & " union all " & Str13 & ") group by pno1"

            ' cn1 joins the movement branches and the transfer net, and strQuery6 sums temp per
            ' product. The result is one op_qty row for each product with any history before cdt1.
            ' A product without such history has no row, so its opening balance stays 0.
            cn1 = strget + " Union all " + newstr_temp

            strQuery6 = "select PNO1,sum(temp) as op_qty from (" & cn1 & ") GROUP BY PNO1 "

            rsstk = Nothing
            rsstk = New ADODB.Recordset
            ' rsstk stays open through the whole product loop and is narrowed to one product at a
            ' time with Filter.
            rsstk.Open(strQuery6, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            '===========================================================================================================

            strQuery = "select TRANSFERINDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT,sdate as invdate from ((transferindetail left join transferin on transferindetail.sno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFERINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TRANSFERINDETAIL.PNO1 IN(" & P_TPROD1 & ") " & tp_DWN & _
                       "   and STOCK.batchno=TRANSFERINDETAIL.batchno group by TRANSFERINDETAIL.PNO1,sdate "

            ' The second set rebuilds the same twenty branches without any date bound, grouped by
            ' product and date. Each row is then one product's total from one source table on one
            ' day. Each branch aliases its date column to invdate, so a single Filter on pno1 and
            ' invdate works across the whole union.
            strQueryCRNOTE = "select CREDITDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,creditdate as invdate from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CREDITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where CREDITDETAIL.PNO1 IN(" & P_TPROD1 & ") " & c_DWN & _
                             "  and CREDITDETAIL.status='F' and STOCK.batchno=CREDITDETAIL.batchno group by CREDITDETAIL.PNO1,creditdate "
            strQuerySur = "select SURPLUSDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,invdate from ((surplusdetail left join surplus on surplusdetail.invno=surplus.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SURPLUSDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SURPLUSDETAIL.PNO1 IN(" & P_TPROD1 & ") " & H_DWN & _
                          " and STOCK.batchno=SURPLUSDETAIL.batchno group by SURPLUSDETAIL.PNO1,invdate "

            ' Outgoing branches keep INQTY at zero and put their totals in OUTQTY, as in the
            ' summary queries above.
            strQueryTOutRETN = "select transferoutdetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT,invdate from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TransferoutDETAIL.PNO1 IN(" & P_TPROD1 & ") " & st_DWN & _
                               " and STOCK.batchno=TRANSFEROUTDETAIL.batchno group by TransferoutDETAIL.PNO1,invdate "
            strQueryCSNOTE = "select sampledetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT,invdate from ((sampledetail left join sample on sample.invno=sampledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SAMPLEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SAMPLEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & prr_DWN & _
                             " and STOCK.batchno=SAMPLEDETAIL.batchno group by SAMPLEDETAIL.PNO1,invdate "
            strqueryprc = "select debitdetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT,creditdate as invdate from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=DEBITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where DEBITDETAIL.PNO1 IN(" & P_TPROD1 & ") " & prc_DWN & _
                          "  and DEBITDETAIL.status='F' and STOCK.batchno=DEBITDETAIL.batchno group by DEBITDETAIL.PNO1,creditdate "

            strQueryBrke = "select shortagedetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT,invdate from ((shortagedetail left join shortage on shortage.invno=shortagedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SHORTAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where  SHORTAGEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & bk_DWN & _
                           "  and STOCK.batchno=SHORTAGEDETAIL.batchno group by SHORTAGEDETAIL.PNO1,invdate "

            strQueryOpStock = "select breakagedetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT,invdate from ((breakagedetail left join breakage on breakagedetail.invno=breakage.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=BREAKAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & sk_DWN & _
                              " and STOCK.batchno=breakagedetail.batchno group by breakagedetail.PNO1,invdate "

            strQueryHoldall = "select holddetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT,invdate from ((holddetail left join hold on hold.invno=holddetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=HOLDDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where holddetail.PNO1 IN(" & P_TPROD1 & ") " & m_DWN & _
                              " and STOCK.batchno=holddetail.batchno group by holddetail.PNO1,invdate "
            strQuerysal = "select SALESRETURNDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,invdate from ((salesreturndetail left join sale on sale.invno=salesreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALESRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SALESRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") " & sr1_DWN & _
                          " and SALESRETURNDETAIL.status='F' and STOCK.batchno=SALESRETURNDETAIL.batchno group by SALESRETURNDETAIL.PNO1,invdate "

            strQueryTOtin = "select TOUTRETURNDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TOUTRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TOUTRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") " & t1_DWN & _
                            " and TOUTRETURNDETAIL.status='F' and STOCK.batchno=TOUTRETURNDETAIL.batchno   group by TOUTRETURNDETAIL.PNO1,invdate "

            strQueryRelease = "select releasedetail.PNO1,0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((releasedetail left join release on release.invno=releasedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=RELEASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where RELEASEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & st_DWN2 & _
                              " and STOCK.batchno=RELEASEDETAIL.batchno group by RELEASEDETAIL.PNO1,invdate "
            strQueryRepat = "select replaceindetail.PNO1,0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,creditdate as invdate from ((replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where REPLACEINDETAIL.PNO1 IN(" & P_TPROD1 & ") " & ss_DWN & _
                            " and REPLACEINDETAIL.status='F' and STOCK.batchno=REPLACEINDETAIL.batchno group by REPLACEINDETAIL.PNO1,creditdate "
            strQueryRepaOut = "select replaceoutdetail.PNO1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT,invdate from ((replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & sr_DWN & _
                              " and STOCK.batchno=replaceoutdetail.batchno group by replaceoutdetail.PNO1,invdate "

            str1 = "select TinReturnDetail.PNO1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,sdate as invdate from ((TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TINRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TinReturnDetail.PNO1 IN(" & P_TPROD1 & ") " & pk1_DWN & _
                   " and TinReturnDetail.status='F' and STOCK.batchno=TinReturnDetail.batchno   group by TinReturnDetail.PNO1,sdate  "
            Str4 = "select PurReturnDetail.PNO1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,sdate as invdate  from ((PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PurReturnDetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PurReturnDetail.PNO1 IN(" & P_TPROD1 & ") " & prc1_DWN & _
                   " and PurReturnDetail.status='F' and STOCK.batchno=PurReturnDetail.batchno group by PurReturnDetail.PNO1,sdate  "
            Str5 = "select packreturndetail.PNO1,0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=packreturndetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & pk_DWN & _
                   " and packreturndetail.status='F' and convert=false and STOCK.batchno=packreturndetail.batchno group by packreturndetail.PNO1,invdate "
            ' Processing output and input are dated by dateofprocessing, aliased to invdate, and
            ' keep the same in/out roles as in the summary.
            Str6 = "select processingoutdetail.outpno1 as pno1,0 AS OQTY,0 AS OAMT, sum(processingoutdetail.outpno1qty) as INQTY, sum(processingoutdetail.outpno1qty*processingOUTdetail.rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,dateofprocessing as invdate from ((processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGOUTDETAIL.outpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGOUTDETAIL.outpno1 IN(" & P_TPROD1 & ") " & tot_DWN & _
                   "  and STOCK.batchno=PROCESSINGOUTDETAIL.batchno group by PROCESSINGOUTDETAIL.outpno1,dateofprocessing  "
            Str7 = "select processingINdetail.INpno1 as pno1,0 AS OQTY,0 AS OAMT, 0 as INQTY, 0 as INAMT,sum(processingINdetail.INpno1qty) AS OUTQTY,sum(processingINdetail.INpno1qty*processingINdetail.rate) AS OUTAMT,dateofprocessing as invdate from ((processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGINDETAIL.INpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGINDETAIL.inpno1 IN(" & P_TPROD1 & ") " & spk_DWN & _
                   "  and STOCK.batchno=PROCESSINGINDETAIL.batchno group by PROCESSINGINDETAIL.inpno1,dateofprocessing  "
            ' Transfer rows are dated by StockTransfer.sdate. strQueryTRANSIN merges the in and
            ' out sides per product and day.
            Str8 = " SELECT StockTransfer.pno1,0 AS OQTY2,0 AS OAMT2, Sum(StockTransfer.quantity) as INQTY2, 0 as INAMT2,0 AS OUTQTY2,0 AS OUTAMT2,StockTransfer.sdate as invdate FROM StockTransfer  LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stk_DWN & _
                   " group by StockTransfer.pno1,StockTransfer.sdate "
            Str9 = " SELECT StockTransfer.pno1,0 AS OQTY2,0 AS OAMT2,0 AS INQTY2,0 AS INAMT2,Sum(StockTransfer.quantity) as OUTQTY2,0 as OUTAMT2,StockTransfer.sdate as invdate FROM StockTransfer LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stk1_DWN & _
                   " group by StockTransfer.pno1,StockTransfer.sdate "
            strQueryTRANSIN = "SELECT pno1,sum(OQTY2) as OQTY,sum(OAMT2) as OAMT,sum(INQTY2) as INQTY,sum(INAMT2) as INAMT,sum(OUTQTY2) as OUTQTY,sum(OUTAMT2) as OUTAMT,invdate from(" & Str8 & " union all " & Str9 & ")" & _
                              "  group by pno1,invdate"
            ' Str11 now holds the per-day union. Unlike the first summary it has no outer SUM, so
            ' one product and day can have several rows, one for each source table with movement.
            Str11 = strQuery & " UNION ALL " & strQueryCRNOTE & " UNION ALL " & strQuerySur & " UNION ALL " & strQueryTOutRETN & " UNION ALL " & strQueryCSNOTE & " UNION ALL " & strqueryprc & " UNION ALL " & strQueryBrke & " UNION ALL " & strQueryOpStock & " UNION ALL " & strQueryHoldall & " UNION ALL " & strQuerysal & " UNION ALL " & strQueryTOtin & " UNION ALL " & strQueryRelease & " UNION ALL " & strQueryRepat & " UNION ALL " & _
                 strQueryRepaOut & " UNION ALL " & str1 & " UNION ALL " & Str4 & " UNION ALL " & Str5 & " UNION ALL " & Str6 & " UNION ALL " & _
                 Str7 & " UNION ALL " & strQueryTRANSIN

            rsopqty = Nothing
            rsopqty = New ADODB.Recordset
            ' rsopqty is reopened on the per-day union and is filtered inside the day loop for
            ' other in and other out.
            rsopqty.Open(Str11, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Purchases and challans feed the IN QTY column. Purchase lines count billed, free and
            ' replacement quantity, and challan lines count billed plus free minus converted
            ' quantity. Both expose their date as sdate, which the day filter tests.
            strQuery2 = "select  purchasedetail.PNO1,0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum((qtybilled+qtyfree+qtyrepl)*Purchasedetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,purchase.sdate from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE purchasedetail.PNO1 IN(" & P_TPROD1 & ") " & p_DWN & _
                        " GROUP BY purchasedetail.PNO1,purchase.sdate"

            strQueryPurRETN = "select CHALLANDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree-convqty) as INQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,challan.sdate from ((challandetail inner join challan on challandetail.sno=challan.sno)inner JOIN PRODUCT ON CHALLANDETAIL.PNO1=PRODUCT.PNO1)  where CHALLANDETAIL.PNO1 IN(" & P_TPROD1 & ") " & chal_DWN & _
                              " group by CHALLANDETAIL.PNO1,challan.sdate "
            strquery4 = strQuery2 & " union all " & strQueryPurRETN
            rspurchase = Nothing
            rspurchase = New ADODB.Recordset
            rspurchase.Open(strquery4, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            strquery4 = ""
            ' Sales and packs feed the OUT QTY column. Only the quantity column is summed, without
            ' free quantity, and each row is dated by its parent invdate. The order by sorts the
            ' whole combined union on invdate.
            strquery4 = " Select saledetail.pno1,Product.saleableno,product.pname,sum(Saledetail.quantity) as outqty,sale.invdate   from (sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1 where saledetail.pno1 in(" & P_TPROD1 & ") " & sp_DWN & _
                        " group by saledetail.pno1,Product.saleableno,product.pname ,sale.invdate "

            strQuery2 = " Select packdetail.pno1,Product.saleableno,product.pname,sum(packdetail.quantity) as outqty,pack.invdate   from ( pack left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1 where packdetail.pno1 in(" & P_TPROD1 & ") " & st_DWN3 & _
                        " group by packdetail.pno1,Product.saleableno,product.pname ,pack.invdate "
            strquery4 = strquery4 & " union all " & strQuery2 & " order by invdate"

            rsproddet = Nothing
            rsproddet = New ADODB.Recordset
            rsproddet.Open(strquery4, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' From here on P_TPROD1 holds one product number at a time. Every query has already
            ' been built with the full list, so this reassignment must stay after them.
            For prodno = 0 To UBound(str_stno1)
                P_TPROD1 = str_stno1(prodno)

                L_OpStk = 0
                OSBQty = 0
                INQty = 0
                INAmt = 0
                OUTQty = 0
                OUTQty1 = 0
                TotStQty = 0

                'Opening Stock
                p_Dt1 = Format(cdt1, "MM/dd/yy")

                ' Filter narrows rsstk to this product. With no matching row RecordCount is 0, and
                ' the opening balance stays 0.
                rsstk.Filter = "pno1=" & P_TPROD1
                L_OpStk = 0
                If rsstk.State = 1 Then
                    If rsstk.RecordCount > 0 Then
                        L_OpStk = Val(rsstk.Fields!op_qty.Value)
                    End If
                End If
                tmpsdate = cdt1
                tmpedate = cdt2

                l_ctr = 0

                ' The product's label goes in column 0 of row j on a yellow background, with
                ' single quotes stripped from the name. j then moves to a newly appended row for
                ' the first date.
                .MSHFlexGrid1.row = j
                .MSHFlexGrid1.col = l_ctr
                .MSHFlexGrid1.cellBackcolor = System.Drawing.Color.Yellow

                .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Replace(str_trno1(prodno), "'", ""))
                j = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

                ' Each filter window is a single day. p_Dt1 is set to the current day at the top
                ' of the loop, and p_Dt2 is set to that same day, first here and then after each
                ' AddDays, so the >= and <= bounds match.
                p_Dt1 = Format(tmpsdate, "dd/MM/yy")
                p_Dt2 = Format(tmpsdate, "dd/MM/yy")

                ' Days run from cdt1 to cdt2 inclusive. If cdt1 is later than cdt2, no date rows
                ' are written for the product.
                Do While tmpsdate <= tmpedate
                    p_Dt1 = Format(tmpsdate, "dd/MM/yy")
                    INQty = 0
                    INAmt = 0
                    OUTQty = 0
                    OUTQty1 = 0
                    TotStQty = 0

                    ' Other-in and other-out for this product and day come from the record left
                    ' current after filtering rsopqty. The filter is cleared again before the
                    ' purchase lookup, so later days and products start from the full set.
                    rsopqty.Filter = "pno1=" & P_TPROD1 & " and invdate>=#" & p_Dt1 & "# and invdate<=#" & p_Dt2 & "#"

                    INQty = 0
                    OUTQty = 0
                    OUTQty1 = 0
                    INAmt = 0

                    If rsopqty.State = 1 Then
                        If rsopqty.RecordCount > 0 Then

                            ' The Val test runs before the IsDBNull test, so only a positive,
                            ' non-null total is copied. Zero, negative or null values leave the
                            ' quantity at 0.
                            If Val(rsopqty("INQTY").Value) > 0 Then
                                If Not (IsDBNull(rsopqty("INQTY").Value)) Then
                                    INQty = rsopqty("INQTY").Value
                                End If
                            End If
                            If Val(rsopqty("OUTQTY").Value) > 0 Then
                                If Not (IsDBNull(rsopqty("OUTQTY").Value)) Then
                                    OUTQty = rsopqty("OUTQTY").Value
                                End If
                            End If

                        Else
                            rsopqty.Filter = ADODB.FilterGroupEnum.adFilterNone
                        End If
                    End If
                    rsopqty.Filter = ADODB.FilterGroupEnum.adFilterNone

                    l_ctr = 0
                    L_str = ""

                    .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(tmpsdate, "dd/MM/yy"))
                    L_str = Format(tmpsdate, "dd/MM/yy")
                    ' P_Dt holds the same day string as p_Dt1 and serves as the lower bound of the
                    ' purchase and sale filters.
                    P_Dt = L_str

                    'Purchase In
                    If rspurchase.RecordCount > 1 Then
                        rspurchase.MoveFirst()
                    End If

                    ' Purchases and challans are matched on their sdate column, which both
                    ' branches of rspurchase expose under that name.
                    rspurchase.Filter = "pno1=" & P_TPROD1 & " and sdate>=#" & P_Dt & "# and sdate<=#" & p_Dt2 & "#"

                    If rspurchase.State = 1 Then
                        If rspurchase.RecordCount > 0 Then
                            If Not (IsDBNull(rspurchase("INQTY").Value)) Then
                                INAmt = rspurchase("INQTY").Value
                            End If
                        Else
                            rspurchase.Filter = ADODB.FilterGroupEnum.adFilterNone

                        End If
                    End If
                    rspurchase.Filter = ADODB.FilterGroupEnum.adFilterNone

                    'Sale and pack out
                    If rsproddet.RecordCount > 1 Then
                        rsproddet.MoveFirst()
                    End If

                    rsproddet.Filter = "pno1=" & P_TPROD1 & " and invdate>=#" & P_Dt & "# and invdate<=#" & p_Dt2 & "#"

                    If rsproddet.State = 1 Then
                        If rsproddet.RecordCount > 0 Then

                            If Not (IsDBNull(rsproddet("outqty").Value)) Then
                                OUTQty1 = rsproddet("outqty").Value
                            End If

                        Else
                            rsproddet.Filter = ADODB.FilterGroupEnum.adFilterNone

                        End If
                    End If
                    rsproddet.Filter = ADODB.FilterGroupEnum.adFilterNone

                    .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(tmpsdate, "dd/MM/yy"))

                    'op stock
                    l_ctr = l_ctr + 1
                    ' With chkval True each figure is divided by the product's colwi entry, and a
                    ' divisor of zero or less writes 0 instead. With chkval False the raw quantity
                    ' is shown. Example: opening stock 120 with divisor 12 shows 10.00. The format
                    ' ########0.00 gives two decimals and at least one integer digit.
                    If chkval = True Then
                        If Val(colwi(prodno)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format((Val(L_OpStk) / Val(colwi(prodno))), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(L_OpStk, "########0.00"))
                    End If

                    'in
                    l_ctr = l_ctr + 1
                    If chkval = True Then
                        If Val(colwi(prodno)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format((Val(INAmt) / Val(colwi(prodno))), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(INAmt, "########0.00"))
                    End If

                    'other in
                    If flag1 = True Then
                        l_ctr = l_ctr + 1
                        If chkval = True Then
                            If Val(colwi(prodno)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format((Val(INQty) / Val(colwi(prodno))), "########0.00"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(j, l_ctr, 0)
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(INQty, "########0.00"))
                        End If
                    End If

                    'total
                    l_ctr = l_ctr + 1
                    ' Total stock is the day's opening plus both kinds of receipt: L_OpStk + INQty
                    ' + INAmt. Example: opening 110, purchases 30 and other in 5 give 145. INQty
                    ' is added even when the OTHER IN column is absent.
                    If chkval = True Then
                        If Val(colwi(prodno)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(Val(L_OpStk + INQty + INAmt) / Val(colwi(prodno)), "########0.00"))
                            TotStQty = Val(L_OpStk + INQty + INAmt)
                        Else
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(L_OpStk + INQty + INAmt, "########0.00"))
                        TotStQty = Val(L_OpStk + INQty + INAmt)
                    End If

                    'out
                    l_ctr = l_ctr + 1
                    ' OUT QTY shows sales and packs. Other issues appear under OTHER OUT only when
                    ' flag is set, but the closing figure subtracts both either way.
                    If chkval = True Then
                        If Val(colwi(prodno)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format((Val(OUTQty1) / Val(colwi(prodno))), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(OUTQty1, "########0.00"))
                    End If

                    'other out
                    If flag = True Then
                        l_ctr = l_ctr + 1
                        If chkval = True Then
                            If Val(colwi(prodno)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format((Val(OUTQty) / Val(colwi(prodno))), "########0.00"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(j, l_ctr, 0)
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(OUTQty, "########0.00"))
                        End If
                    End If

                    'close
                    l_ctr = l_ctr + 1

                    ' Closing stock is the total less both outflows. Continuing the example: 145
                    ' less sales of 20 and other out of 3 leaves 122.
                    TotStQty = TotStQty - (OUTQty + OUTQty1)

                    If chkval = True Then
                        If Val(colwi(prodno)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format((TotStQty / Val(colwi(prodno))), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(j, l_ctr, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(j, l_ctr, Format(TotStQty, "########0.00"))
                    End If

                    ' The closing figure becomes the next day's opening, so the register runs as a
                    ' chain and each row depends on the one before it.
                    L_OpStk = TotStQty

                    ' With trans = 0 every day gets its own row.
                    If trans = 0 Then
                        j = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    End If
                    ' With trans = 1, j advances only when the day had a purchase, sale, other in
                    ' or other out. An idle day is written and then overwritten by the next day,
                    ' so a run of idle days collapses into the following day's row. The last day
                    ' of the range stays visible even when it is idle.
                    If trans = 1 Then
                        If INQty = 0 And OUTQty = 0 And INAmt = 0 And OUTQty1 = 0 Then
                        Else
                            j = .MSHFlexGrid1.rows
                            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                        End If
                    End If

                    ' AddDays returns a new date, so tmpsdate must be reassigned. p_Dt2 follows
                    ' it, so the next filter window covers that day alone.
                    tmpsdate = tmpsdate.AddDays(1)
                    p_Dt2 = Format(tmpsdate, "dd/MM/yy")
                Loop
                ' After the last day, j moves to a fresh row for the next product's label, with
                ' one blank row in between. When trans = 1 and the last day was idle, j still
                ' points at that day's written row, so two rows are appended instead of one to
                ' give the same spacing.
                If trans = 1 Then
                    If INQty = 0 And OUTQty = 0 And INAmt = 0 And OUTQty1 = 0 Then
                        j = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                        j = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    Else
                        j = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    End If
                Else
                    j = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                End If
                ' Clearing the rsstk filter restores the full opening-balance set for the next
                ' product.
                rsstk.Filter = ADODB.FilterGroupEnum.adFilterNone
            Next
            ' After the last product, the blank separator and the row prepared for a further label
            ' are removed.
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows - 2

            ' Cleanup closes each listed recordset whose State is 1 and then drops the reference.
            ' Testing State first avoids calling Close on a recordset that never opened.
            If Not IsNothing(rsop1) Then
                If rsop1.State = 1 Then rsop1.Close()
                rsop1 = Nothing
            End If
            If Not IsNothing(rschk4) Then
                If rschk4.State = 1 Then rschk4.Close()
                rschk4 = Nothing
            End If
            If Not IsNothing(rschk3) Then
                If rschk3.State = 1 Then rschk3.Close()
                rschk3 = Nothing
            End If
            If Not IsNothing(rschk2) Then
                If rschk2.State = 1 Then rschk2.Close()
                rschk2 = Nothing
            End If
            If Not IsNothing(rschk1) Then
                If rschk1.State = 1 Then rschk1.Close()
                rschk1 = Nothing
            End If
            If Not IsNothing(rschk) Then
                If rschk.State = 1 Then rschk.Close()
                rschk = Nothing
            End If
            If Not IsNothing(rspurchase) Then
                If rspurchase.State = 1 Then rspurchase.Close()
                rspurchase = Nothing
            End If
            If Not IsNothing(rsop) Then
                If rsop.State = 1 Then rsop.Close()
                rsop = Nothing
            End If
            If Not IsNothing(rsopqty) Then
                If rsopqty.State = 1 Then rsopqty.Close()
                rsopqty = Nothing
            End If
            If Not IsNothing(rsin) Then
                If rsin.State = 1 Then rsin.Close()
                rsin = Nothing
            End If
            If Not IsNothing(rsout) Then
                If rsout.State = 1 Then rsout.Close()
                rsout = Nothing
            End If
            If Not IsNothing(rsin2) Then
                If rsin2.State = 1 Then rsin2.Close()
                rsin2 = Nothing
            End If
            If Not IsNothing(rsout2) Then
                If rsout2.State = 1 Then rsout2.Close()
                rsout2 = Nothing
            End If
            If Not IsNothing(rsin3) Then
                If rsin3.State = 1 Then rsin3.Close()
                rsin3 = Nothing
            End If
            If Not IsNothing(rsbreak) Then
                If rsbreak.State = 1 Then rsbreak.Close()
                rsbreak = Nothing
            End If
            If Not IsNothing(rsdebit) Then
                If rsdebit.State = 1 Then rsdebit.Close()
                rsdebit = Nothing
            End If
            If Not IsNothing(rssurp) Then
                If rssurp.State = 1 Then rssurp.Close()
                rssurp = Nothing
            End If
            If Not IsNothing(rstout) Then
                If rstout.State = 1 Then rstout.Close()
                rstout = Nothing
            End If
            If Not IsNothing(rspur) Then
                If rspur.State = 1 Then rspur.Close()
                rspur = Nothing
            End If
            If Not IsNothing(rscredit) Then
                If rscredit.State = 1 Then rscredit.Close()
                rscredit = Nothing
            End If
            If Not IsNothing(rssample) Then
                If rssample.State = 1 Then rssample.Close()
                rssample = Nothing
            End If
            If Not IsNothing(rssale) Then
                If rssale.State = 1 Then rssale.Close()
                rssale = Nothing
            End If
            If Not IsNothing(rsholdin) Then
                If rsholdin.State = 1 Then rsholdin.Close()
                rsholdin = Nothing
            End If
        End With

        ' rsproddet is released outside the With block, and the grid then gets one extra row
        ' appended at the bottom.
        If Not IsNothing(rsproddet) Then
            If rsproddet.State = 1 Then rsproddet.Close()
            rsproddet = Nothing
        End If
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' pmsCloseProcess receives the uptext1 value returned by pmsSetProcess, pairing the call
        ' made at the start of the report.
        pmsCloseProcess(uptext1)
        ' The connection is closed after the recordsets above have been closed and released.
        cn.Close()
        ' Setting the remaining references to Nothing drops every recordset variable. GC.Collect
        ' then forces a garbage collection, so the released ADO objects can be reclaimed.
        rsproddet = Nothing
        rspurchase = Nothing
        rsstk = Nothing
        rschk = Nothing
        rschk1 = Nothing
        rschk2 = Nothing
        rschk3 = Nothing
        rschk4 = Nothing
        rsop = Nothing
        rsopqty = Nothing
        rsin = Nothing
        rsout = Nothing
        rsin2 = Nothing
        rsin3 = Nothing
        rsout2 = Nothing
        rssurp = Nothing
        rsholdin = Nothing
        rssale = Nothing
        rssample = Nothing
        rscredit = Nothing
        rspur = Nothing
        rstout = Nothing
        rsdebit = Nothing
        rsbreak = Nothing
        rsop1 = Nothing
        GC.Collect()
' exitsub is the target of the early exit taken when pmsProcessStatus returns True.
exitsub:
    End Sub

End Class
