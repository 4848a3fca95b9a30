' Fills a form's MSHFlexGrid with a stock table by product and by day. Each product gets one row
' and each calendar day from cdt1 to cdt2 gets one column. A cell shows the running closing stock,
' or that stock divided by noofcase when chkval is set, and a yellow total row sits at the bottom.
' One ADODB connection feeds three static recordsets that are matched by product number: the
' product list, each product's opening balance before p_Dt1, and each product's net movement per
' day within p_Dt1..p_Dt2. The day columns, with the n1, n5 and temp bounds they set, must exist
' before any product row is filled.
Partial Public Class EvneVex

    Public Sub MR_ProductWiseStock_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal trans As Integer, ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, ByVal P_TPROD3 As String, ByVal chkval As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Every runtime error is skipped and execution goes on with the next statement, whether it
        ' comes from a failed query, a bad date conversion or a late-bound grid call. A failure
        ' therefore shows up as missing or zero cells, not as an exception to the caller.
        On Error Resume Next

        Dim regConObj1 As ADODB.Connection
        Dim regrs1 As ADODB.Recordset
        Dim regrs2 As ADODB.Recordset
        Dim regrs3 As ADODB.Recordset
        Dim regrs4 As ADODB.Recordset
        Dim regrs5 As ADODB.Recordset
        Dim regrs6 As ADODB.Recordset
        Dim regrs7 As ADODB.Recordset
        Dim regrs8 As ADODB.Recordset
        Dim regrs9 As ADODB.Recordset
        Dim regrs10 As ADODB.Recordset
        Dim regrs11 As ADODB.Recordset
        Dim regrs12 As ADODB.Recordset
        Dim regrs13 As ADODB.Recordset
        Dim regrs14 As ADODB.Recordset
        Dim regrs15 As ADODB.Recordset
        Dim regrs16 As ADODB.Recordset
        Dim regrs17 As ADODB.Recordset
        Dim regrs18 As ADODB.Recordset
        Dim regrs19 As ADODB.Recordset
        Dim regrs20 As ADODB.Recordset
        Dim regrs21 As ADODB.Recordset
        Dim regrs22 As ADODB.Recordset
        Dim regrs23 As ADODB.Recordset
        Dim regrs24 As ADODB.Recordset
        Dim regrs25 As ADODB.Recordset
        Dim regrs37 As ADODB.Recordset

        Dim myrow As Object
        Dim x1, x2, x3 As Object
        ' y6 holds the current product's noofcase divisor and y1 ends up as the number of product
        ' rows. y8 on the next line carries the running stock in units across a product's day
        ' columns, and y9 flags whether the current day has a movement row.
        Dim y1, y2, y3, y4, y5, y6 As Object
        Dim y7, y8, y9, y10 As Object
        ' n1 and n5 are the first and last day column indexes, and n2 walks between them. These
        ' are late-bound Objects, so arithmetic and comparisons on them are resolved at run time.
        Dim n1, n2, n3, n4, n5, n6, n7 As Object

        Dim mymonth, myyear As Object
        Dim year1, year2 As Date

        ' The connection string is used as given. This one open connection serves all three
        ' recordsets below and is closed only after they have been read or closed.
        regConObj1 = New ADODB.Connection
        regConObj1.Open(constring)

        myrow = 0


        ' colm first indexes the caption being written and later holds the grid's column count.
        ' rnt is the grid row currently being filled.
        Dim colm, row, cnt, rnt As Integer
        Dim mstr1, mstr2 As String
        Dim mstr22, mstr23, mstr24, mstr25, mstr26, mstr27, mstr28, mstr29, mstr30, mstr31, mstr32, mstr33 As String
        Dim mstr34, mstr35, mstr36, mstr37, mstr38, mstr39, mstr40, mstr41, mstr42, mstr43, mstr44 As String
        Dim mcol As Integer
        Dim cnt1 As Long
        Dim celcnt As Integer
        Dim mla1, mla2, mla3, mla4 As String
        Dim mla5, mla6, mla7, mla8, mla9, mla10, mla11 As String
        Dim mla12, mla13, mla14, mla15, mla16, mla17 As String
        Dim mla18, mla19, mla20, mla21, mla22, mla23, mla24, mla25, mla26, mla27, mla28, mla29 As String
        Dim mstring As Object

        regrs1 = New ADODB.Recordset
        regrs2 = New ADODB.Recordset
        regrs3 = New ADODB.Recordset
        regrs4 = New ADODB.Recordset
        regrs5 = New ADODB.Recordset
        regrs6 = New ADODB.Recordset
        regrs7 = New ADODB.Recordset
        regrs8 = New ADODB.Recordset
        regrs9 = New ADODB.Recordset
        regrs10 = New ADODB.Recordset
        regrs11 = New ADODB.Recordset
        regrs12 = New ADODB.Recordset
        regrs13 = New ADODB.Recordset
        regrs14 = New ADODB.Recordset
        regrs15 = New ADODB.Recordset
        regrs16 = New ADODB.Recordset
        regrs17 = New ADODB.Recordset
        regrs18 = New ADODB.Recordset
        regrs19 = New ADODB.Recordset
        regrs20 = New ADODB.Recordset
        regrs21 = New ADODB.Recordset
        regrs22 = New ADODB.Recordset
        regrs23 = New ADODB.Recordset
        regrs24 = New ADODB.Recordset
        regrs25 = New ADODB.Recordset
        regrs37 = New ADODB.Recordset

        ' Captions start with room for three columns and grow as day columns are added. Index 0 is
        ' the product name column.
        Dim mcaption(0 To 2) As String

        colm = 0
        mcaption(colm) = "PRODUCT"

        ' trans selects how products are chosen. Zero lists every product in the chosen groups and
        ' numbers, even one with no movement. Any other value lists only products with at least
        ' one movement row in the date range. G_TPROD2 and P_TPROD1 are pasted verbatim inside
        ' IN(...), so each must already be comma-separated SQL list text.
        If trans = 0 Then
            mstr1 = "Select distinct product.pname,Product.pno1,Product.noofcase from Product where Product.groupname IN(" & G_TPROD2 & ") and Product.PNO1 IN(" & P_TPROD1 & ") order by product.pname"
        Else
            ' Each of these 23 queries sums one kind of stock movement per product over p_Dt1 to
            ' p_Dt2 into a column named temp. Inward documents stay positive and outward ones are
            ' multiplied by -1, so adding all rows for a product gives its net change. Dates are
            ' written as #...# literals, so p_Dt1 and p_Dt2 must be text the provider reads as
            ' dates.
            mstr22 = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY purchasedetail.PNO1"
            ' Credit lines count only when their status is 'F'. The same status test appears on
            ' the debit, return and replace-in lines below.
            mstr23 = "select  creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") AND  credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and creditdetail.status='F' GROUP BY creditdetail.PNO1"
            ' Transfer-in lines add billed, free and replacement quantities, the same way
            ' purchases do.
            mstr24 = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") AND  (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) GROUP BY transferindetail.PNO1"
            mstr25 = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY holddetail.PNO1"
            mstr26 = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY surplusdetail.PNO1"
            ' Sales subtract quantity, free quantity and replacement quantity together.
            mstr27 = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY saledetail.PNO1"
            mstr28 = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )GROUP BY sampledetail.PNO1"
            mstr29 = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY transferoutdetail.PNO1"
            mstr30 = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and debitdetail.status='F' GROUP BY debitdetail.PNO1"
            ' Purchase returns are chosen by a creditno that matches a purchase sno whose sdate is
            ' in range. Each return is therefore placed by the date of the purchase it refers to,
            ' not by a date of its own.
            mstr31 = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail inner join product on purreturndetail.PNO1=Product.pno1 where (creditno in (select purchase.sno from purchase WHERE Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"
            ' Transfer-in returns follow the same rule and are tied to the transferin document
            ' through creditno.
            mstr32 = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail inner join product on tinreturndetail.PNO1=Product.pno1 where (creditno in (select transferin.sno from transferin WHERE Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"
            mstr33 = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY breakagedetail.PNO1"
            mstr34 = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) GROUP BY shortagedetail.PNO1"
            mstr35 = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"
            mstr36 = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY replaceoutdetail.PNO1"
            mstr37 = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY releasedetail.PNO1"
            ' Pack lines subtract convqty before the sign flip, so converted quantity reduces the
            ' outflow. Challan lines, in the next query, likewise net convqty out of their inflow.
            mstr38 = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY packdetail.PNO1"
            mstr39 = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY challandetail.PNO1"
            ' Sales returns are chosen through the sale they reference, so they are dated by that
            ' sale's invdate.
            mstr40 = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail inner join product on salesreturndetail.PNO1=Product.pno1 where creditno in (select sale.invno from sale WHERE Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
            mstr41 = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"
            ' Pack returns count only against packs marked convert=false.
            mstr42 = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail inner join product on packreturndetail.PNO1=Product.pno1 where creditno in (select pack.invno from pack WHERE  (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and convert=false)  and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") AND packreturndetail.status='F' GROUP BY packreturndetail.PNO1"
            ' Processing output is an inflow keyed on outPNO1, and processing input in the next
            ' query is an outflow keyed on inPNO1. Both are aliased to pno1 so they line up with
            ' the other sources. The date test on PROCESSING drops output rows that have no
            ' matching PROCESSING row, even though the join is a LEFT join.
            mstr43 = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY outPNO1"
            mstr44 = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY inPNO1"

            mstr1 = mstr22 & " Union all " & mstr23 & " Union all " & mstr24 & " Union all " & mstr25 & " Union all " & mstr26 & " Union all " & mstr27 & " Union all " & mstr28 & " Union all " & mstr29 & " Union all " & mstr30 & " Union all " & mstr31 & " Union all " & mstr32 & " Union all " & mstr33 & " Union all " & mstr34 & " Union all " & mstr35 & " Union all " & mstr36 & " Union all " & mstr37 & " Union all " & mstr38 & " Union all " & mstr39 & " Union all " & mstr40 & " Union all " & mstr41 & " Union all " & mstr42 & " Union all " & mstr43 & " Union all " & mstr44

        End If

        ' Nests the same 23 range queries two at a time inside select * wrappers, giving one
        ' derived table of every movement row in range. Only the trans <> 0 branch just below
        ' reads it; there its distinct PNO1 values decide which products get rows.
        mstring = "select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (" & mstr22 & _
                    vbCr & " UNION ALL " & vbCr & mstr23 & ")" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr24 & vbCr & " UNION ALL " & vbCr & mstr25 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr26 & vbCr & " UNION ALL " & vbCr & mstr27 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr28 & vbCr & " UNION ALL " & vbCr & mstr29 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr30 & vbCr & " UNION ALL " & vbCr & mstr31 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr32 & vbCr & " UNION ALL " & vbCr & mstr33 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr34 & vbCr & " UNION ALL " & vbCr & mstr35 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr36 & vbCr & " UNION ALL " & vbCr & mstr37 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr38 & vbCr & " UNION ALL " & vbCr & mstr39 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr40 & vbCr & " UNION ALL " & vbCr & mstr41 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr42 & vbCr & " UNION ALL " & vbCr & mstr43 & "))" & vbCr & " UNION ALL " & vbCr & _
                    "select * from (" & mstr44 & vbCr & ")"

        ' A product qualifies if any source produced a row for it, even when its quantities net to
        ' zero. Ordering by pname keeps the rows alphabetical, as in the trans = 0 list.
        If trans <> 0 Then mstr1 = "Select product.pname,Product.pno1,Product.noofcase from Product where Product.pno1 IN(select distinct PNO1 from (" & mstring & ")) order by Product.pname"

        regrs4 = Nothing
        regrs4 = New ADODB.Recordset
        ' Cursor type 3 is adOpenStatic. The row loop relies on a static cursor because
        ' RecordCount, AbsolutePosition, MoveFirst and Filter all need a cursor that knows its
        ' full row set.
        regrs4.Open(mstr1, regConObj1, 3)

        If regrs4.RecordCount > 0 Then
        Else
            ' With no products the sub shows this message and returns before the grid is sized or
            ' the form is shown, so the form is left untouched.
            MsgBox("No Transaction Found!, Exiting")
            regrs4.Close()
            regConObj1.Close()
            Exit Sub
        End If

        ' x2 tracks the grid column count. It starts at 1 for the product column and gains one per
        ' day, so after the loop it equals 1 plus the number of days.
        x1 = 0
        x2 = 1
        x3 = colm + 1
        n7 = x3
        ' year2 walks forward from cdt1, and year1 holds cdt2, so both end days get a column. For
        ' example, cdt1 = 1 Jan and cdt2 = 3 Jan give three passes: columns 1 to 3 carry those
        ' days, the grid has 4 columns and n3 = 3. If cdt2 is earlier than cdt1, no day column is
        ' added, n5 stays 0 and the day loops below do nothing.
        year2 = cdt1
        year1 = cdt2
        n1 = colm + 1
        n3 = 0
        ' The test compares full Date values, time of day included, and AddDays keeps cdt1's time.
        ' If cdt1 has a later time of day than cdt2, the last day gets no column.
        While year2 <= year1
            colm = colm + 1
            n3 = n3 + 1
            x2 = x2 + 1
            myform.MSHFlexGrid1.set_Cols(x2)
            ReDim Preserve mcaption(x2)
            ' This caption text is also the lookup key later: each product's day loop parses it
            ' back with CDate to match movement dates. Changing this format means changing that
            ' comparison too.
            mcaption(colm) = Format(year2, "dd MMM yy")
            myform.MSHFlexGrid1.set_Colwidth(colm, 1300)
            ' Alignment setting 7 is right-center, used for the numeric day columns. Setting 1,
            ' used for column 0 below, is left-center.
            myform.MSHFlexGrid1.set_ColAlignment(colm, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(colm, 7)
            year2 = year2.AddDays(1)

        End While


        ' n5 is the last day column index. temp holds one running total per grid column, indexed 0
        ' to n5 and summed over all products, and it feeds the total row.
        n5 = colm
        n7 = n7 - 1
        Dim temp(colm) As Double


        ' Two rows: the header row and the first data row. Each product adds one more row after it
        ' is filled.
        myform.MSHFlexGrid1.rows = 2

        ' colm now switches meaning to the grid's column count, which bounds the header loop.
        colm = myform.MSHFlexGrid1.get_Cols

        For mcol = 0 To colm - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, mcol, mcaption(mcol).ToString)
            ' Day columns get their width and alignment again here, except the last one, which
            ' already received them in the day loop.
            If mcol >= 1 And mcol < colm - 1 Then
                myform.MSHFlexGrid1.set_ColAlignment(mcol, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(mcol, 7)
                myform.MSHFlexGrid1.set_Colwidth(mcol, 1300)
            End If
        Next

        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_Colwidth(0, 2800)
        ' Marking row 0 as fixed keeps the captions as a header that stays apart from the data
        ' rows.
        myform.mshflexgrid1.fixedrows = 1
        myform.Show
        With myform.Label3
            ' Rebuilds Label3's font with the same name and size but bold. A System.Drawing Font
            ' cannot have its style changed in place.
            .Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        End With

        myform.Text = "PRODUCT WISE DAY WISE STOCK REPORT"
        ' The label prints cdt1 and cdt2 as dd/MM/yy. These are the column dates, not the p_Dt1
        ' and p_Dt2 text used in the queries.
        myform.Label3.Text = "PRODUCT WISE DAY WISE STOCK REPORT From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        mcol = 1

        mla1 = "purchaserate"
        mla2 = P_TPROD1
        Dim mitem() As String
        Dim mretail() As String

        mitem = Split(P_TPROD1, ",")
        mretail = Split(P_TPROD2, ",")
        rnt = 1
        mla21 = P_TPROD1

        ' Opening balance, part one: stock entered as opening quantity. It has no date test, so
        ' all of it counts as being before p_Dt1.
        Dim mstr3 As String = "select prodstockopening.PNO1,sum(quantity+quantityfree) as temp from prodstockopening inner join product on prodstockopening.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and prodstockopening.PNO1 IN(" & P_TPROD1 & ")  GROUP BY prodstockopening.PNO1"

        ' The same 23 movement queries are rebuilt with a strict test for dates before p_Dt1.
        ' Added to the opening stock, they give each product's balance at the start of the first
        ' day. For example, an opening of 40, earlier purchases of 30 and earlier sales of 20 give
        ' 40 + 30 - 20 = 50.
        mstr22 = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate < # " & p_Dt1 & "#  GROUP BY purchasedetail.PNO1"
        mstr23 = "select  creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") AND  credit.creditdate < # " & p_Dt1 & "#  and creditdetail.status='F' GROUP BY creditdetail.PNO1"
        mstr24 = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") AND  (sdate < # " & p_Dt1 & "#  ) GROUP BY transferindetail.PNO1"
        mstr25 = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#   GROUP BY holddetail.PNO1"
        mstr26 = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#  GROUP BY surplusdetail.PNO1"
        mstr27 = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") AND sale.invdate < # " & p_Dt1 & "#   GROUP BY saledetail.PNO1"
        mstr28 = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & p_Dt1 & "#  )GROUP BY sampledetail.PNO1"
        mstr29 = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#  GROUP BY transferoutdetail.PNO1"
        mstr30 = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & p_Dt1 & "#  and debitdetail.status='F' GROUP BY debitdetail.PNO1"
        mstr31 = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail inner join product on purreturndetail.PNO1=Product.pno1 where (creditno in (select purchase.sno from purchase WHERE Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & p_Dt1 & "#  )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"
        mstr32 = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail inner join product on tinreturndetail.PNO1=Product.pno1 where (creditno in (select transferin.sno from transferin WHERE Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & p_Dt1 & "#  )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"
        mstr33 = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#   GROUP BY breakagedetail.PNO1"
        mstr34 = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & p_Dt1 & "#  ) GROUP BY shortagedetail.PNO1"
        mstr35 = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & p_Dt1 & "#   and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"
        mstr36 = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#   GROUP BY replaceoutdetail.PNO1"
        mstr37 = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#  GROUP BY releasedetail.PNO1"
        mstr38 = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#   GROUP BY packdetail.PNO1"
        mstr39 = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & p_Dt1 & "#   GROUP BY challandetail.PNO1"
        mstr40 = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail inner join product on salesreturndetail.PNO1=Product.pno1 where creditno in (select sale.invno from sale WHERE Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#  ) and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
        mstr41 = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#  ) and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"
        mstr42 = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail inner join product on packreturndetail.PNO1=Product.pno1 where creditno in (select pack.invno from pack WHERE  (invdate < # " & p_Dt1 & "# ) and convert=false)  and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") AND packreturndetail.status='F' GROUP BY packreturndetail.PNO1"
        mstr43 = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY outPNO1"
        mstr44 = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY inPNO1"

        ' UNION ALL keeps duplicate rows. Two sources can return the same product and quantity,
        ' and both must count toward the sum.
        mstr1 = mstr3 & " union all " & mstr22 & " Union all " & mstr23 & " Union all " & mstr24 & " Union all " & mstr25 & " Union all " & mstr26 & " Union all " & mstr27 & " Union all " & mstr28 & " Union all " & mstr29 & " Union all " & mstr30 & " Union all " & mstr31 & " Union all " & mstr32 & " Union all " & mstr33 & " Union all " & mstr34 & " Union all " & mstr35 & " Union all " & mstr36 & " Union all " & mstr37 & " Union all " & mstr38 & " Union all " & mstr39 & " Union all " & mstr40 & " Union all " & mstr41 & " Union all " & mstr42 & " Union all " & mstr43 & " Union all " & mstr44

        regrs16 = Nothing
        regrs16 = New ADODB.Recordset
        ' regrs16 holds one row per product, with temp2 equal to its opening balance. A product
        ' with no opening stock and no earlier movement has no row here, so its first cell starts
        ' empty and the row loop reads that as 0.
        regrs16.Open("Select pno1,sum(temp) as temp2 from (" & mstr1 & ") group by pno1", regConObj1, 3)

        'open purchaseentry
        mstr22 = "select  purchase.sdate as invdate,purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY purchase.sdate,purchasedetail.PNO1"
        'add credit note
        mstr23 = "select  credit.creditdate as invdate,creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") AND  credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and creditdetail.status='F' GROUP BY credit.creditdate,creditdetail.PNO1"
        'open transferin
        mstr24 = "select transferin.sdate as invdate,transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") AND  (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) GROUP BY transferin.sdate,transferindetail.PNO1"
        '------add hold
        mstr25 = "select  hold.invdate,holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY hold.invdate,holddetail.PNO1"
        '-----surplus
        mstr26 = "select  surplus.invdate,surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY surplus.invdate,surplusdetail.PNO1"
        ' Like the queries above, sale, sample, transfer-out and the later sources now also return
        ' the document date as invdate and group by date and product. The outer query can then sum
        ' each product's net movement per day.
        mstr27 = "select sale.invdate,saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY sale.invdate,saledetail.PNO1"
        mstr28 = "select  sample.invdate,sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )GROUP BY sample.invdate,sampledetail.PNO1"
        mstr29 = "select  transferout.invdate,transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY transferout.invdate,transferoutdetail.PNO1"
        mstr30 = "select  debit.creditdate as invdate,debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and debitdetail.status='F' GROUP BY debit.creditdate,debitdetail.PNO1"
        ' Purchase returns are now joined directly to the purchase they reference and take its
        ' sdate, keeping the same dating rule as the opening query.
        mstr31 = "select  purchase.sdate as invdate,purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (purchase inner join purreturndetail on purchase.sno=purreturndetail.creditno) inner join product on purreturndetail.PNO1=Product.pno1 where Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and purreturndetail.status='F' GROUP BY purchase.sdate,purreturndetail.PNO1"
        mstr32 = "select  transferin.sdate as invdate,tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (transferin inner join tinreturndetail on transferin.sno=tinreturndetail.creditno) inner join product on tinreturndetail.PNO1=Product.pno1 where Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and tinreturndetail.status='F' GROUP BY transferin.sdate,tinreturndetail.PNO1"
        mstr33 = "select  breakage.invdate,breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY breakage.invdate,breakagedetail.PNO1"
        mstr34 = "select  shortage.invdate,shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) GROUP BY shortage.invdate,shortagedetail.PNO1"
        mstr35 = "select replacein.creditdate as invdate,replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and replaceindetail.status='F' GROUP BY replacein.creditdate,replaceindetail.PNO1"
        mstr36 = "select  replaceout.invdate,replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY replaceout.invdate,replaceoutdetail.PNO1"
        mstr37 = "select  release.invdate,releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY release.invdate,releasedetail.PNO1"
        mstr38 = "select  pack.invdate,packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY pack.invdate,packdetail.PNO1"
        'add challan
        mstr39 = "select challan.sdate as invdate,challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY challan.sdate,challandetail.PNO1"
        'open salesreturn
        mstr40 = "select  sale.invdate,salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from (sale inner join salesreturndetail on sale.invno=salesreturndetail.creditno) inner join product on salesreturndetail.PNO1=Product.pno1 where  Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and salesreturndetaiL.status='F' GROUP BY sale.invdate,salesreturndetaiL.PNO1"
        'open toutreturnsecondry
        mstr41 = "select  transferout.invdate,toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from (transferout inner join toutreturndetail on transferout.invno=toutreturndetail.creditno) inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) and toutreturndetail.status='F' GROUP BY transferout.invdate,toutreturndetail.PNO1"
        'open packreturn
        mstr42 = "select  pack.invdate,packreturndetail.PNO1,sum(quantity+quantityfree) as temp from (pack inner join packreturndetail on pack.invno=packreturndetail.creditno) inner join product on packreturndetail.PNO1=Product.pno1 where pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and pack.convert=false and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") AND packreturndetail.status='F' GROUP BY pack.invdate,packreturndetail.PNO1"
        'processing conversion
        mstr43 = "select  PROCESSING.dateofprocessing as invdate,outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY PROCESSING.dateofprocessing,outPNO1"
        mstr44 = "select  PROCESSING.dateofprocessing as invdate,inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY PROCESSING.dateofprocessing,inPNO1"

        mstr1 = mstr22 & " Union all " & mstr23 & " Union all " & mstr24 & " Union all " & mstr25 & " Union all " & mstr26 & " Union all " & mstr27 & " Union all " & mstr28 & " Union all " & mstr29 & " Union all " & mstr30 & " Union all " & mstr31 & " Union all " & mstr32 & " Union all " & mstr33 & " Union all " & mstr34 & " Union all " & mstr35 & " Union all " & mstr36 & " Union all " & mstr37 & " Union all " & mstr38 & " Union all " & mstr39 & " Union all " & mstr40 & " Union all " & mstr41 & " Union all " & mstr42 & " Union all " & mstr43 & " Union all " & mstr44

        regrs23 = Nothing
        regrs23 = New ADODB.Recordset
        ' regrs23 holds one row per product per date, with temp2 equal to that day's net movement.
        ' The row loop filters it by product and scans it once for each day column.
        regrs23.Open("Select invdate,pno1,sum(temp) as temp2 from (" & mstr1 & ") group by invdate,pno1", regConObj1, 3)

        If regrs4.RecordCount > 0 Then
            ' Rewinds the product list before the row loop. The count is already known to be
            ' nonzero at this point.
            regrs4.MoveFirst()
        End If

        rnt = 1
        n2 = n1

        ' One pass per product: write its name, put its opening balance in the first day column,
        ' then walk the day columns carrying a running balance. A new empty row is then added for
        ' the next product.
        While regrs4.EOF = False

            ' With the static cursor, AbsolutePosition is 1-based. Only the first product
            ' therefore opens the progress display, and later products call pmsProcessStatus with
            ' the handle that display returned.
            cnt = regrs4.AbsolutePosition
            cnt1 = cnt
            ' The progress caption shows cdt1 and cdt2 in their default Date-to-string form.
            mla5 = "PRODUCT WISE DAY WISE STOCK REPORT From " & cdt1 & " To " & cdt2

            If Val(cnt1) = 1 Then
                celcnt = pmsSetProcess("Please Wait !!! Preparing Report.....", mla5)
            Else
                ' A True result ends the report early. The three recordsets and the connection are
                ' closed, and the sub returns with the rows filled so far and no total row.
                If pmsProcessStatus(celcnt, "") Then
                    regrs4.Close()
                    regrs16.Close()
                    regrs23.Close()
                    regConObj1.Close()
                    Exit Sub
                End If
            End If


            mla6 = "Gathering Information....."
            ' y6 is reset to 0 first. If the read below fails, the case-mode test then treats the
            ' product as having no divisor and prints 0.
            y6 = 0

            y6 = Val(regrs4.Fields("noofcase").Value)
            myform.MSHFlexGrid1.set_TextMatrix(rnt, 0, regrs4.Fields("pname").Value)

            ' Filter narrows both recordsets to this product's rows without a new query, and
            ' RecordCount then counts only those rows. The product number is pasted unquoted, so
            ' it must be a value the filter reads as a literal.
            regrs16.Filter = "pno1=" & regrs4.Fields("pno1").Value
            regrs23.Filter = "pno1=" & regrs4.Fields("pno1").Value

            If regrs16.RecordCount > 0 Then
                ' The opening balance is placed in the first day column so the day loop can pick
                ' it up through the cell text. That cell is then overwritten with the first day's
                ' closing balance.
                myform.MSHFlexGrid1.set_TextMatrix(rnt, 1, regrs16.Fields("temp2").Value)
            End If


            n2 = n1

            While n2 <= n5
                ' y8 is the running stock in units. On the first day column, adding the cell
                ' brings in the opening balance. Later cells are still empty, so Val gives 0 and
                ' the balance just carries forward.
                y8 = y8 + Val(myform.MSHFlexGrid1.get_TextMatrix(rnt, n2))

                If regrs23.RecordCount > 0 Then
                    ' The product's daily rows are rescanned from the top for each day column. The
                    ' first row whose day matches this column is the one used.
                    regrs23.MoveFirst()
                    y9 = False

                    While regrs23.EOF = False
                        ' Both sides reduce to the day. The header is dd MMM yy text and invdate
                        ' is formatted the same way, so a time of day on invdate does not prevent
                        ' a match.
                        If CDate(myform.MSHFlexGrid1.get_TextMatrix(0, n2)) = Format(CDate(regrs23.Fields("invdate").Value), "dd MMM yy") Then
                            y9 = True
                            Exit While
                        End If

                        regrs23.MoveNext()

                    End While


                    If y9 = True Then
                        ' Case mode with movement: balance 50, movement -14 and noofcase 12 make
                        ' the cell show (50 - 14) / 12 = 3.00. y8 becomes 36 units and the column
                        ' total gains 3. With noofcase at 0 or below, the cell shows 0 and the
                        ' total is unchanged.
                        If chkval Then
                            If Val(y6) > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, Format((Val(y8) + regrs23.Fields("temp2").Value) / Val(y6), "########0.00"))
                                y8 = Val(y8) + regrs23.Fields("temp2").Value
                                temp(n2) = temp(n2) + Val(y8) / Val(y6)
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, 0)
                            End If
                        Else
                            ' Unit mode: the cell gets the balance plus the day's movement, and y8
                            ' is read back from the cell so the next day starts from what is
                            ' shown. For example, 50 and -14 give 36, and a following day with no
                            ' movement shows 36 again.
                            myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, Val(y8) + regrs23.Fields("temp2").Value)
                            y8 = Val(myform.MSHFlexGrid1.get_TextMatrix(rnt, n2))
                            temp(n2) = temp(n2) + Val(y8)

                        End If

                    Else
                        ' No movement on this day: the cell repeats the carried balance, in cases
                        ' or units, and the column total gains the same value.
                        If chkval Then
                            If Val(y6) > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, Format(Val(y8) / Val(y6), "########0.00"))
                                temp(n2) = temp(n2) + Val(y8) / Val(y6)
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, 0)
                            End If
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, Val(y8))
                            temp(n2) = temp(n2) + Val(y8)

                        End If

                    End If

                Else
                    ' The product has no movement rows at all in range, so every day column shows
                    ' its opening balance unchanged.
                    If chkval Then
                        If Val(y6) > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, Format(Val(y8) / Val(y6), "########0.00"))
                            temp(n2) = temp(n2) + Val(y8) / Val(y6)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, 0)
                        End If
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, Val(y8))
                        temp(n2) = temp(n2) + Val(y8)
                    End If

                End If

                n2 = n2 + 1
            End While

            ' The running balance is cleared so the next product starts from its own opening
            ' balance.
            y8 = 0

            ' Filters are removed so that the next product's filter starts from the full sets
            ' again.
            regrs16.Filter = ADODB.FilterGroupEnum.adFilterNone
            regrs23.Filter = ADODB.FilterGroupEnum.adFilterNone


            ' rnt takes the current row count, which is the index of the row created by the next
            ' line. The next product is written into that row.
            rnt = myform.MSHFlexGrid1.rows

            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            regrs4.MoveNext()

        End While

        ' After N products, rnt is N + 1, so y1 is the product count shown in the total caption.
        ' Row N + 1 was created for a further product and stays blank, and the totals go into
        ' another new row below it. For example, three products fill rows 1 to 3, row 4 stays
        ' blank and the totals land in row 5.
        y1 = rnt - 1
        rnt = myform.MSHFlexGrid1.rows

        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

        ' The grid's cell properties apply to the current cell, so row and col are set before each
        ' color and bold change.
        myform.MSHFlexGrid1.row = rnt
        myform.MSHFlexGrid1.col = 0

        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.cellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(rnt, 0, "TOTAL:" & CStr(Val(y1)))

        n2 = n1

        While n2 <= n5

            myform.MSHFlexGrid1.row = rnt
            myform.MSHFlexGrid1.col = n2
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.cellFontBold = True

            ' Each total is the sum over products of the values computed for display: units, or
            ' cases when chkval is set. It is shown with two decimals.
            myform.MSHFlexGrid1.set_TextMatrix(rnt, n2, Format(Val(temp(n2)), "########0.00"))
            n2 = n2 + 1

        End While



        ' One more empty row is appended below the totals.
        rnt = myform.MSHFlexGrid1.rows

        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

        ' A recordset is closed only if its State is 1 (adStateOpen), because Close on a closed
        ' recordset raises an error. The reference is then dropped. The same pattern repeats for
        ' each recordset below.
        If Not IsNothing(regrs37) Then
            If regrs37.State = 1 Then regrs37.Close()
            regrs37 = Nothing

        End If
        If Not IsNothing(regrs16) Then
            If regrs16.State = 1 Then regrs16.Close()
            regrs16 = Nothing
        End If
        If Not IsNothing(regrs23) Then
            If regrs23.State = 1 Then regrs23.Close()
            regrs23 = Nothing
        End If
        If Not IsNothing(regrs22) Then
            If regrs22.State = 1 Then regrs22.Close()
            regrs22 = Nothing
        End If
        If Not IsNothing(regrs21) Then
            If regrs21.State = 1 Then regrs21.Close()
            regrs21 = Nothing

        End If
        If Not IsNothing(regrs20) Then
            If regrs20.State = 1 Then regrs20.Close()
            regrs20 = Nothing
        End If

        If Not IsNothing(regrs4) Then
            If regrs4.State = 1 Then regrs4.Close()
            regrs4 = Nothing
        End If

        If Not IsNothing(regrs18) Then
            If regrs18.State = 1 Then regrs18.Close()
            regrs18 = Nothing
        End If
        If Not IsNothing(regrs17) Then
            If regrs17.State = 1 Then regrs17.Close()
            regrs17 = Nothing

        End If
        If Not IsNothing(regrs25) Then
            If regrs25.State = 1 Then regrs25.Close()
            regrs25 = Nothing
        End If
        If Not IsNothing(regrs24) Then
            If regrs24.State = 1 Then regrs24.Close()
            regrs24 = Nothing
        End If

        If Not IsNothing(regrs19) Then
            If regrs19.State = 1 Then regrs19.Close()
            regrs19 = Nothing
        End If

        If Not IsNothing(regrs12) Then
            If regrs12.State = 1 Then regrs12.Close()
            regrs12 = Nothing
        End If
        If Not IsNothing(regrs11) Then
            If regrs11.State = 1 Then regrs11.Close()
            regrs11 = Nothing

        End If
        If Not IsNothing(regrs15) Then
            If regrs15.State = 1 Then regrs15.Close()
            regrs15 = Nothing
        End If
        If Not IsNothing(regrs14) Then
            If regrs14.State = 1 Then regrs14.Close()
            regrs14 = Nothing
        End If

        If Not IsNothing(regrs13) Then
            If regrs13.State = 1 Then regrs13.Close()
            regrs13 = Nothing
        End If
        If Not IsNothing(regrs10) Then
            If regrs10.State = 1 Then regrs10.Close()
            regrs10 = Nothing

        End If
        If Not IsNothing(regrs9) Then
            If regrs9.State = 1 Then regrs9.Close()
            regrs9 = Nothing
        End If
        If Not IsNothing(regrs8) Then
            If regrs8.State = 1 Then regrs8.Close()
            regrs8 = Nothing
        End If

        If Not IsNothing(regrs7) Then
            If regrs7.State = 1 Then regrs7.Close()
            regrs7 = Nothing
        End If
        If Not IsNothing(regrs6) Then
            If regrs6.State = 1 Then regrs6.Close()
            regrs6 = Nothing

        End If
        If Not IsNothing(regrs5) Then
            If regrs5.State = 1 Then regrs5.Close()
            regrs5 = Nothing

        End If
        ' This clears only this sub's copy of the form reference, which was passed ByVal. The
        ' caller's reference and the displayed form are not affected.
        myform = Nothing
        If Not IsNothing(regrs3) Then
            If regrs3.State = 1 Then regrs3.Close()
            regrs3 = Nothing
        End If


        ' Closes the progress display that the first product row opened, using the handle returned
        ' by pmsSetProcess.
        pmsCloseProcess(celcnt)

        ' The connection is closed only after the open recordsets above have been closed.
        regConObj1.Close()

        regrs2 = Nothing
        regrs3 = Nothing

        regrs4 = Nothing
        regrs5 = Nothing
        regrs6 = Nothing
        regrs7 = Nothing
        regrs8 = Nothing
        regrs9 = Nothing
        regrs10 = Nothing
        regrs11 = Nothing
        regrs12 = Nothing
        regrs13 = Nothing
        regrs14 = Nothing
        regrs15 = Nothing
        regrs16 = Nothing
        regrs17 = Nothing
        regrs18 = Nothing
        regrs19 = Nothing
        regrs20 = Nothing
        regrs21 = Nothing
        regrs22 = Nothing
        regrs23 = Nothing
        regrs24 = Nothing
        regrs25 = Nothing
        regrs37 = Nothing

        ' Forces a garbage collection, so the runtime wrappers of the ADODB objects released above
        ' can be reclaimed now rather than at some later collection.
        System.GC.Collect()

    End Sub

End Class
