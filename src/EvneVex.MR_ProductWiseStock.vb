' Builds a day-by-day running stock grid: one row per product, one column per calendar day from
' cdt1 to cdt2, each cell holding that product's balance at the end of that day, plus a yellow
' totals row. It first decides which products appear, either straight from Product (trans = 0) or
' as every product that has movement in the period. It then loads two aggregates over one
' connection: an opening balance per product (opening stock plus every movement dated before
' p_Dt1) and the net movement per product per date inside the period. Each document type is a
' separate query whose sign says whether it adds or removes stock, and the pieces are joined with
' UNION ALL and summed. The grid is filled product by product, carrying a running balance across
' the day columns and adding each cell into per-column totals.
Partial Public Class EvneVex
    ''' <summary>
    ''' Parameters arrive as ready-made SQL fragments. G_TPROD2, P_TPROD1 and G_DWN2 are pasted
    ''' inside IN (...) lists, so they must already be comma-separated and, where the column is
    ''' text, quoted. p_Dt1 and p_Dt2 are pasted between # marks as date literals. cdt1 and cdt2
    ''' give the first and last day columns, trans chooses how the product list is found, and chkval
    ''' switches the cells from units to cases.
    ''' </summary>
    Public Sub MR_ProductWiseStock(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal trans As Integer, ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, ByVal P_TPROD3 As String, ByVal chkval As Boolean, ByVal G_DWN1 As String, ByVal G_DWN2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With errors skipped, a failing statement leaves its variables unchanged and the method
        ' carries on. A query that fails to open leaves its recordset closed, later reads from it
        ' raise errors that are skipped too, and the grid ends up with blanks or zeros rather than
        ' an error message.
        On Error Resume Next
        Dim clsPms As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        ' This one connection serves every query in the method, and each early exit closes it, as
        ' does the end of the method.
        con.Open(constring)
        '''''''''''''''''''''''''''DECLARATION'''''''''''''''''''''''''''''''''''''
        Dim x As Object
        Dim cnt As Object
        Dim tmp As Object
        Dim tmp2 As Object
        Dim F1 As Object
        Dim F2 As Object
        Dim strhold As Object
        Dim strsurplus As Object
        Dim strsale As Object
        Dim strtransferout As Object
        Dim strdebit As Object
        Dim strpurreturn As Object
        Dim strtinreturn As Object
        Dim strbreakage As Object
        Dim strshortage As Object
        Dim strreplacein As Object
        Dim strreplaceout As Object
        Dim strrelease As Object
        Dim strpack As Object
        Dim strchallan As Object
        Dim strsalesreturn As Object
        Dim strtoutreturn As Object
        Dim strpackreturn As Object
        Dim strprocessout As Object
        Dim strprocessin As Object
        Dim strtogodown As Object
        Dim strfromgodown As Object
        Dim strsample As Object
        Dim Sqltxt As Object
        Dim strsqlstockin As Object
        Dim strsqlstockout As Object
        Dim strsqlcolumn As Object
        Dim kk As Object
        Dim SrtSQL2 As Object
        Dim row As Object
        Dim kol As Object
        Dim kolh As Object
        Dim LKOL As Object
        Dim ColLeft As Object
        Dim col As Object
        Dim rownxt As Object
        Dim curcol As Object
        Dim nooftm As Object
        Dim tail As Object
        Dim found As Object
        Dim amet As Object
        x = 0

        Dim da, J, I As Integer
        Dim LANGSTR, prowmsg As String
        Dim tool As Integer
        Dim irow As Integer
        Dim rowpos As Long
        Dim strsqlprocessIn As String
        Dim strsqlProcessOut As String
        Dim strsqlPackReturn As String
        Dim strsqlToutReturn As String
        Dim strsqlSalesReturn As String
        Dim strsqlChallan As String
        Dim strsqlpack As String
        Dim strsqlrelease As String
        Dim strSqlReplaceOutDet As String
        Dim strSqlReplaceInDet As String
        Dim strsqlshortage As String
        Dim strSqlBreakage As String
        Dim strsqlTinreturn As String
        Dim strSqlPurReturn As String
        Dim strSQLDEBIT As String
        Dim strsqltransferout As String
        Dim strsqlsample As String
        Dim strsqlsale As String
        Dim strsqlsurplus As String
        Dim strsqlhold As String
        Dim Strsqltrnferin As String
        Dim strsqlcredit As String
        Dim strsqlpurchase As String
        Dim SrtSQL As String
        Dim strsqlOpening As String
        Dim strsqlcolumn2 As String
        Dim tmppno As String
        Dim TMP_PNO As String
        Dim colname As String
        Dim ArY(), ArY1() As String
        Dim rsTemp As New ADODB.Recordset
        Dim rsTemp1 As New ADODB.Recordset
        Dim rsTemp2 As New ADODB.Recordset
        Dim rsTemp4 As New ADODB.Recordset
        Dim rsTemp3 As New ADODB.Recordset
        Dim rsTemp5 As New ADODB.Recordset
        Dim rsTemp6 As New ADODB.Recordset
        Dim rsTemp10 As New ADODB.Recordset
        Dim rsTemp8 As New ADODB.Recordset
        Dim rsTemp6A As New ADODB.Recordset
        Dim rsTemp7 As New ADODB.Recordset
        Dim rsTemp9 As New ADODB.Recordset
        Dim rsTemp11 As New ADODB.Recordset
        Dim rsTemp12 As New ADODB.Recordset
        Dim rsTemp13 As New ADODB.Recordset
        Dim rsTemp14 As New ADODB.Recordset
        Dim rsTemp15 As New ADODB.Recordset
        Dim rsTemp16 As New ADODB.Recordset
        Dim rsTemp17 As New ADODB.Recordset
        Dim rsTemp18 As New ADODB.Recordset
        Dim rsTemp19 As New ADODB.Recordset
        Dim rsTemp21 As New ADODB.Recordset
        Dim rsTemp20opening As New ADODB.Recordset
        Dim rsTemp22 As New ADODB.Recordset
        Dim rsTemp23 As New ADODB.Recordset
        Dim rsTemp24 As New ADODB.Recordset
        Dim rsTemp20 As New ADODB.Recordset
        Dim rs_tmp2 As New ADODB.Recordset
        Dim ArCh(2) As String

        rsTemp20 = Nothing
        rsTemp20 = New ADODB.Recordset
        ' The godown table is read only to count its rows. With at least one godown the godown
        ' clauses below are built; otherwise every clause is left empty and no godown restriction
        ' applies.
        rsTemp20.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", con, ADODB.CursorTypeEnum.adOpenStatic)
        If rsTemp20.RecordCount > 0 Then
            cnt = 0
            cnt = rsTemp20.RecordCount
        Else
            cnt = 0
        End If
        If rsTemp20.State = ADODB.ObjectStateEnum.adStateOpen Then
            rsTemp20.Close()
        End If
        ' Each clause names the detail table of one document type so it can be appended to that
        ' type's WHERE. G_DWN2 is pasted as it is: 'Main','Store2' gives "and
        ' saledetail.godownname in ('Main','Store2')". Whenever any godown exists, G_DWN2 must
        ' therefore hold at least one value to form a valid list.
        If Val(cnt) > 0 Then
            tmp = " And prodstockopening.godownname in (" & G_DWN2 & ")"
            tmp2 = " and purchasedetail.godownname In (" & G_DWN2 & ") "
            F1 = " And creditdetail.godownname In (" & G_DWN2 & ") "
            F2 = " and transferindetail.godownname in (" & G_DWN2 & ") "
            strhold = " and holddetail.godownname in (" & G_DWN2 & ") "
            strsurplus = " and surplusdetail.godownname in (" & G_DWN2 & ") "
            strsale = " and saledetail.godownname in (" & G_DWN2 & ") "
            strsample = " and sampledetail.godownname in (" & G_DWN2 & ") "
            strtransferout = " and transferoutdetail.godownname in (" & G_DWN2 & ") "
            strdebit = " and debitdetail.godownname in (" & G_DWN2 & ") "
            strpurreturn = " and purreturndetail.godownname in (" & G_DWN2 & ") "
            strtinreturn = " and tinreturndetail.godownname in (" & G_DWN2 & ") "
            strbreakage = " and breakagedetail.godownname in (" & G_DWN2 & ") "
            strshortage = " and shortagedetail.godownname in (" & G_DWN2 & ") "
            strreplacein = " and replaceindetail.godownname in (" & G_DWN2 & ") "
            strreplaceout = " and replaceoutdetail.godownname in (" & G_DWN2 & ") "
            strrelease = " and releasedetail.godownname in (" & G_DWN2 & ") "
            strpack = " and packdetail.godownname in (" & G_DWN2 & ") "
            strchallan = " and challandetail.godownname in (" & G_DWN2 & ") "
            strsalesreturn = " and salesreturndetaiL.godownname in (" & G_DWN2 & ") "
            strtoutreturn = " and toutreturndetail.godownname in (" & G_DWN2 & ") "
            strpackreturn = " and packreturndetail.godownname in (" & G_DWN2 & ") "
            strprocessout = " and processingoutdetail.godownname in (" & G_DWN2 & ") "
            strprocessin = " and processingINdetail.godownname in (" & G_DWN2 & ") "
            ' A stock transfer carries both ends on one row, so the same list filters ToGno for
            ' stock arriving and FromGno for stock leaving. These two columns are compared with
            ' the same values as the godownname columns above.
            strtogodown = " and stocktransfer.ToGno in (" & G_DWN2 & ") "
            strfromgodown = " and stocktransfer.FromGno in (" & G_DWN2 & ") "
        Else
            tmp = ""
            tmp2 = ""
            F1 = ""
            F2 = ""
            strhold = ""
            strsurplus = ""
            strsale = ""
            strsample = ""
            strtransferout = ""
            strdebit = ""
            strpurreturn = ""
            strtinreturn = ""
            strbreakage = ""
            strshortage = ""
            strreplacein = ""
            strreplaceout = ""
            strrelease = ""
            strpack = ""
            strchallan = ""
            strsalesreturn = ""
            strtoutreturn = ""
            strpackreturn = ""
            strprocessout = ""
            strprocessin = ""
            strtogodown = ""
            strfromgodown = ""
        End If

        ' ArCh collects the header captions by column number. Index 0 is the product column, and
        ' each later index receives one day's caption in the date loop; da counts the columns
        ' filled so far.
        da = 0
        ArCh(da) = "PRODUCT"

        ' With trans = 0, every product in the chosen groups and product list is listed, whether
        ' or not it moved, and only its PNO1 is read from this query.
        If trans = 0 Then
            Sqltxt = "Select distinct product.pname,Product.pno1,Product.noofcase from Product where Product.groupname In(" & G_TPROD2 & ") And Product.PNO1 In(" & P_TPROD1 & ") order by product.pname"
        Else
            ' Otherwise the product list comes from movement. Each query below returns one row per
            ' PNO1 with the summed quantity of one document type, restricted to the chosen groups,
            ' products and godowns and to the period; only which PNO1 values appear is used from
            ' this union, not the sums.
            strsqlpurchase = "Select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) As temp from (purchasedetail inner join purchase On purchasedetail.sno = purchase.sno)inner join product On purchasedetail.PNO1=Product.pno1 " _
            & "WHERE Product.groupname In(" & G_TPROD2 & ") And purchasedetail.PNO1 In(" & P_TPROD1 & ") " & tmp2 & " And  purchase.sdate between # " & p_Dt1 & "# And # " & p_Dt2 & "#  " _
             & "GROUP BY purchasedetail.PNO1"

            ' Credit, debit, replace-in and the return queries count only detail rows whose status
            ' is 'F'; rows with any other status stay out of every total.
            strsqlcredit = "Select  creditdetail.PNO1,sum(quantity+quantityfree) As temp from (creditdetail inner join credit On creditdetail.creditno = credit.creditno)inner join product On " _
            & "creditdetail.PNO1=Product.pno1 " _
            & "WHERE Product.groupname In(" & G_TPROD2 & ") And creditdetail.PNO1 In(" & P_TPROD1 & ") " & F1 & " And  credit.creditdate between # " & p_Dt1 & "# And # " & p_Dt2 & "#  " _
             & "And creditdetail.status='F' GROUP BY creditdetail.PNO1"

            Strsqltrnferin = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product" _
            & " on transferindetail.PNO1=Product.pno1 " _
            & "WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") " & F2 & " AND  (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) " _
            & "GROUP BY transferindetail.PNO1"

            ' Hold, sale, sample, transfer-out, debit, purchase return, transfer-in return,
            ' breakage, shortage, replace-out, pack and processing-in quantities are multiplied by
            ' -1, so adding all sources gives the net change. For example, 100 purchased and 30
            ' sold nets to 70.
            strsqlhold = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=" _
            & "Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") " & strhold & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   " _
            & "GROUP BY holddetail.PNO1"

            strsqlsurplus = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") " & strsurplus & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " _
            & "GROUP BY surplusdetail.PNO1"

            strsqlsale = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") " & strsale & " AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   " _
            & "GROUP BY saledetail.PNO1"
            strsqlsample = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") " & strsample & " AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )" _
             & "GROUP BY sampledetail.PNO1"
            strsqltransferout = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") " & strtransferout & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " _
            & "GROUP BY transferoutdetail.PNO1"
            strSQLDEBIT = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") " & strdebit & " AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and debitdetail.status='F' GROUP BY debitdetail.PNO1"

            ' Purchase returns and transfer-in returns are picked through their creditno: a return
            ' counts when it points at a purchase or transfer-in whose sdate lies in the period.
            ' The group, product and godown conditions sit inside that subquery.
            strSqlPurReturn = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail inner join product on purreturndetail.PNO1=Product.pno1 where (creditno in (select purchase.sno from purchase WHERE Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strpurreturn & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"
            strsqlTinreturn = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail inner join product on tinreturndetail.PNO1=Product.pno1 where (creditno in (select transferin.sno from transferin WHERE Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strtinreturn & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"

            strSqlBreakage = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & strbreakage & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   " _
            & "GROUP BY breakagedetail.PNO1"

            strsqlshortage = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") " & strshortage & " AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) " _
            & "GROUP BY shortagedetail.PNO1"

            strSqlReplaceInDet = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") " & strreplacein & " AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"

            strSqlReplaceOutDet = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & strreplaceout & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   " _
            & "GROUP BY replaceoutdetail.PNO1"
            strsqlrelease = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") " & strrelease & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " _
            & "GROUP BY releasedetail.PNO1"
            ' Pack lines subtract the converted quantity before the sign flip, so a pack line of
            ' 50 with 10 converted removes 40. Challan lines also deduct convqty but count as
            ' stock coming in.
            strsqlpack = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") " & strpack & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   " _
            & "GROUP BY packdetail.PNO1"
            ' Challan quantities are billed plus free minus converted, and they are added, not
            ' negated.
            strsqlChallan = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") " & strchallan & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   " _
            & "GROUP BY challandetail.PNO1"

            ' Sales returns, transfer-out returns and pack returns add stock back, and they are
            ' tied to the original sale, transfer-out or pack, whose invdate decides whether they
            ' fall in the period.
            strsqlSalesReturn = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail inner join product on salesreturndetail.PNO1=Product.pno1 where creditno in (select sale.invno from sale WHERE Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") " & strsalesreturn & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) " _
             & "and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
            strsqlToutReturn = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strtoutreturn & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) " _
            & "and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"

            ' Pack returns count only when their pack document has convert = false.
            strsqlPackReturn = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail inner join product on packreturndetail.PNO1=Product.pno1 where creditno in (select pack.invno from pack WHERE " _
          & " (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and convert=false)  and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strpackreturn & " AND packreturndetail.status='F' GROUP BY packreturndetail.PNO1"

            ' Processing output adds outPNO1's quantity, and processing input (next query) removes
            ' inPNO1's. Both take their date from the PROCESSING header joined on processingname,
            ' and both rename the product column to pno1 so the union's columns line up.
            strsqlProcessOut = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") " & strprocessout & " AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " _
            & "GROUP BY outPNO1"

            strsqlprocessIn = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") " & strprocessin & " AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " _
            & "GROUP BY inPNO1"

            ' Stock transfers in this branch cover only dates before p_Dt1 and carry no group
            ' condition. Transfers to the chosen godowns are counted as positive.
            strsqlstockin = " SELECT StockTransfer.pno1, Sum(StockTransfer.quantity) AS temp2" & _
                              " FROM StockTransfer " & _
                              " LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno) " & _
                              " where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & strtogodown & " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "

            ' Transfers leaving the chosen godowns are negated, so joining both gives the net
            ' effect per product.
            strsqlstockout = " SELECT StockTransfer.pno1,Sum(StockTransfer.quantity)*(-1) AS temp2 FROM StockTransfer " & _
                                  "LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  " & _
                                   "where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & strfromgodown & " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "

            ' In and out transfers are netted per product first, then appended as the last union
            ' member under the same temp column name as the other sources.
            strsqlcolumn = "SELECT pno1,sum(temp2) AS temp from(" & strsqlstockin & " union all " & strsqlstockout & ") group by pno1"
            strsqlcolumn2 = strsqlpurchase & " Union all " & strsqlcredit & " Union all " & Strsqltrnferin & " Union all " & strsqlhold & " Union all " & _
                        strsqlsurplus & " Union all " & strsqlsale & " Union all " & strsqlsample & " Union all " & strsqltransferout & " Union all " & _
                        strSQLDEBIT & " Union all " & strSqlPurReturn & " Union all " & strsqlTinreturn & " Union all " & strSqlBreakage & " Union all " & _
                        strsqlshortage & " Union all " & strSqlReplaceInDet & " Union all " & strSqlReplaceOutDet & " Union all " & strsqlrelease & " Union all " & _
                        strsqlpack & " Union all " & strsqlChallan & " Union all " & strsqlSalesReturn & " Union all " & strsqlToutReturn & " Union all " & _
                        strsqlPackReturn & " Union all " & strsqlProcessOut & " Union all " & strsqlprocessIn & " Union all " & strsqlcolumn

            ' The sources are joined two at a time inside nested derived tables, each pair in its
            ' own select, so the finished text is one long UNION ALL of every source returning
            ' PNO1 and temp.
            Sqltxt = "select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (" & strsqlpurchase & vbCr & " UNION ALL " & vbCr & strsqlcredit & ")" & vbCr & " UNION ALL " & vbCr & "select * from (" & Strsqltrnferin & vbCr & " UNION ALL " & vbCr & strsqlhold & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strsqlsurplus & vbCr & " UNION ALL " & vbCr & strsqlsale & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strsqlsample & vbCr & " UNION ALL " & vbCr & strsqltransferout & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strSQLDEBIT & vbCr & " UNION ALL " & vbCr & strSqlPurReturn & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strsqlTinreturn & vbCr & " UNION ALL " & vbCr & strSqlBreakage & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strsqlshortage & vbCr & " UNION ALL " & vbCr & strSqlReplaceInDet & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strSqlReplaceOutDet & vbCr & " UNION ALL " & vbCr & strsqlrelease & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strsqlpack & vbCr & " UNION ALL " & vbCr & strsqlChallan & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strsqlSalesReturn & vbCr & " UNION ALL " & vbCr & strsqlToutReturn & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strsqlPackReturn & vbCr & " UNION ALL " & vbCr & strsqlProcessOut & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & strsqlprocessIn & vbCr & " UNION ALL " & vbCr & strsqlcolumn & ")"
        End If
        ' kk will hold the product numbers as a bare comma list such as 12,45,78, with no quotes,
        ' so PNO1 is pasted back into the IN list below as a number.
        kk = ""
        ' DISTINCT collapses a product that appears in several sources, so each product gets
        ' exactly one grid row.
        SrtSQL2 = "select distinct PNO1 from (" & Sqltxt & ")"
        rs_tmp2 = Nothing
        rs_tmp2 = New ADODB.Recordset
        ' A static cursor makes RecordCount available; -1 is passed as the Options argument.
        rs_tmp2.Open(SrtSQL2, con, ADODB.CursorTypeEnum.adOpenStatic, , -1)
        If rs_tmp2.RecordCount > 0 Then
            cnt = 0
            cnt = rs_tmp2.RecordCount
        End If
        ' If this recordset is empty, cnt still holds the godown count from above, but the loop
        ' then stops at once on EOF, so kk stays empty.
        If Val(cnt) > 0 Then
            While rs_tmp2.EOF = False
                If kk = "" Then
                    kk = CStr(rs_tmp2.Fields("pno1").Value)
                Else
                    kk = kk & "," & CStr(rs_tmp2.Fields("pno1").Value)
                End If
                rs_tmp2.MoveNext()
            End While
        End If
        ' An empty kk, or a product query that returns no rows, ends the report with a message
        ' before the grid is touched, closing what is open.
        If kk <> "" Then
            ' Names and case sizes are reloaded from Product so that the rows come out in name
            ' order; rsTemp3 sets the order and number of the grid's product rows.
            SrtSQL = "Select product.pname,Product.pno1,Product.noofcase from Product where Product.pno1 IN(" & kk & ") order by Product.pname"
            rsTemp3 = Nothing
            rsTemp3 = New ADODB.Recordset
            rsTemp3.Open(SrtSQL, con, ADODB.CursorTypeEnum.adOpenStatic, , -1)
            If rsTemp3.RecordCount > 0 Then
            Else
                MsgBox("No Transaction Found!, Exiting")
                rsTemp3.Close()
                rs_tmp2.Close()
                con.Close()
                Exit Sub
            End If
        Else
            MsgBox("No Transaction Found!, Exiting")
            rs_tmp2.Close()
            con.Close()
            Exit Sub
        End If
        ' ColLeft is the first day column, 1, because column 0 holds the product name. kol tracks
        ' the grid's column count as day columns are added, and LKOL is set here but not read
        ' later in this method.
        row = 0
        kol = 1
        kolh = (da + 1)
        LKOL = kolh
        Dim ArCu() As Double
        Dim curdate As Date = cdt1
        Dim enddate As Date = cdt2
        ColLeft = (da + 1)
        col = 0
        ' One column per calendar day, both ends included: a range covering three days gives
        ' columns 1, 2 and 3 and a column count of 4. If cdt1 is later than cdt2, no day column is
        ' made.
        Do While curdate <= enddate
            da = da + 1
            col = col + 1
            kol = kol + 1
            ' kol is raised before each set_Cols, so after the first day the grid has two columns,
            ' and each further day adds one.
            myform.MSHFlexGrid1.set_Cols(kol)
            ' ArCh is grown to the new column count on each pass, and ReDim Preserve keeps the
            ' captions already stored.
            ReDim Preserve ArCh(kol)
            ' Captions use "dd MMM yy", and the fill loop later parses them back with CDate to
            ' match movement dates, so this format and the matching must stay in step.
            ArCh(da) = Format(curdate, "dd MMM yy")
            myform.MSHFlexGrid1.set_Colwidth(da, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(da, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(da, 7)
            curdate = curdate.AddDays(1)
        Loop
        ' rownxt is the last day column and bounds both fill loops. ArCu gets one slot per column
        ' so it can be indexed directly by column number.
        rownxt = da
        LKOL = LKOL - 1
        ReDim ArCu(da)
        ' The grid starts with the header row and the first product row; each product then adds
        ' one more row.
        myform.MSHFlexGrid1.rows = 2
        ' da is reused here as the grid's column count, so the loop writes every caption stored in
        ' ArCh into row 0.
        da = myform.MSHFlexGrid1.get_Cols()
        For I = 0 To da - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, I, ArCh(I).ToString)
            ' Inner day columns are set again to right alignment and width 1300; the last column
            ' already received the same settings in the date loop.
            If I >= 1 And I < da - 1 Then
                myform.MSHFlexGrid1.set_ColAlignment(I, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(I, 7)
                myform.MSHFlexGrid1.set_Colwidth(I, 1300)

            End If
        Next I
        ' Column 0 is left-aligned and twice as wide because it holds product names.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_Colwidth(0, 1300 * 2)
        ' Only the header row is fixed, so it stays in view while the product rows scroll.
        myform.MSHFlexGrid1.fixedrows = 1
        With myform
            .Show()
            myform.Label3.Font = New Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Text = "PRODUCT WISE DAY WISE STOCK REPORT"
            myform.Label3.Text = "PRODUCT WISE DAY WISE STOCK REPORT From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            I = 1
            colname = "purchaserate"
            TMP_PNO = P_TPROD1
            ArY = Split(P_TPROD1, ",")
            ArY1 = Split(P_TPROD2, ",")
            J = 1
            tmppno = P_TPROD1


            ' Opening balance: the prodstockopening total has no date condition, and the queries
            ' that follow take every movement dated strictly before p_Dt1. Together they give each
            ' product's stock at the start of the period.
            strsqlOpening = "select prodstockopening.PNO1,sum(quantity+quantityfree) as temp from prodstockopening inner join product on prodstockopening.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and prodstockopening.PNO1 IN(" & P_TPROD1 & ") " & tmp & "  GROUP BY prodstockopening.PNO1"
            ' These rebuild the same sources as the product-list branch, with "< p_Dt1" in place
            ' of the period range; the signs are unchanged.
            strsqlpurchase = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") " & tmp2 & " AND  purchase.sdate < # " & p_Dt1 & "#  GROUP BY purchasedetail.PNO1"
            strsqlcredit = "select  creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") " & F1 & " AND  credit.creditdate < # " & p_Dt1 & "#  and creditdetail.status='F' GROUP BY creditdetail.PNO1"
            Strsqltrnferin = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product" _
                & " on transferindetail.PNO1=Product.pno1 " _
                & "WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") " & F2 & " AND  (sdate < # " & p_Dt1 & "#  ) " _
                & "GROUP BY transferindetail.PNO1"

            strsqlhold = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") " & strhold & " AND invdate < # " & p_Dt1 & "#   GROUP BY holddetail.PNO1"
            strsqlsurplus = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") " & strsurplus & " AND invdate < # " & p_Dt1 & "#  GROUP BY surplusdetail.PNO1"
            strsqlsale = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") " & strsale & " AND sale.invdate < # " & p_Dt1 & "#   GROUP BY saledetail.PNO1"
            strsqlsample = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") " & strsample & " AND (invdate < # " & p_Dt1 & "#  )GROUP BY sampledetail.PNO1"

            strsqltransferout = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") " & strtransferout & " AND invdate < # " & p_Dt1 & "#  GROUP BY transferoutdetail.PNO1"
            strSQLDEBIT = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") " & strdebit & " AND creditdate < # " & p_Dt1 & "#  and debitdetail.status='F' GROUP BY debitdetail.PNO1"
            ' The returns again take their date from the purchase or transfer-in they refer to,
            ' here requiring that document to be dated before p_Dt1.
            strSqlPurReturn = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail inner join product on purreturndetail.PNO1=Product.pno1 where (creditno in (select purchase.sno from purchase WHERE Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strpurreturn & " AND sdate < # " & p_Dt1 & "#  )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"
            strsqlTinreturn = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail inner join product on tinreturndetail.PNO1=Product.pno1 where (creditno in (select transferin.sno from transferin WHERE Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strtinreturn & " AND sdate < # " & p_Dt1 & "#  )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"
            strSqlBreakage = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & strbreakage & " AND invdate < # " & p_Dt1 & "#   GROUP BY breakagedetail.PNO1"
            strsqlshortage = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") " & strshortage & " AND (invdate < # " & p_Dt1 & "#  ) GROUP BY shortagedetail.PNO1"
            strSqlReplaceInDet = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") " & strreplacein & " AND creditdate < # " & p_Dt1 & "#   and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"
            strSqlReplaceOutDet = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & strreplaceout & " AND invdate < # " & p_Dt1 & "#   GROUP BY replaceoutdetail.PNO1"
            strsqlrelease = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") " & strrelease & " AND invdate < # " & p_Dt1 & "#  GROUP BY releasedetail.PNO1"
            strsqlpack = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") " & strpack & " AND invdate < # " & p_Dt1 & "#   GROUP BY packdetail.PNO1"
            strsqlChallan = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") " & strchallan & " AND sdate < # " & p_Dt1 & "#   GROUP BY challandetail.PNO1"
            strsqlSalesReturn = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail inner join product on salesreturndetail.PNO1=Product.pno1 where creditno in (select sale.invno from sale WHERE Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") " & strsalesreturn & " AND invdate < # " & p_Dt1 & "#  ) " _
                 & "and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
            strsqlToutReturn = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strtoutreturn & " AND invdate < # " & p_Dt1 & "#  ) " _
                 & "and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"

            ' Pack returns before the period still require their pack to have convert = false.
            strsqlPackReturn = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail inner join product on packreturndetail.PNO1=Product.pno1 where creditno in (select pack.invno from pack WHERE " _
             & " (invdate < # " & p_Dt1 & "# ) and convert=false)  and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strpackreturn & " AND packreturndetail.status='F' GROUP BY packreturndetail.PNO1"
            strsqlProcessOut = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") " & strprocessout & " AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY outPNO1"
            strsqlprocessIn = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") " & strprocessin & " AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY inPNO1"

            ' Transfers dated before p_Dt1 enter the opening balance in the same way as in the
            ' product-list branch.
            strsqlstockin = " SELECT StockTransfer.pno1, Sum(StockTransfer.quantity) AS temp2" & _
                             " FROM StockTransfer " & _
                             " LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno) " & _
                             " where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & strtogodown & " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "

            strsqlstockout = " SELECT StockTransfer.pno1,Sum(StockTransfer.quantity)*(-1) AS temp2 FROM StockTransfer " & _
                                   "LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  " & _
                                    "where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & strfromgodown & " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "

            strsqlcolumn = "SELECT pno1,sum(temp2) AS temp from(" & strsqlstockin & " union all " & strsqlstockout & ") group by pno1"
            ' Unlike the product-list union, this one starts with the prodstockopening total, so
            ' the sum per product is opening stock plus all earlier net movement.
            strsqlcolumn2 = strsqlOpening & " union all " & strsqlpurchase & " Union all " & strsqlcredit & " Union all " & Strsqltrnferin & " Union all " & strsqlhold & " Union all " & _
                strsqlsurplus & " Union all " & strsqlsale & " Union all " & strsqlsample & " Union all " & strsqltransferout & " Union all " & _
                strSQLDEBIT & " Union all " & strSqlPurReturn & " Union all " & strsqlTinreturn & " Union all " & strSqlBreakage & " Union all " & _
                strsqlshortage & " Union all " & strSqlReplaceInDet & " Union all " & strSqlReplaceOutDet & " Union all " & strsqlrelease & " Union all " & _
                strsqlpack & " Union all " & strsqlChallan & " Union all " & strsqlSalesReturn & " Union all " & strsqlToutReturn & " Union all " & _
                strsqlPackReturn & " Union all " & strsqlProcessOut & " Union all " & strsqlprocessIn & " Union all " & strsqlcolumn
            rsTemp8 = Nothing
            rsTemp8 = New ADODB.Recordset
            ' rsTemp8 holds one row per product, with temp2 as its opening balance. For example,
            ' opening stock 100, plus 50 bought and 30 sold before p_Dt1, gives 120.
            rsTemp8.Open("Select pno1,sum(temp) as temp2 from (" & strsqlcolumn2 & ") group by pno1", con, ADODB.CursorTypeEnum.adOpenStatic)
            ' Daily movement: each source is rebuilt once more for the period, now also returning
            ' the document date as invdate and grouped by date and product. One row therefore
            ' holds one product's net movement on one date.
            strsqlpurchase = "select  purchase.sdate as invdate,purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") " & tmp2 & " AND  purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY purchase.sdate,purchasedetail.PNO1"
            strsqlcredit = "select  credit.creditdate as invdate,creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") " & F1 & " AND  credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and creditdetail.status='F' GROUP BY credit.creditdate,creditdetail.PNO1"
            Strsqltrnferin = "select transferin.sdate as invdate,transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product" _
            & " on transferindetail.PNO1=Product.pno1 " _
            & "WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") " & F2 & " AND  (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) " _
            & "GROUP BY transferin.sdate,transferindetail.PNO1"

            strsqlhold = "select  hold.invdate,holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") " & strhold & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY hold.invdate,holddetail.PNO1"
            strsqlsurplus = "select  surplus.invdate,surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") " & strsurplus & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY surplus.invdate,surplusdetail.PNO1"
            strsqlsale = "select sale.invdate,saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") " & strsale & " AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY sale.invdate,saledetail.PNO1"
            strsqlsample = "select  sample.invdate,sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") " & strsample & " AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )GROUP BY sample.invdate,sampledetail.PNO1"
            strsqltransferout = "select  transferout.invdate,transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") " & strtransferout & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY transferout.invdate,transferoutdetail.PNO1"
            strSQLDEBIT = "select  debit.creditdate as invdate,debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") " & strdebit & " AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and debitdetail.status='F' GROUP BY debit.creditdate,debitdetail.PNO1"
            ' Returns take their date from the parent document through a join, so a purchase
            ' return is counted on the day of the purchase it refers to.
            strSqlPurReturn = "select  purchase.sdate as invdate,purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (purchase inner join purreturndetail on purchase.sno=purreturndetail.creditno) inner join product on purreturndetail.PNO1=Product.pno1 where Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strpurreturn & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and purreturndetail.status='F' GROUP BY purchase.sdate,purreturndetail.PNO1"
            strsqlTinreturn = "select  transferin.sdate as invdate,tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (transferin inner join tinreturndetail on transferin.sno=tinreturndetail.creditno) inner join product on tinreturndetail.PNO1=Product.pno1 where Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strtinreturn & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and tinreturndetail.status='F' GROUP BY transferin.sdate,tinreturndetail.PNO1"
            strSqlBreakage = "select  breakage.invdate,breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & strbreakage & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY breakage.invdate,breakagedetail.PNO1"
            strsqlshortage = "select  shortage.invdate,shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") " & strshortage & " AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) GROUP BY shortage.invdate,shortagedetail.PNO1"
            strSqlReplaceInDet = "select replacein.creditdate as invdate,replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") " & strreplacein & " AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and replaceindetail.status='F' GROUP BY replacein.creditdate,replaceindetail.PNO1"
            strSqlReplaceOutDet = "select  replaceout.invdate,replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & strreplaceout & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY replaceout.invdate,replaceoutdetail.PNO1"
            strsqlrelease = "select  release.invdate,releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") " & strrelease & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY release.invdate,releasedetail.PNO1"
            strsqlpack = "select  pack.invdate,packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") " & strpack & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY pack.invdate,packdetail.PNO1"
            strsqlChallan = "select challan.sdate as invdate,challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") " & strchallan & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY challan.sdate,challandetail.PNO1"
            ' Sales returns are dated by the sale's invdate in the same way.
            strsqlSalesReturn = "select  sale.invdate,salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from (sale inner join salesreturndetail on sale.invno=salesreturndetail.creditno) inner join product on salesreturndetail.PNO1=Product.pno1 where  Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") " & strsalesreturn & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and salesreturndetaiL.status='F' GROUP BY sale.invdate,salesreturndetaiL.PNO1"
            strsqlToutReturn = "select  transferout.invdate,toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from (transferout inner join toutreturndetail on transferout.invno=toutreturndetail.creditno) inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strtoutreturn & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) " _
             & "and toutreturndetail.status='F' GROUP BY transferout.invdate,toutreturndetail.PNO1"
            ' Pack returns use the pack's invdate and again require pack.convert = false.
            strsqlPackReturn = "select  pack.invdate,packreturndetail.PNO1,sum(quantity+quantityfree) as temp from (pack inner join packreturndetail on pack.invno=packreturndetail.creditno) inner join product on packreturndetail.PNO1=Product.pno1 where pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and pack.convert=false and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & strpackreturn & " AND packreturndetail.status='F' GROUP BY pack.invdate,packreturndetail.PNO1"

            ' Processing rows take their day from the header's dateofprocessing, renamed invdate
            ' so the union lines up.
            strsqlProcessOut = "select  PROCESSING.dateofprocessing as invdate,outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") " & strprocessout & " AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY PROCESSING.dateofprocessing,outPNO1"
            strsqlprocessIn = "select  PROCESSING.dateofprocessing as invdate,inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") " & strprocessin & " AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY PROCESSING.dateofprocessing,inPNO1"

            ' These transfer queries have no date condition and return transfers on every date.
            ' Only rows whose date equals one of the day columns are ever matched in the fill
            ' loop, so the rest never reach the grid.
            strsqlstockin = " SELECT StockTransfer.sdate as invdate,StockTransfer.pno1, Sum(StockTransfer.quantity) AS temp2" & _
                              " FROM StockTransfer " & _
                              " LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno) " & _
                              " where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & strtogodown & " group by StockTransfer.sdate,StockTransfer.pno1 "

            strsqlstockout = " SELECT StockTransfer.sdate as invdate,StockTransfer.pno1, Sum(StockTransfer.quantity)*(-1) AS temp2" & _
                                   " FROM StockTransfer" & _
                                   " LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno) " & _
                                   " where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & strfromgodown & " group by StockTransfer.sdate,StockTransfer.pno1 "


            ' Incoming and outgoing transfers are netted per date and product before they join the
            ' union.
            strsqlcolumn = "SELECT invdate,pno1,sum(temp2) AS temp from(" & strsqlstockin & " union all " & strsqlstockout & ")  " & _
                             "group by invdate,pno1"
            strsqlcolumn2 = strsqlpurchase & " Union all " & strsqlcredit & " Union all " & Strsqltrnferin & " Union all " & strsqlhold & " Union all " & _
                strsqlsurplus & " Union all " & strsqlsale & " Union all " & strsqlsample & " Union all " & strsqltransferout & " Union all " & _
                strSQLDEBIT & " Union all " & strSqlPurReturn & " Union all " & strsqlTinreturn & " Union all " & strSqlBreakage & " Union all " & _
                strsqlshortage & " Union all " & strSqlReplaceInDet & " Union all " & strSqlReplaceOutDet & " Union all " & strsqlrelease & " Union all " & _
                strsqlpack & " Union all " & strsqlChallan & " Union all " & strsqlSalesReturn & " Union all " & strsqlToutReturn & " Union all " & _
                strsqlPackReturn & " Union all " & strsqlProcessOut & " Union all " & strsqlprocessIn & " Union all " & strsqlcolumn

            rsTemp10 = Nothing
            rsTemp10 = New ADODB.Recordset
            ' rsTemp10 holds invdate, pno1 and temp2, where temp2 is that product's net movement
            ' on that date across all sources.
            rsTemp10.Open("Select invdate,pno1,sum(temp) as temp2 from (" & strsqlcolumn2 & ") group by invdate,pno1", con, ADODB.CursorTypeEnum.adOpenStatic)

            ' Reading of the product rows starts from the first one.
            If rsTemp3.RecordCount > 0 Then
                rsTemp3.MoveFirst()
            End If
            ' J is the grid row being filled, and it starts just under the header.
            J = 1
            curcol = ColLeft
            ' One pass per product in name order, each writing one grid row.
            Do While rsTemp3.EOF = False
                ' AbsolutePosition is 1 for the first product, which opens the progress window;
                ' later products poll that window instead.
                irow = rsTemp3.AbsolutePosition
                rowpos = irow
                LANGSTR = "PRODUCT WISE DAY WISE STOCK REPORT From " & cdt1 & " To " & cdt2
                If Val(rowpos) = 1 Then
                    tool = pmsSetProcess("Please Wait !!! Preparing Report.....", LANGSTR)
                Else
                    ' When pmsProcessStatus returns True, the recordsets and the connection are
                    ' closed and the method ends, leaving the rows already written in the grid.
                    If pmsProcessStatus(tool, "") Then
                        rsTemp3.Close()
                        rsTemp8.Close()
                        rsTemp10.Close()
                        rs_tmp2.Close()
                        con.Close()
                        Exit Sub
                    End If
                End If
                prowmsg = "Gathering Information....."

                nooftm = 0
                ' noofcase is the divisor used when chkval is on.
                nooftm = Val(rsTemp3.Fields("noofcase").Value)
                .MSHFlexGrid1.set_TextMatrix(J, 0, rsTemp3.Fields("pname").Value)
                ' Both aggregates are narrowed to this product, and RecordCount then counts only
                ' its rows. pno1 is compared as a number in these filter strings.
                rsTemp8.Filter = "pno1=" & rsTemp3.Fields("pno1").Value
                rsTemp10.Filter = "pno1=" & rsTemp3.Fields("pno1").Value
                ' The opening balance is parked in the first day column. The day loop reads it
                ' from there as the starting value of tail and then overwrites that cell with the
                ' first day's closing figure; with no opening row the cell stays empty and reads
                ' as 0.
                If rsTemp8.RecordCount > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(J, 1, rsTemp8.Fields("temp2").Value)
                End If
                curcol = ColLeft
                ' Every day column from ColLeft to rownxt is filled for this product, whether or
                ' not it has movement on that day.
                Do While curcol <= rownxt
                    ' tail is the running balance carried from column to column. It adds whatever
                    ' the current cell already holds: the opening balance in the first column,
                    ' empty (0) in the rest. For example, opening 100, -30 on day 1 and nothing on
                    ' day 2 gives 70 and 70.
                    tail = tail + Val(.MSHFlexGrid1.get_TextMatrix(J, curcol))
                    ' For each day column, the product's daily rows are scanned from the first one
                    ' until one with the same date is found. A product with no daily rows at all
                    ' goes to the last branch and simply carries its balance.
                    If rsTemp10.RecordCount > 0 Then
                        rsTemp10.MoveFirst()
                        found = False
                        Do While rsTemp10.EOF = False

                            ' Both sides go through CDate, and the movement date is first cut to
                            ' "dd MMM yy", so any time of day is dropped. A sale stamped in the
                            ' afternoon of day 5 still matches day 5's column.
                            If CDate(.MSHFlexGrid1.get_TextMatrix(0, curcol)) = CDate(Format(CDate(rsTemp10.Fields("invdate").Value), "dd MMM yy")) Then
                                found = True
                                Exit Do

                            End If
                            rsTemp10.MoveNext()
                        Loop
                        If found = True Then

                            ' With chkval on, tail stays in units, but the cell shows tail divided
                            ' by noofcase to three decimals, and that quotient is added to the
                            ' column total. For example, 250 units at 12 per case shows 20.833.
                            If chkval = True Then
                                If Val(nooftm) > 0 Then
                                    tail = Val(tail) + rsTemp10.Fields("temp2").Value
                                    .MSHFlexGrid1.set_TextMatrix(J, curcol, Format(Val(tail) / Val(nooftm), "########0.000"))
                                    ArCu(curcol) = ArCu(curcol) + Val(tail) / Val(nooftm)
                                Else
                                    ' A product whose noofcase is 0 or empty shows 0.000 and adds
                                    ' nothing to the column total.
                                    .MSHFlexGrid1.set_TextMatrix(J, curcol, "0.000")
                                End If
                            Else
                                ' In units, the cell gets the balance plus the day's movement, and
                                ' tail is read back from the cell so the next column starts from
                                ' it.
                                .MSHFlexGrid1.set_TextMatrix(J, curcol, Val(tail) + rsTemp10.Fields("temp2").Value)
                                tail = (Val(.MSHFlexGrid1.get_TextMatrix(J, curcol)))
                                ArCu(curcol) = ArCu(curcol) + Val(tail)
                            End If
                        Else
                            ' No movement on this day: the balance so far is shown unchanged and
                            ' counted in the column total again, so each day's total is a closing
                            ' stock, not a movement.
                            If chkval = True Then
                                If Val(nooftm) > 0 Then
                                    .MSHFlexGrid1.set_TextMatrix(J, curcol, Format(Val(tail) / Val(nooftm), "########0.000"))
                                    ArCu(curcol) = ArCu(curcol) + Val(tail) / Val(nooftm)
                                Else

                                    .MSHFlexGrid1.set_TextMatrix(J, curcol, "0.000")
                                End If
                            Else
                                .MSHFlexGrid1.set_TextMatrix(J, curcol, Val(tail))
                                ArCu(curcol) = ArCu(curcol) + Val(tail)
                            End If
                        End If
                    Else
                        ' The product has no rows in the period at all, so every column shows its
                        ' opening balance, or that balance in cases.
                        If chkval = True Then
                            If Val(nooftm) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(J, curcol, Format(Val(tail) / Val(nooftm), "########0.000"))
                                ArCu(curcol) = ArCu(curcol) + Val(tail) / Val(nooftm)
                            Else
                                .MSHFlexGrid1.set_TextMatrix(J, curcol, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(J, curcol, Val(tail))
                            ArCu(curcol) = ArCu(curcol) + Val(tail)
                        End If
                    End If
                    curcol = curcol + 1
                Loop
                ' tail is reset so that the next product's first column starts from its own
                ' opening balance only.
                tail = 0
                ' The filters are cleared so that the next product's filter applies to the full
                ' recordsets.
                rsTemp8.Filter = ADODB.FilterGroupEnum.adFilterNone
                rsTemp10.Filter = ADODB.FilterGroupEnum.adFilterNone
                ' The next product goes into the row whose index equals the current row count, and
                ' the grid grows by one row to hold it.
                J = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                rsTemp3.MoveNext()
            Loop
            ' amet is the number of product rows: with three products J ends at 4, so the label
            ' reads TOTAL:3.
            amet = J - 1
            J = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            ' The totals go one row further down, leaving the spare row after the last product
            ' blank. Row and Col are set first because CellBackColor and CellFontBold act on the
            ' current cell.
            .MSHFlexGrid1.row = J
            .MSHFlexGrid1.col = 0
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(J, 0, "TOTAL:" & Val(amet))
            ' Each day column's total is the sum over all products of that day's closing figure.
            curcol = ColLeft
            Do While curcol <= rownxt
                .MSHFlexGrid1.row = J
                .MSHFlexGrid1.col = curcol
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.cellFontBold = True
                ' The totals are shown to three decimals in case mode and unformatted in unit
                ' mode, matching how the cells above were written.
                If chkval = True Then
                    .MSHFlexGrid1.set_TextMatrix(J, curcol, Format(Val(ArCu(curcol)), "########0.000"))
                Else
                    .MSHFlexGrid1.set_TextMatrix(J, curcol, Val(ArCu(curcol)))
                End If
                curcol = curcol + 1
            Loop
            ' One more empty row is appended below the totals.
            J = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            ' Each recordset is closed only if it is open and then released; ones never opened in
            ' this method are simply released.
            If Not IsNothing(rsTemp24) Then
                If rsTemp24.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp24.Close()
                rsTemp24 = Nothing
            End If
            If Not IsNothing(rsTemp8) Then
                If rsTemp8.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp8.Close()
                rsTemp8 = Nothing
            End If
            If Not IsNothing(rsTemp10) Then
                If rsTemp10.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp10.Close()
                rsTemp10 = Nothing
            End If
            If Not IsNothing(rsTemp6) Then
                If rsTemp6.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp6.Close()
                rsTemp6 = Nothing
            End If
            If Not IsNothing(rsTemp5) Then
                If rsTemp5.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp5.Close()
                rsTemp5 = Nothing
            End If
            If Not IsNothing(rsTemp3) Then
                If rsTemp3.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp3.Close()
                rsTemp3 = Nothing
            End If
            If Not IsNothing(rsTemp1) Then
                If rsTemp1.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp1.Close()
                rsTemp1 = Nothing
            End If
            If Not IsNothing(rsTemp6A) Then
                If rsTemp6A.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp6A.Close()
                rsTemp6A = Nothing
            End If
            If Not IsNothing(rsTemp7) Then
                If rsTemp7.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp7.Close()
                rsTemp7 = Nothing
            End If
            If Not IsNothing(rsTemp9) Then
                If rsTemp9.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp9.Close()
                rsTemp9 = Nothing
            End If
            If Not IsNothing(rsTemp11) Then
                If rsTemp11.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp11.Close()
                rsTemp11 = Nothing
            End If
            If Not IsNothing(rsTemp12) Then
                If rsTemp12.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp12.Close()
                rsTemp12 = Nothing
            End If
            If Not IsNothing(rsTemp14) Then
                If rsTemp14.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp14.Close()
                rsTemp14 = Nothing
            End If
            If Not IsNothing(rsTemp13) Then
                If rsTemp13.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp13.Close()
                rsTemp13 = Nothing
            End If
            If Not IsNothing(rsTemp23) Then
                If rsTemp23.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp23.Close()
                rsTemp23 = Nothing
            End If
            If Not IsNothing(rsTemp22) Then
                If rsTemp22.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp22.Close()
                rsTemp22 = Nothing
            End If
            If Not IsNothing(rsTemp15) Then
                If rsTemp15.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp15.Close()
                rsTemp15 = Nothing
            End If
            If Not IsNothing(rsTemp20opening) Then
                If rsTemp20opening.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp20opening.Close()
                rsTemp20opening = Nothing
            End If
            If Not IsNothing(rsTemp21) Then
                If rsTemp21.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp21.Close()
                rsTemp21 = Nothing
            End If
            If Not IsNothing(rsTemp19) Then
                If rsTemp19.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp19.Close()
                rsTemp19 = Nothing
            End If
            If Not IsNothing(rsTemp18) Then
                If rsTemp18.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp18.Close()
                rsTemp18 = Nothing
            End If
            If Not IsNothing(rsTemp17) Then
                If rsTemp17.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp17.Close()
                rsTemp17 = Nothing
            End If
            If Not IsNothing(rsTemp16) Then
                If rsTemp16.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp16.Close()
                rsTemp16 = Nothing
            End If
        End With
        If Not IsNothing(rsTemp) Then
            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
            rsTemp = Nothing
        End If
        ' The progress window opened for the first product is closed before the connection.
        pmsCloseProcess(tool)
        con.Close()

        ' All recordset references are dropped here as well, after the checks above.
        rsTemp = Nothing
        rsTemp1 = Nothing
        rsTemp2 = Nothing
        rsTemp3 = Nothing
        rsTemp5 = Nothing
        rsTemp6 = Nothing
        rsTemp10 = Nothing
        rsTemp8 = Nothing
        rsTemp6A = Nothing
        rsTemp7 = Nothing
        rsTemp9 = Nothing
        rsTemp11 = Nothing
        rsTemp12 = Nothing
        rsTemp13 = Nothing
        rsTemp14 = Nothing
        rsTemp15 = Nothing
        rsTemp16 = Nothing
        rsTemp17 = Nothing
        rsTemp18 = Nothing
        rsTemp19 = Nothing
        rsTemp21 = Nothing
        rsTemp20opening = Nothing
        rsTemp22 = Nothing
        rsTemp23 = Nothing
        rsTemp24 = Nothing
        ' A garbage collection is forced so that the released COM recordset objects can be
        ' finalized now rather than later.
        GC.Collect()
    End Sub

End Class
