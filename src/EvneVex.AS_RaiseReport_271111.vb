' Builds a product-and-MRP net sale report, grouped by salesman, party or headquarters district,
' into the grid of the form passed in, for a date range and a list of codes. Three Access SQL
' texts are assembled: a main aggregate over sale and/or transfer-out lines, an invoice-count
' query, and a returns query over sales return, credit and transfer-out return lines. All three
' open as static recordsets on one connection. The main recordset is walked in order while the
' other two are filtered per row by group, product name and MRP. Group and grand totals build up
' in local doubles and are written as bold rows.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex

    ''' <summary>
    ''' myform is used late-bound and must expose MSHFlexGrid1 and Label3. ReportFor picks the
    ''' grouping key: 1 salesman, 2 party, 3 district. DataFrom picks the source: 1 sale, 2
    ''' transfer-out, any other value both. ItemCode is pasted inside an SQL In ( ) list, so it must
    ''' already be a comma-separated list of key values written as the key column expects. cdt1 and
    ''' cdt2 bound the date filter inclusively through Between. isGroup adds group heading, subtotal
    ''' and grand-total rows.
    ''' </summary>
    Private Sub AS_RaiseReport_271111(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal ItemCode As String, ByVal isGroup As Boolean, ByVal DataFrom As Integer, ByVal ReportFor As Integer, ByVal loginoperator As String)
        ' From here on a runtime error is skipped and execution resumes at the next statement. A
        ' failed connection, query or grid call therefore does not stop the method, and what the
        ' grid ends up showing depends on which statements actually ran.
        On Error Resume Next
        Dim xerr As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        ' The options value -1 is ADO's unspecified option, which leaves the open synchronous, so
        ' the recordsets below can use the connection straight away.
        cn.Open(constring,,, -1)

        'Report Writing
        Dim xType As Object, s As Object, xvargnd As Object
        ' rst will hold the returns rows, rs the invoice counts and rsp the main sale rows. All
        ' three are late-bound Objects, so every field access below is resolved at run time.
        Dim rs As Object, rst As Object, rsp As Object

        ' Clears any earlier report from the grid before the header layout is rebuilt below.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim rntitle As String, monthname As String
        rntitle = ""

        If xType = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rebuilds the label font from its current name and size with only the bold style applied.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.Size), FontStyle.Bold)
        ' monthname has not been assigned yet, so the source tag is empty in this first text. The
        ' label is written again once DataFrom has chosen the source tag.
        myform.Label3.Text = rntitle & " " & monthname & " From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "SM-HQ-PY WISE NET SALE RPT"
        Dim i1 As Integer, x2 As Integer
        With myform.MSHFlexGrid1
            ' Twenty columns, indexes 0 to 19, one per heading set below. The per-row code and
            ' every total row address these indexes directly, so adding or moving a column means
            ' renumbering all of them.
            .set_Cols(20)
            .Rows = 0

            .Rows = .Rows + 1

            .set_TextMatrix(.Rows - 1, 0, "PRODUCT")
            .set_ColWidth(0, 3000)
            ' Alignment 1 is left-centre, used for the product name; every numeric column below
            ' uses 7, right-centre. Column widths are in twips.
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)

            .set_TextMatrix(.Rows - 1, 1, "QTY")
            .set_ColWidth(1, 800)
            .set_ColAlignment(1, 7)
            .set_ColAlignmentFixed(1, 7)

            .set_TextMatrix(.Rows - 1, 2, "FREE")
            .set_ColWidth(2, 800)
            .set_ColAlignment(2, 7)
            .set_ColAlignmentFixed(2, 7)

            .set_TextMatrix(.Rows - 1, 3, "MRP")
            .set_ColWidth(3, 1000)
            .set_ColAlignment(3, 7)
            .set_ColAlignmentFixed(3, 7)

            .set_TextMatrix(.Rows - 1, 4, "SALE AMT")
            .set_ColWidth(4, 1500)
            .set_ColAlignment(4, 7)
            .set_ColAlignmentFixed(4, 7)

            .set_TextMatrix(.Rows - 1, 5, "DISC1 AMT")
            .set_ColWidth(5, 1500)
            .set_ColAlignment(5, 7)
            .set_ColAlignmentFixed(5, 7)

            .set_TextMatrix(.Rows - 1, 6, "DISC1 %")
            .set_ColWidth(6, 1000)
            .set_ColAlignment(6, 7)
            .set_ColAlignmentFixed(6, 7)

            .set_TextMatrix(.Rows - 1, 7, "DISC2 AMT")
            .set_ColWidth(7, 1200)
            .set_ColAlignment(7, 7)
            .set_ColAlignmentFixed(7, 7)

            .set_TextMatrix(.Rows - 1, 8, "DISC2 %")
            .set_ColWidth(8, 1000)
            .set_ColAlignment(8, 7)
            .set_ColAlignmentFixed(8, 7)

            .set_TextMatrix(.Rows - 1, 9, "OTHER DISC")
            .set_ColWidth(9, 1200)
            .set_ColAlignment(9, 7)
            .set_ColAlignmentFixed(9, 7)

            .set_TextMatrix(.Rows - 1, 10, "NET AMT")
            .set_ColWidth(10, 1500)
            .set_ColAlignment(10, 7)
            .set_ColAlignmentFixed(10, 7)

            .set_TextMatrix(.Rows - 1, 11, "CASE")
            .set_ColWidth(11, 900)
            .set_ColAlignment(11, 7)
            .set_ColAlignmentFixed(11, 7)

            .set_TextMatrix(.Rows - 1, 12, "WEIGHT")
            .set_ColWidth(12, 1000)
            .set_ColAlignment(12, 7)
            .set_ColAlignmentFixed(12, 7)

            .set_TextMatrix(.Rows - 1, 13, "NO OF BILL")
            .set_ColWidth(13, 1300)
            .set_ColAlignment(13, 7)
            .set_ColAlignmentFixed(13, 7)

            .set_TextMatrix(.Rows - 1, 14, "PROFIT AMT")
            .set_ColWidth(14, 1500)
            .set_ColAlignment(14, 7)
            .set_ColAlignmentFixed(14, 7)

            .set_TextMatrix(.Rows - 1, 15, "PROFIT %")
            .set_ColWidth(15, 1200)
            .set_ColAlignment(15, 7)
            .set_ColAlignmentFixed(15, 7)

            .set_TextMatrix(.Rows - 1, 16, "SR QTY")
            .set_ColWidth(16, 900)
            .set_ColAlignment(16, 7)
            .set_ColAlignmentFixed(16, 7)

            .set_TextMatrix(.Rows - 1, 17, "SR AMT")
            .set_ColWidth(17, 1300)
            .set_ColAlignment(17, 7)
            .set_ColAlignmentFixed(17, 7)

            .set_TextMatrix(.Rows - 1, 18, "S Vs SR%")
            .set_ColWidth(18, 1000)
            .set_ColAlignment(18, 7)
            .set_ColAlignmentFixed(18, 7)

            .set_TextMatrix(.Rows - 1, 19, "NET SALE AMT")
            .set_ColWidth(19, 1600)
            .set_ColAlignment(19, 7)
            .set_ColAlignmentFixed(19, 7)

            ' In grouped mode an empty spacer row follows the header row. This is why the cursor
            ' is placed on row 2 rather than row 1 at the end.
            If isGroup = True Then
                .Rows = .Rows + 1
            End If
        End With
        ' by and bz hold the sale and transfer-out detail queries. cd, ce and cf hold the three
        ' returns sources, and cb their union. cg and ch hold the invoice-count queries.
        Dim by As String, bz As String, cb As String, cd As String, ce As String, cf As String
        Dim cg As String, ch As String
        cg = ""
        ch = ""

        Dim xGC As String
        ' Grouped output must arrive sorted by group name first. The row loop starts a new group
        ' only when GroupName differs from the previous row's value, so unsorted groups would
        ' split into repeated headings.
        If isGroup = True Then
            xGC = " order by groupname,pname,mrp"
        Else
            xGC = " order by pname,mrp"
        End If

        Dim xcept As String, xbatch As String, xbatch2 As String, xOption As String, xoption2 As String, xOption3 As String, xOption4 As String
        xcept = " iif([transferoutdetail].[batchtoprint]='',trim(str([transferoutdetail].[discountper]))+'+0',[transferoutdetail].[batchtoprint]) "
        xbatch = "xBatchToPrint"
        xOption = xcept
        ' batchtoprint is expected to hold two discount percentages joined by '+', such as "5+2".
        ' When it has no '+' or is null, the line's discountper is used with "+0" appended, so the
        ' split below always finds a separator.
        xoption2 = ", iif(instr([saledetail].[batchtoprint], '+') = 0 OR [saledetail].[batchtoprint] IS NULL, trim(str([saledetail].[discountper])) + '+0', [saledetail].[batchtoprint]) AS xBatchToPrint, "
        xOption3 = ", iif(instr([transferoutdetail].[batchtoprint], '+') = 0 OR [transferoutdetail].[batchtoprint] IS NULL, trim(str([transferoutdetail].[discountper])) + '+0', [transferoutdetail].[batchtoprint]) AS xBatchToPrint, "
        ' LeftSide and RightSide are the text before and after the '+'. Dis1Amt takes LeftSide
        ' percent of SaleAmt, and Dis2Amt takes RightSide percent of what remains. Example:
        ' SaleAmt 1000 with "5+2" gives Dis1Amt 50 and Dis2Amt (1000-50)*2/100 = 19. Access lets
        ' later expressions in the same SELECT refer to these aliases.
        xbatch2 = xoption2 & " mid(xBatchToPrint,1,instr(xBatchToPrint,'+')-1) as LeftSide, mid(xBatchToPrint,instr(xBatchToPrint,'+')+1,len(xBatchToPrint)) as RightSide, (saleamt*leftside/100) as Dis1Amt, (saleamt-Dis1Amt)*RightSide/100 as Dis2Amt"
        xOption4 = xOption3 & " mid(xBatchToPrint,1,instr(xBatchToPrint,'+')-1) as LeftSide, mid(xBatchToPrint,instr(xBatchToPrint,'+')+1,len(xBatchToPrint)) as RightSide, (saleamt*leftside/100) as Dis1Amt, (saleamt-Dis1Amt)*RightSide/100 as Dis2Amt"

        Dim xcase As String, yCase As String
        ' Cases divides total units, paid plus free, by units per case, and gives 0 when noofcase
        ' is not positive to avoid dividing by zero. Example: 40 sold plus 8 free at 12 per case
        ' gives 4 cases. Weight is total units times the product's unit weight.
        xcase = "  iif([product].[noofcase] > 0,SUM([saledetail].[quantity]+[Saledetail].[freequantity])/[product].[noofcase],0) as Cases,SUM([saledetail].[quantity]+[Saledetail].[freequantity])*[product].[weight] as Weight "
        yCase = "  iif([product].[noofcase] > 0,SUM([transferoutdetail].[quantity]+[transferoutdetail].[freequantity])/[product].[noofcase],0) as Cases,SUM([transferoutdetail].[quantity]+[transferoutdetail].[freequantity])*[product].[weight] as Weight "

        ' The salesman grouping joins party on the invoice's salespersonno and filters on the same
        ' column, so GroupName is the salesman's name, or BLANK when no party row matches.
        If ReportFor = 1 Then 'sm
            ' The GROUP BY also splits on batchtoprint, discountper and both net rates, so each
            ' discount scheme and rate pair is its own inner row; the outer query merges them per
            ' product and MRP. ProfitAmt is units times (sale net rate minus purchase net rate).
            ' Example: 10 sold plus 2 free, sale net 9, purchase net 7 gives 12*9-12*7 = 24, and
            ' OrgSaleAmount 108.
            by = "SELECT [product].[pname], [saledetail].[mrp], Sum([saledetail].[quantity]) AS TotQty,  Sum([saledetail].[freequantity]) AS FreeQty, Sum([saledetail].[quantity]*[saledetail].[rate]) AS SaleAmt " & xbatch2 & ", Sum([saledetail].[quantity]*[saledetail].[rate]-[saledetail].[discount]) AS NetAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis, IIf([party].[pname] Is Null,'BLANK',[party].[pname]) AS GroupName, " & xcase & ",  [saledetail].[NetRate] AS SaleNetRate, [stock].[netrate] AS PurchaseNetRate, (TotQty+FreeQty)*SaleNetRate-(TotQty+FreeQty)*PurchaseNetRate as ProfitAmt,  (TotQty+FreeQty)*SaleNetRate as OrgSaleAmount FROM ((sale INNER JOIN saledetail ON [sale].[invno] = [saledetail].[invno]) LEFT JOIN party ON [sale].[salespersonno] = [party].[pcode]) INNER JOIN (product INNER JOIN stock ON [product].[pno1] = [stock].[pno1]) ON ([saledetail].[pno1] = [product].[pno1]) AND ([saledetail].[batchno] = [stock].[batchno]) WHERE ((([sale].[invdate]) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#) AND (([sale].[salespersonno]) In (" & ItemCode & "))) GROUP BY [product].[pname], [saledetail].[mrp], [saledetail].[batchtoprint], [party].[pname],[product].[noofcase], [product].[Weight], [saledetail].[discountper], [saledetail].[NetRate], [stock].[netrate]"
            ' Same shape as the sale query but over transferout and transferoutdetail. It produces
            ' the same column names so the two can be combined with union all.
            bz = "SELECT [product].[pname], [transferoutdetail].[mrp], Sum([transferoutdetail].[quantity]) AS TotQty,  Sum([transferoutdetail].[freequantity]) AS FreeQty, Sum([transferoutdetail].[quantity]*[transferoutdetail].[rate]) AS SaleAmt " & xOption4 & ", Sum([transferoutdetail].[quantity]*[transferoutdetail].[rate]-[transferoutdetail].[discount]) AS NetAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis, IIf([party].[pname] Is Null,'BLANK',[party].[pname]) AS GroupName, " & yCase & ",  [transferoutdetail].[NetRate] AS SaleNetRate, [stock].[netrate] AS PurchaseNetRate, (TotQty+FreeQty)*SaleNetRate-(TotQty+FreeQty)*PurchaseNetRate as ProfitAmt,  (TotQty+FreeQty)*SaleNetRate as OrgSaleAmount FROM ((transferout INNER JOIN transferoutdetail ON [transferout].[invno] = [transferoutdetail].[invno]) LEFT JOIN party ON [transferout].[salespersonno] = [party].[pcode]) INNER JOIN (product INNER JOIN stock ON [product].[pno1]= [stock].[pno1]) ON ([transferoutdetail].[pno1]= [product].[pno1]) AND ([transferoutdetail].[batchno]= [stock].[batchno]) WHERE ((([transferout].[invdate]) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#) AND (([transferout].[salespersonno]) In (" & ItemCode & "))) GROUP BY [product].[pname], [transferoutdetail].[mrp], [transferoutdetail].[batchtoprint], [party].[pname], [product].[noofcase], [product].[Weight], [transferoutdetail].[discountper], [transferoutdetail].[NetRate], [stock].[netrate]"

            ' Sales return lines are tied to a sale by matching their creditno to the sale's invno
            ' and are filtered by that sale's date. Credit lines are filtered by the credit note's
            ' own date, and transfer-out returns by the transfer-out date. CreditAmt1 is the
            ' return amount less its discount.
            cd = "SELECT Sum(salesreturndetail.quantity+salesreturndetail.quantityfree) AS CreditQty, Sum(salesreturndetail.amount) AS CreditAmt,Sum(salesreturndetail.amount-salesreturndetail.discount) AS CreditAmt1, salesreturndetail.mrp, [product].[pname], iif(party.pname is null,'BLANK',party.pname) AS GroupName FROM ((sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) INNER JOIN product ON salesreturndetail.pno1 = [product].[pno1]) LEFT JOIN party ON sale.salespersonno = party.pcode where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  sale.salespersonno in (" & ItemCode & ") GROUP BY salesreturndetail.mrp, [product].[pname], party.pname"
            ce = "SELECT Sum(creditdetail.quantity+creditdetail.quantityfree) AS CreditQty, Sum(creditdetail.amount) AS CreditAmt,Sum(creditdetail.amount-creditdetail.discount) AS CreditAmt1, creditdetail.mrp, [product].[pname], iif(party.pname is null,'BLANK',party.pname) AS GroupName FROM ((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN product ON creditdetail.pno1 = [product].[pno1]) LEFT JOIN party ON credit.salespersonno = party.pcode where credit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  credit.salespersonno in (" & ItemCode & ") GROUP BY creditdetail.mrp, [product].[pname], party.pname"
            cf = "SELECT Sum(toutReturnDetail.quantity+toutReturnDetail.quantityfree) AS CreditQty, Sum(toutReturnDetail.amount) AS CreditAmt,Sum(toutReturnDetail.amount-toutReturnDetail.discount) AS CreditAmt1, toutReturnDetail.mrp, [product].[pname], iif(party.pname is null,'BLANK',party.pname) AS GroupName FROM ((transferout INNER JOIN toutReturnDetail ON transferout.invno= toutReturnDetail.creditno) INNER JOIN product ON toutReturnDetail.pno1 = [product].[pno1]) LEFT JOIN party ON transferout.salespersonno = party.pcode where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  transferout.salespersonno in (" & ItemCode & ") GROUP BY toutReturnDetail.mrp, [product].[pname], party.pname"

            'invoice count per group
            cg = " SELECT Count(saledetail.invno) AS totInv, IIF(party.pname IS NULL,'BLANK', party.pname) AS GroupName, [product].[pname], party.pcode, [product].[pno1],[SALEDETAIL].[mrp] FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = [product].[pno1] where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and sale.salespersonno in (" & ItemCode & ") GROUP BY party.pname, [product].[pname], party.pcode, [product].[pno1],saledetail.mrp"
            ' cg above and ch here count detail lines, not distinct invoices. An invoice with two
            ' lines for the same product and MRP adds 2 to totInv.
            ch = " SELECT Count(transferoutdetail.invno) AS totInv, IIF(party.pname IS NULL,'BLANK', party.pname) AS GroupName, [product].[pname], party.pcode, [product].[pno1],transferoutdetail.mrp FROM ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.salespersonno = party.pcode) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1] where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and transferout.salespersonno in (" & ItemCode & ") GROUP BY party.pname, [product].[pname], party.pcode, [product].[pno1],transferoutdetail.mrp"

            ' The title gets a suffix only in grouped mode. It is combined with the source tag and
            ' dates when the label is written again later.
            rntitle = "Salesman's MRP Wise Net Sale Report " & IIf(isGroup = True, "(Group by SM)", "")
        ElseIf ReportFor = 2 Then 'party
            ' The party grouping uses the invoice's pcode both to join party and to filter against
            ' ItemCode.
            by = "SELECT [product].[pname], [saledetail].[mrp], Sum([saledetail].[quantity]) AS TotQty,  Sum([saledetail].[freequantity]) AS FreeQty, Sum([saledetail].[quantity]*[saledetail].[rate]) AS SaleAmt " & xbatch2 & ", Sum([saledetail].[quantity]*[saledetail].[rate]-[saledetail].[discount]) AS NetAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis, IIf([party].[pname] Is Null,'BLANK',[party].[pname]) AS GroupName, " & xcase & ",  [saledetail].[NetRate] AS SaleNetRate, [stock].[netrate] AS PurchaseNetRate, (TotQty+FreeQty)*SaleNetRate-(TotQty+FreeQty)*PurchaseNetRate as ProfitAmt,  (TotQty+FreeQty)*SaleNetRate as OrgSaleAmount FROM ((sale INNER JOIN saledetail ON [sale].[invno] = [saledetail].[invno]) LEFT JOIN party ON [sale].[pcode] = [party].[pcode]) INNER JOIN (product INNER JOIN stock ON [product].[pno1] = [stock].[pno1]) ON ([saledetail].[pno1] = [product].[pno1]) AND ([saledetail].[batchno] = [stock].[batchno]) WHERE ((([sale].[invdate]) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#) AND (([sale].[pcode]) In (" & ItemCode & "))) GROUP BY [product].[pname], [saledetail].[mrp], [saledetail].[batchtoprint], [party].[pname],[product].[noofcase], [product].[Weight], [saledetail].[discountper], [saledetail].[NetRate], [stock].[netrate]"
            bz = "SELECT [product].[pname], [transferoutdetail].[mrp], Sum([transferoutdetail].[quantity]) AS TotQty,  Sum([transferoutdetail].[freequantity]) AS FreeQty, Sum([transferoutdetail].[quantity]*[transferoutdetail].[rate]) AS SaleAmt " & xOption4 & ", Sum([transferoutdetail].[quantity]*[transferoutdetail].[rate]-[transferoutdetail].[discount]) AS NetAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis, IIf([party].[pname] Is Null,'BLANK',[party].[pname]) AS GroupName, " & yCase & ",  [transferoutdetail].[NetRate] AS SaleNetRate, [stock].[netrate] AS PurchaseNetRate, (TotQty+FreeQty)*SaleNetRate-(TotQty+FreeQty)*PurchaseNetRate as ProfitAmt,  (TotQty+FreeQty)*SaleNetRate as OrgSaleAmount FROM ((transferout INNER JOIN transferoutdetail ON [transferout].[invno] = [transferoutdetail].[invno]) LEFT JOIN party ON [transferout].[pcode] = [party].[pcode]) INNER JOIN (product INNER JOIN stock ON [product].[pno1]= [stock].[pno1]) ON ([transferoutdetail].[pno1]= [product].[pno1]) AND ([transferoutdetail].[batchno]= [stock].[batchno]) WHERE ((([transferout].[invdate]) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#) AND (([transferout].[pcode]) In (" & ItemCode & "))) GROUP BY [product].[pname], [transferoutdetail].[mrp], [transferoutdetail].[batchtoprint], [party].[pname], [product].[noofcase], [product].[Weight], [transferoutdetail].[discountper], [transferoutdetail].[NetRate], [stock].[netrate]"

            ' Party variant of the three returns sources. Each is keyed and filtered on pcode of
            ' the sale, credit note or transfer-out it belongs to.
            cd = "SELECT Sum(salesreturndetail.quantity+salesreturndetail.quantityfree) AS CreditQty, Sum(salesreturndetail.amount) AS CreditAmt, Sum(salesreturndetail.amount-salesreturndetail.discount) AS CreditAmt1,salesreturndetail.mrp, [product].[pname], iif(party.pname is null,'BLANK',party.pname) AS GroupName FROM ((sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) INNER JOIN product ON salesreturndetail.pno1 = [product].[pno1]) LEFT JOIN party ON sale.pcode = party.pcode where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  sale.pcode in (" & ItemCode & ") GROUP BY salesreturndetail.mrp, [product].[pname], party.pname"
            ce = "SELECT Sum(creditdetail.quantity+creditdetail.quantityfree) AS CreditQty, Sum(creditdetail.amount) AS CreditAmt,Sum(creditdetail.amount-creditdetail.discount) AS CreditAmt1, creditdetail.mrp, [product].[pname], iif(party.pname is null,'BLANK',party.pname) AS GroupName FROM ((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN product ON creditdetail.pno1 = [product].[pno1]) LEFT JOIN party ON credit.pcode = party.pcode where credit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  credit.pcode in (" & ItemCode & ") GROUP BY creditdetail.mrp, [product].[pname], party.pname"
            cf = "SELECT Sum(toutReturnDetail.quantity+toutReturnDetail.quantityfree) AS CreditQty, Sum(toutReturnDetail.amount) AS CreditAmt,Sum(toutReturnDetail.amount-toutReturnDetail.discount) AS CreditAmt1, toutReturnDetail.mrp, [product].[pname], iif(party.pname is null,'BLANK',party.pname) AS GroupName FROM ((transferout INNER JOIN toutReturnDetail ON transferout.invno= toutReturnDetail.creditno) INNER JOIN product ON toutReturnDetail.pno1 = [product].[pno1]) LEFT JOIN party ON transferout.pcode = party.pcode where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  transferout.pcode in (" & ItemCode & ") GROUP BY toutReturnDetail.mrp, [product].[pname], party.pname"

            'invoice count per group
            cg = " SELECT Count(saledetail.invno) AS totInv, IIF(party.pname IS NULL,'BLANK', party.pname) AS GroupName, [product].[pname], party.pcode, [product].[pno1],saledetail.mrp FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) INNER JOIN product ON saledetail.pno1 = [product].[pno1] where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and sale.pcode in (" & ItemCode & ") GROUP BY party.pname, [product].[pname], party.pcode, [product].[pno1],saledetail.mrp"
            ' Party variant of the transfer-out invoice-line count. It is grouped on the same
            ' group name, product and MRP as the main query, so per-row filtering can find it.
            ch = " SELECT Count(transferoutdetail.invno) AS totInv, IIF(party.pname IS NULL,'BLANK', party.pname) AS GroupName, [product].[pname], party.pcode, [product].[pno1],transferoutdetail.mrp FROM ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode= party.pcode) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1] where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and transferout.pcode in (" & ItemCode & ") GROUP BY party.pname, [product].[pname], party.pcode, [product].[pno1],transferoutdetail.mrp"
            rntitle = "Party's MRP Wise Net Sale Report " & IIf(isGroup = True, "(Group by Party)", "")
        ElseIf ReportFor = 3 Then 'hqtr
            ' The district grouping reaches the district through the party's partydistrict. The
            ' filter is on party.partydistrict, so invoices whose party has no district code do
            ' not appear. GroupName is BLANK only when the district number has no name row.
            by = "SELECT [product].[pname], [saledetail].[mrp], Sum([saledetail].[quantity]) AS TotQty,  Sum([saledetail].[freequantity]) AS FreeQty, Sum([saledetail].[quantity]*[saledetail].[rate]) AS SaleAmt " & xbatch2 & ", Sum([saledetail].[quantity]*[saledetail].[rate]-[saledetail].[discount]) AS NetAmt, sum(saledetail.discountrs+saledetail.disfornet) as ODis,IIf([district].[districtname] Is Null,'BLANK',[district].[districtname]) AS GroupName, " & xcase & ",  [saledetail].[NetRate] AS SaleNetRate, [stock].[netrate] AS PurchaseNetRate, (TotQty+FreeQty)*SaleNetRate-(TotQty+FreeQty)*PurchaseNetRate as ProfitAmt,  (TotQty+FreeQty)*SaleNetRate as OrgSaleAmount FROM (((sale INNER JOIN saledetail ON [sale].[invno] = [saledetail].[invno]) LEFT JOIN party ON [sale].[pcode] = [party].[pcode]) INNER JOIN (product INNER JOIN stock ON [product].[pno1] = [stock].[pno1]) ON ([saledetail].[batchno] = [stock].[batchno]) AND ([saledetail].[pno1] = [product].[pno1])) LEFT JOIN district ON [party].[partydistrict] = [district].[districtno]  WHERE ((([sale].[invdate]) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#) AND (([party].[partydistrict]) In (" & ItemCode & "))) GROUP BY [product].[pname], [saledetail].[mrp], [saledetail].[batchtoprint], [district].[districtname],[product].[noofcase], [product].[Weight], [saledetail].[discountper], [saledetail].[NetRate], [stock].[netrate]"
            bz = "SELECT [product].[pname], [transferoutdetail].[mrp], Sum([transferoutdetail].[quantity]) AS TotQty,  Sum([transferoutdetail].[freequantity]) AS FreeQty, Sum([transferoutdetail].[quantity]*[transferoutdetail].[rate]) AS SaleAmt " & xOption4 & ", Sum([transferoutdetail].[quantity]*[transferoutdetail].[rate]-[transferoutdetail].[discount]) AS NetAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis, IIf([district].[districtname] Is Null,'BLANK',[district].[districtname]) AS GroupName, " & yCase & ",  [transferoutdetail].[NetRate] AS SaleNetRate, [stock].[netrate] AS PurchaseNetRate, (TotQty+FreeQty)*SaleNetRate-(TotQty+FreeQty)*PurchaseNetRate as ProfitAmt,  (TotQty+FreeQty)*SaleNetRate as OrgSaleAmount FROM (((transferout INNER JOIN transferoutdetail ON [transferout].[invno] = [transferoutdetail].[invno]) LEFT JOIN party ON [transferout].[pcode] = [party].[pcode]) INNER JOIN (product INNER JOIN stock ON [product].[pno1] = [stock].[pno1]) ON ([transferoutdetail].[batchno] = [stock].[batchno]) AND ([transferoutdetail].[pno1] = [product].[pno1])) LEFT JOIN district ON [party].[partydistrict] = [district].[districtno]  WHERE ((([transferout].[invdate]) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#) AND (([party].[partydistrict]) In (" & ItemCode & "))) GROUP BY [product].[pname], [transferoutdetail].[mrp], [transferoutdetail].[batchtoprint], [district].[districtname], [product].[noofcase], [product].[Weight], [transferoutdetail].[discountper], [transferoutdetail].[NetRate], [stock].[netrate]"

            ' District variant of the returns sources, joined through party to district in the
            ' same way as the sale query.
            cd = "SELECT Sum(salesreturndetail.quantity+salesreturndetail.quantityfree) AS CreditQty, Sum(salesreturndetail.amount) AS CreditAmt,Sum(salesreturndetail.amount-salesreturndetail.discount) AS CreditAmt1, salesreturndetail.mrp, [product].[pname], iif(district.districtname is null,'BLANK',district.districtname) AS GroupName FROM (((sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) INNER JOIN product ON salesreturndetail.pno1 = [product].[pno1]) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  party.partydistrict in (" & ItemCode & ") GROUP BY salesreturndetail.mrp, [product].[pname], district.districtname"
            ce = "SELECT Sum(creditdetail.quantity+creditdetail.quantityfree) AS CreditQty, Sum(creditdetail.amount) AS CreditAmt,Sum(creditdetail.amount-creditdetail.discount) AS CreditAmt1, creditdetail.mrp, [product].[pname], iif(district.districtname is null,'BLANK',district.districtname) AS GroupName FROM (((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN product ON creditdetail.pno1 = [product].[pno1]) LEFT JOIN party ON credit.pcode = party.pcode) left join district on party.partydistrict=district.districtno where credit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  party.partydistrict in (" & ItemCode & ") GROUP BY creditdetail.mrp, [product].[pname], district.districtname"
            cf = "SELECT Sum(toutReturnDetail.quantity+toutReturnDetail.quantityfree) AS CreditQty, Sum(toutReturnDetail.amount) AS CreditAmt,Sum(toutReturnDetail.amount-toutReturnDetail.discount) AS CreditAmt1, toutReturnDetail.mrp, [product].[pname], iif(district.districtname is null,'BLANK',district.districtname) AS GroupName FROM (((transferout INNER JOIN toutReturnDetail ON transferout.invno= toutReturnDetail.creditno) INNER JOIN product ON toutReturnDetail.pno1 = [product].[pno1]) LEFT JOIN party ON transferout.pcode = party.pcode) left join district on party.partydistrict=district.districtno where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  party.partydistrict in (" & ItemCode & ") GROUP BY toutReturnDetail.mrp, [product].[pname], district.districtname"

            'invoice count per group
            cg = " SELECT Count(saledetail.invno) AS totInv, IIF(district.districtname IS NULL,'BLANK', district.districtname) AS GroupName, [product].[pname], district.districtno, [product].[pno1],saledetail.mrp FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) left join district on party.partydistrict=district.districtno where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and party.partydistrict in (" & ItemCode & ") GROUP BY district.districtname, [product].[pname], district.districtno, [product].[pno1],saledetail.mrp"
            ch = " SELECT Count(transferoutdetail.invno) AS totInv, IIF(district.districtname IS NULL,'BLANK', district.districtname) AS GroupName, [product].[pname], district.districtno, [product].[pno1],transferoutdetail.mrp FROM (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode= party.pcode) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) left join district on party.partydistrict=district.districtno where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and party.partydistrict in (" & ItemCode & ") GROUP BY district.districtname, [product].[pname], district.districtno, [product].[pno1],transferoutdetail.mrp"
            ' Only ReportFor values 1, 2 and 3 assign query text; any other value leaves every
            ' query string unassigned.
            rntitle = "HQTR's MRP Wise Net Sale Report " & IIf(isGroup = True, "(Group by Hqtr)", "")
        End If

        Dim sit As String, szCondition1 As String, xgrp As String, xfield As String, xOrderBy As String
        Dim cby As String, cbz As String
        sit = ""
        ' szCondition1 and xfield put groupname into the outer select lists only in grouped mode.
        ' xOrderBy and sit hold the matching GROUP BY clauses, so the outer queries aggregate per
        ' group, product and MRP, or per product and MRP.
        If isGroup = True Then
            szCondition1 = " groupname , "
            xfield = " groupname , "
            xOrderBy = " Group by groupname,pname,mrp "
            sit = " group by groupname,pname,mrp "
        Else
            szCondition1 = ""
            xfield = " "
            xOrderBy = " Group by pname,mrp "
            sit = " group by pname,mrp "
        End If

        ' The outer query adds up the inner rows per key. The Format calls return text with two
        ' decimals, so xsaleAmt, SaleAmt, Dis1Amt, Dis2Amt and NetAmt reach the loop as strings.
        ' That is why the loop wraps them in Val or relies on late-bound conversion.
        If DataFrom = 1 Then
            cby = "Select " & szCondition1 & " pname,mrp,format(sum(saleAmt),'#0.00') as xsaleAmt,sum(totQty)  as TotQty,  sum(FreeQty) as FreeQty, format(sum(SaleAmt),'#0.00') as SaleAmt,format(sum(Dis1Amt),'#0.00') as Dis1Amt,  format(sum(dis2amt),'#0.00') as Dis2Amt,format(sum(NetAmt),'#0.00') as NetAmt,sum(odis) as odis,sum(cases) as TotCase,sum(weight) as TotWt,sum(ProfitAmt) as ProfitAmt,sum(OrgSaleAmount) as OrgSaleAmount  from (" & by & ") " & xOrderBy & " " & xGC
            ' Invoice counts are summed over the same keys as the main rows, so each main row can
            ' find at most one matching count row by filter.
            cbz = "Select " & xfield & " pname,sum(totInv) as TotInv,mrp from (" & cg & ") " & sit
            monthname = "(Sale)"
        ElseIf DataFrom = 2 Then
            cby = "Select " & szCondition1 & " pname,mrp,format(sum(saleAmt),'#0.00') as xsaleamt,sum(totQty)  as TotQty,  sum(FreeQty) as FreeQty, format(sum(SaleAmt),'#0.00') as SaleAmt,format(sum(Dis1Amt),'#0.00') as Dis1Amt,  format(sum(dis2amt),'#0.00') as Dis2Amt,format(sum(NetAmt),'#0.00') as NetAmt,sum(odis) as odis,sum(cases) as TotCase,sum(weight) as TotWt,sum(ProfitAmt) as ProfitAmt,sum(OrgSaleAmount) as OrgSaleAmount  from (" & bz & ") " & xOrderBy & " " & xGC
            cbz = "Select " & xfield & " pname,sum(totInv) as TotInv,mrp from (" & ch & ") " & sit
            monthname = "(Tout)"
        Else
            ' With both sources, sale and transfer-out rows are stacked with union all before
            ' summing. The same product and MRP from both sources therefore merge into one row,
            ' and the invoice counts merge the same way.
            cby = "Select " & szCondition1 & " pname,mrp,format(sum(saleAmt),'#0.00') as xsaleamt,sum(totQty)  as TotQty,  sum(FreeQty) as FreeQty, format(sum(SaleAmt),'#0.00') as SaleAmt,format(sum(Dis1Amt),'#0.00') as Dis1Amt,  format(sum(dis2amt),'#0.00') as Dis2Amt,format(sum(NetAmt),'#0.00') as NetAmt,sum(odis) as odis,sum(cases) as TotCase,sum(weight) as TotWt,sum(ProfitAmt) as ProfitAmt,sum(OrgSaleAmount) as OrgSaleAmount from (" & by & " union all " & bz & " ) " & xOrderBy & " " & xGC
            cbz = "Select " & xfield & " pname,sum(totInv) as TotInv,mrp from (" & cg & " union all " & ch & ") " & sit
            monthname = "(Sale/Tout)"
        End If
        ' Returns always union all three return sources, whatever DataFrom selects. They are
        ' grouped on the same keys as the main query so the row filter below can match them.
        cb = "select " & szCondition1 & " sum(CreditQty) as CreditQty,sum(CreditAmt) as CreditAmt,sum(CreditAmt1) as CreditAmt1,mrp,pname from (" & cd & " union all " & ce & " union all " & cf & ") " & xOrderBy
        ' Rewrites the label now that the title and source tag are both known.
        myform.Label3.Text = rntitle & " " & monthname & " From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        rst = Nothing
        ' Static cursors are needed because the loop relies on RecordCount, AbsolutePosition and
        ' Filter. A forward-only cursor reports RecordCount as -1.
        rst = New ADODB.Recordset
        rst.Open(cb, cn, ADODB.CursorTypeEnum.adOpenStatic)
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(cbz, cn, ADODB.CursorTypeEnum.adOpenStatic)
        rsp = Nothing
        rsp = New ADODB.Recordset
        rsp.Open(cby, cn, ADODB.CursorTypeEnum.adOpenStatic)

        'group totals
        Dim TotQty As Double, oq As Double, xval As Double, v8 As Double, v2 As Double, v3 As Double, v4 As Double, v5 As Double, v6 As Double
        ' These accumulators feed the group subtotal row: quantities, sale, both discounts, other
        ' discount, net, cases, weight, profit, original sale, return quantity, return amount and
        ' net sale. sar counts product rows in the current group.
        Dim oa As Double, sr As Double, v7 As Double, xfs As Double, xOrgSaleAmount As Double, sar As Double
        'grand totals
        Dim xprate As Double, xpirate As Double, xvalsale As Double, xvaldis1 As Double, xvaldis2 As Double, xvalodiscount As Double, xvalnet As Double
        ' These feed the grand-total row and are never cleared inside the loop. xSrAmt sums
        ' profit, xSrOrg original sale, xSrQty return quantity, xSrAmt22 return amount and
        ' xSumSMNetAmt net sale. xGTSR counts group headings written.
        Dim NetAmtD1 As Double, NetAmtD2 As Double, xSrAmt As Double, xSrOrg As Double, xSrQty As Double, xSrAmt22 As Double, xSumSMNetAmt As Double, xGTSR As Double
        Dim x1 As Double, b1 As Double, NetAmt1 As Double, yes3 As Double, yes4 As Double
        Dim txt1 As String
        Dim txt2 As String
        Dim txt3 As String
        TotQty = 0
        oq = 0
        xval = 0
        v8 = 0
        v2 = 0
        v4 = 0
        v5 = 0
        v6 = 0
        v3 = 0
        xprate = 0
        xpirate = 0
        xvalsale = 0
        xvaldis1 = 0
        xvaldis2 = 0
        xvalnet = 0
        NetAmtD1 = 0
        NetAmtD2 = 0
        xvalodiscount = 0
        oa = 0
        sr = 0
        v7 = 0
        xSrAmt = 0
        xSrQty = 0
        xSumSMNetAmt = 0
        xfs = 0
        xSrAmt22 = 0
        xGTSR = 0
        sar = 0
        If DataFrom = 1 Then
            txt1 = "SALE"
        ElseIf DataFrom = 2 Then
            txt1 = "TRANSFEROUT"
        Else
            txt1 = "SALE/TRANSFEROUT"
        End If

        ' With no main rows only the header remains, and the progress window is never opened, so s
        ' is still unset when it is passed to pmsCloseProcess.
        If rsp.RecordCount > 0 Then
            x1 = 0
            Do While Not rsp.EOF
                ' AbsolutePosition is 1-based, so a value of 1 marks the first record and opens
                ' the progress window exactly once.
                i1 = rsp.AbsolutePosition
                x2 = i1
                txt2 = "SM-HQ-PY WISE NET SALE RPT From " & cdt1 & " To " & cdt2
                If Val(x2) = 1 Then
                    s = pmsSetProcess("Please Wait !!! Preparing Report.....", txt2)
                Else
                    ' On later records the progress window is polled. A True result is treated as
                    ' a request to stop: all recordsets and the connection are closed and the
                    ' report is left partly filled.
                    If pmsProcessStatus(s, "") = True Then
                        rs.Close()
                        rsp.Close()
                        rst.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If
                txt3 = "Gathering Information....."
                With myform.MSHFlexGrid1
                    If isGroup = True Then
                        ' xgrp starts unassigned, and VB string comparison treats that as equal to
                        ' an empty string, so the first record always opens a group. After that, a
                        ' heading is written only when GroupName changes.
                        If xgrp = "" Or xgrp <> rsp.Fields("GroupName").Value Then
                            ' A subtotal is written only after a previous group exists (x1 > 0)
                            ' and only if that group had more than one row. For a single row the
                            ' subtotal would just repeat it.
                            If x1 > 0 Then
                                If sar > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "Total: " & sar)
                                    .set_TextMatrix(.Rows - 1, 1, CStr(TotQty))
                                    .set_TextMatrix(.Rows - 1, 2, CStr(oq))
                                    .set_TextMatrix(.Rows - 1, 4, Format(xval, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 5, Format(v8, "#0.00"))
                                    ' Subtotal percentages are recomputed from the summed amounts
                                    ' rather than averaged from row percentages. When the base is
                                    ' 0 the cell is left empty instead of dividing by zero.
                                    .set_TextMatrix(.Rows - 1, 6, IIf(xval <> 0, Format(v8 * 100 / xval, "#0.00"), ""))
                                    .set_TextMatrix(.Rows - 1, 8, IIf(xval <> 0, Format(v2 * 100 / xval, "#0.00"), ""))
                                    .set_TextMatrix(.Rows - 1, 7, Format(v2, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 9, Format(v3, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 10, Format(v4, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 11, Format(v5, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 12, Format(v6, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 14, Format(oa, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 15, IIf(xOrgSaleAmount <> 0, Format(oa * 100 / xOrgSaleAmount, "#0.00"), ""))
                                    .set_TextMatrix(.Rows - 1, 16, CStr(sr))
                                    .set_TextMatrix(.Rows - 1, 17, Format(xfs, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 19, Format(v7, "#0.00"))
                                    .Row = .Rows - 1
                                    ' Cell formatting in the flex grid applies to the current Row
                                    ' and Col, so every column is visited to bold the whole row.
                                    For b1 = 0 To .get_Cols() - 1
                                        .Col = b1
                                        .CellFontBold = True
                                    Next
                                End If
                            End If
                            ' Group heading row: only column 0 holds the group name, and that cell
                            ' is yellow and bold. The accumulators are then cleared so the next
                            ' subtotal covers only this group.
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rsp.Fields("GroupName").Value)
                            xgrp = rsp.Fields("GroupName").Value
                            .Row = .Rows - 1
                            .Col = 0
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True
                            xvargnd = ""
                            xGTSR = xGTSR + 1
                            sar = 0
                            TotQty = 0
                            oq = 0
                            xval = 0
                            v8 = 0
                            v2 = 0
                            v4 = 0
                            v5 = 0
                            v6 = 0
                            oa = 0
                            sr = 0
                            v7 = 0
                            xOrgSaleAmount = 0
                            xfs = 0
                        End If
                    End If
                    ' One grid row per main record. Each value is written to its column and added
                    ' to both the group and grand accumulators.
                    .Rows = .Rows + 1
                    .set_TextMatrix(.Rows - 1, 0, rsp.Fields("pname").Value)
                    .set_TextMatrix(.Rows - 1, 1, rsp.Fields("totQty").Value)
                    TotQty = TotQty + rsp.Fields("totqty").Value
                    xprate = xprate + rsp.Fields("totqty").Value
                    .set_TextMatrix(.Rows - 1, 2, rsp.Fields("FreeQty").Value)
                    oq = oq + rsp.Fields("freeqty").Value
                    xpirate = xpirate + rsp.Fields("freeqty").Value

                    .set_TextMatrix(.Rows - 1, 3, Format(rsp.Fields("mrp").Value, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 4, Format(Val(rsp.Fields("xsaleAmt").Value), "#0.00"))
                    ' The summed sale is text from the query. Adding it to a Double under Option
                    ' Strict Off converts it late-bound, while the display uses Val.
                    xval = xval + rsp.Fields("xsaleamt").Value
                    xvalsale = xvalsale + rsp.Fields("xsaleamt").Value
                    .set_TextMatrix(.Rows - 1, 5, Format(Val(rsp.Fields("Dis1Amt").Value), "#0.00"))
                    v8 = v8 + rsp.Fields("Dis1Amt").Value
                    xvaldis1 = xvaldis1 + rsp.Fields("Dis1Amt").Value
                    yes3 = 0
                    ' Disc1 % is Dis1Amt over the sale amount, and is 0 when the sale is not
                    ' positive. Example: 50*100/1000 = 5.00.
                    If Val(rsp.Fields("xsaleAmt").Value) > 0 Then
                        yes3 = (Val(rsp.Fields("Dis1Amt").Value) * 100) / (Val(rsp.Fields("xsaleAmt").Value))
                    Else
                        yes3 = 0
                    End If
                    .set_TextMatrix(.Rows - 1, 6, Format(yes3, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 7, Format(Val(rsp.Fields("Dis2Amt").Value), "#0.00"))
                    v2 = v2 + rsp.Fields("Dis2Amt").Value
                    xvaldis2 = xvaldis2 + rsp.Fields("Dis2Amt").Value
                    yes4 = 0

                    ' Disc2 % is taken over the amount left after the first discount, matching how
                    ' Dis2Amt was derived. Example: 19*100/(1000-50) = 2.00. A zero or negative
                    ' base gives 0.
                    If Val(rsp.Fields("xsaleAmt").Value - rsp.Fields("Dis1Amt").Value) > 0 Then
                        yes4 = (Val(rsp.Fields("Dis2Amt").Value) * 100) / Val(rsp.Fields("xsaleAmt").Value - rsp.Fields("Dis1Amt").Value)
                    Else
                        yes4 = 0
                    End If
                    .set_TextMatrix(.Rows - 1, 8, Format(yes4, "#0.00"))

                    .set_TextMatrix(.Rows - 1, 9, Format(rsp.Fields("odis").Value, "#0.00"))
                    v3 = v3 + rsp.Fields("odis").Value
                    xvalodiscount = xvalodiscount + rsp.Fields("odis").Value

                    NetAmt1 = 0
                    ' Net amount is the sale less both discounts and the other discount. Example:
                    ' 1000 - (50 + 19 + 0) = 931.00. Column 10 is read back below as the base for
                    ' the return percentage and the net sale.
                    NetAmt1 = rsp.Fields("xSaleAmt").Value - (Val(rsp.Fields("Dis1Amt").Value) + Val(rsp.Fields("Dis2Amt").Value) + Val(rsp.Fields("odis").Value))
                    .set_TextMatrix(.Rows - 1, 10, Format(NetAmt1, "#0.00"))
                    v4 = v4 + NetAmt1
                    xvalnet = xvalnet + NetAmt1

                    ' Cases and weight are formatted to two decimals and then read back from the
                    ' cell, so the totals add the rounded values. Example: 4.333 is shown as 4.33
                    ' and adds 4.33.
                    .set_TextMatrix(.Rows - 1, 11, Format(rsp.Fields("TotCase").Value, "#0.00"))
                    v5 = v5 + Val(.get_TextMatrix(.Rows - 1, 11))
                    NetAmtD1 = NetAmtD1 + Val(.get_TextMatrix(.Rows - 1, 11))
                    .set_TextMatrix(.Rows - 1, 12, Format(rsp.Fields("totWt").Value, "#0.00"))
                    v6 = v6 + Val(.get_TextMatrix(.Rows - 1, 12))
                    NetAmtD2 = NetAmtD2 + Val(.get_TextMatrix(.Rows - 1, 12))
                    Dim xstr As String, xstr2 As String
                    xstr = ""
                    xstr2 = ""
                    If isGroup = True Then
                        ' Filter strings for the count and returns recordsets use the same key as
                        ' this row. Single quotes in names are doubled so the quoted literal stays
                        ' intact, and MRP is compared as a bare number.
                        xstr2 = "groupname='" & Replace(rsp.Fields("groupname").Value & "", "'", "''") _
                        & "' and pname='" & Replace(rsp.Fields("pname").Value & "", "'", "''") _
                        & "' and mrp=" & rsp.Fields("mrp").Value
                        xstr = "groupname='" & Replace(rsp.Fields("groupname").Value & "", "'", "''") _
                        & "' and pname='" & Replace(rsp.Fields("pname").Value & "", "'", "''") _
                        & "' and mrp=" & rsp.Fields("mrp").Value
                    Else
                        xstr2 = " pname='" & Replace(rsp.Fields("pname").Value & "", "'", "''") _
                        & "' and mrp=" & rsp.Fields("mrp").Value
                        xstr = " pname='" & Replace(rsp.Fields("pname").Value & "", "'", "''") _
                        & "' and mrp=" & rsp.Fields("mrp").Value
                    End If
                    'invoice count
                    Dim rs_ino As New ADODB.Recordset
                    ' Assigning the recordset object to rs_ino shares the filtered recordset, so
                    ' RecordCount reflects only matching count rows. Clearing the filter
                    ' afterwards lets the next row filter from the full set.
                    rs.Filter = xstr
                    rs_ino = rs
                    If rs_ino.RecordCount > 0 Then
                        .set_TextMatrix(.Rows - 1, 13, rs_ino.Fields("totInv").Value)
                    Else
                        .set_TextMatrix(.Rows - 1, 13, "")
                    End If
                    rs.Filter = ""

                    ' A null profit is shown as 0, and the cell text is what feeds the profit
                    ' totals.
                    If IsDBNull(rsp.Fields("ProfitAmt").Value) = False Then
                        .set_TextMatrix(.Rows - 1, 14, Format(rsp.Fields("ProfitAmt").Value, "#0.00"))
                    Else
                        .set_TextMatrix(.Rows - 1, 14, "0")
                    End If

                    oa = oa + Val(.get_TextMatrix(.Rows - 1, 14))
                    xSrAmt = xSrAmt + Val(.get_TextMatrix(.Rows - 1, 14))

                    ' Profit % is shown only when profit and sale are both positive, and it
                    ' divides by the original sale amount. Example: 24*100/108 = 22.22. Otherwise
                    ' the cell shows 0.
                    If IsDBNull(rsp.Fields("ProfitAmt").Value) = False Then
                        If Val(rsp.Fields("ProfitAmt").Value) > 0 Then
                            If Val(rsp.Fields("xSaleAmt").Value) > 0 Then
                                .set_TextMatrix(.Rows - 1, 15, Format(Val(rsp.Fields("ProfitAmt").Value) * 100 / rsp.Fields("orgSaleAmount").Value, "#0.00"))
                            Else
                                .set_TextMatrix(.Rows - 1, 15, "0")
                            End If
                        Else
                            .set_TextMatrix(.Rows - 1, 15, "0")
                        End If
                        ' The original sale amount is added to the totals only when profit is not
                        ' null, so the profit % totals use matching bases.
                        xOrgSaleAmount = xOrgSaleAmount + rsp.Fields("orgSaleAmount").Value
                        xSrOrg = xSrOrg + rsp.Fields("orgSaleAmount").Value
                    End If

                    ' Looks up this row's returns by the same group, product and MRP key. At most
                    ' one row matches, because the returns query is grouped on those keys.
                    rst.Filter = xstr2
                    Dim rs_i1 As New ADODB.Recordset 'sales return
                    rs_i1 = rst
                    If rs_i1.RecordCount > 0 Then
                        .set_TextMatrix(.Rows - 1, 16, rs_i1.Fields("CreditQty").Value)
                        sr = sr + rs_i1.Fields("CreditQty").Value
                        xSrQty = xSrQty + rs_i1.Fields("CreditQty").Value
                        .set_TextMatrix(.Rows - 1, 17, Format(rs_i1.Fields("CreditAmt1").Value, "#0.00"))
                        xfs = xfs + rs_i1.Fields("CreditAmt1").Value
                        xSrAmt22 = xSrAmt22 + rs_i1.Fields("CreditAmt1").Value
                        ' S Vs SR% is the return amount over this row's net amount, and is 0 when
                        ' net is zero. Example: return 93.10 on net 931.00 gives 10.00.
                        If Val(.get_TextMatrix(.Rows - 1, 10)) = 0 Then
                            .set_TextMatrix(.Rows - 1, 18, 0)
                        Else
                            .set_TextMatrix(.Rows - 1, 18, Format(rs_i1.Fields("CreditAmt1").Value * 100 / Val(.get_TextMatrix(.Rows - 1, 10)), "#0.00"))
                        End If
                        'net sale amount
                        .set_TextMatrix(.Rows - 1, 19, Format(Val(.get_TextMatrix(.Rows - 1, 10)) - rs_i1.Fields("CreditAmt1").Value, "#0.00"))
                        ' Net sale is the net amount less the return amount, for example 931.00 -
                        ' 93.10 = 837.90, added to both group and grand net sale.
                        v7 = v7 + (Val(.get_TextMatrix(.Rows - 1, 10)) - rs_i1.Fields("CreditAmt1").Value)
                        xSumSMNetAmt = xSumSMNetAmt + (Val(.get_TextMatrix(.Rows - 1, 10)) - rs_i1.Fields("CreditAmt1").Value)
                    Else
                        ' With no matching returns, the return columns show 0 and net sale equals
                        ' the net amount.
                        .set_TextMatrix(.Rows - 1, 16, "0")
                        .set_TextMatrix(.Rows - 1, 17, "0")
                        .set_TextMatrix(.Rows - 1, 18, "0")
                        .set_TextMatrix(.Rows - 1, 19, Format(Val(.get_TextMatrix(.Rows - 1, 10)), "#0.00"))
                        v7 = v7 + Val(.get_TextMatrix(.Rows - 1, 10))
                        xSumSMNetAmt = xSumSMNetAmt + Val(.get_TextMatrix(.Rows - 1, 10))
                    End If
                    rst.Filter = ""
                End With

                ' Keeps the last product name in xvargnd.
                xvargnd = rsp.Fields("pname").Value
                ' sar counts rows in the current group, and in ungrouped mode it counts every row
                ' because it is never cleared. x1 counts all rows processed.
                sar = sar + 1
                x1 = x1 + 1
                rsp.MoveNext()
            Loop
            ' Subtotals are otherwise written only when a group changes, so the last group's
            ' subtotal is written here after the loop, under the same more-than-one-row rule.
            If isGroup = True Then
                If sar > 1 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, "Total: " & sar)
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1, CStr(TotQty))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2, CStr(oq))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4, Format(xval, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 5, Format(v8, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 6, IIf(xval <> 0, Format(v8 * 100 / xval, "#0.00"), ""))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 8, IIf(xval <> 0, Format(v2 * 100 / xval, "#0.00"), ""))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 7, Format(v2, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 9, Format(v3, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 10, Format(v4, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 11, Format(v5, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 12, Format(v6, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 14, Format(oa, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 15, IIf(xOrgSaleAmount <> 0, Format(oa * 100 / xOrgSaleAmount, "#0.00"), ""))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 16, CStr(sr))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 17, Format(xfs, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 19, Format(v7, "#0.00"))
                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                    For b1 = 0 To myform.MSHFlexGrid1.get_Cols() - 1
                        myform.MSHFlexGrid1.Col = b1
                        myform.MSHFlexGrid1.CellFontBold = True
                    Next
                End If
                ' A grand total is written only when there was more than one group. Adding three
                ' rows and writing to the middle one leaves a blank row above and below it; the
                ' whole row is bold on yellow.
                If xGTSR > 1 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 0, "Grand Total: " & xGTSR)
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 1, CStr(xprate))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 2, CStr(xpirate))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 4, Format(xvalsale, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 5, Format(xvaldis1, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 6, IIf(xvalsale <> 0, Format(xvaldis1 * 100 / xvalsale, "#0.00"), ""))

                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 8, IIf(xvalsale <> 0, Format(xvaldis2 * 100 / xvalsale, "#0.00"), ""))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 7, Format(xvaldis2, "#0.00"))

                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 9, Format(xvalodiscount, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 10, Format(xvalnet, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 11, Format(NetAmtD1, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 12, Format(NetAmtD2, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 14, Format(xSrAmt, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 15, IIf(xSrOrg <> 0, Format(xSrAmt * 100 / xSrOrg, "#0.00"), ""))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 16, CStr(xSrQty))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 17, Format(xSrAmt22, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 19, Format(xSumSMNetAmt, "#0.00"))
                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 2
                    For b1 = 0 To myform.MSHFlexGrid1.get_Cols() - 1
                        myform.MSHFlexGrid1.Col = b1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    Next
                End If
            Else
                ' Without grouping, the grand total appears only when there is more than one
                ' product row, using the same three-row spacing and styling.
                If sar > 1 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 0, "Grand Total: " & sar)
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 1, CStr(xprate))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 2, CStr(xpirate))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 4, Format(xvalsale, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 5, Format(xvaldis1, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 6, IIf(xvalsale <> 0, Format(xvaldis1 * 100 / xvalsale, "#0.00"), ""))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 8, IIf(xvalsale <> 0, Format(xvaldis2 * 100 / xvalsale, "#0.00"), ""))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 7, Format(xvaldis2, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 9, Format(xvalodiscount, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 10, Format(xvalnet, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 11, Format(NetAmtD1, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 12, Format(NetAmtD2, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 14, Format(xSrAmt, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 15, IIf(xSrOrg <> 0, Format(xSrAmt * 100 / xSrOrg, "#0.00"), ""))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 16, CStr(xSrQty))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 17, Format(xSrAmt22, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 19, Format(xSumSMNetAmt, "#0.00"))
                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 2
                    For b1 = 0 To myform.MSHFlexGrid1.get_Cols() - 1
                        myform.MSHFlexGrid1.Col = b1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    Next
                End If
            End If
        End If

        With myform.MSHFlexGrid1
            On Error Resume Next
            ' Fixes the header row so it stays visible while scrolling.
            .FixedRows = 1
            .set_ColAlignmentFixed(0, 1)

            .Col = 1
            If isGroup = True Then
                ' Places the cursor on the first row after the header: in grouped mode row 1 is
                ' the spacer, so row 2 is the first group heading.
                .Row = 2
            Else
                .Row = 1
            End If
        End With
        ' Closes the progress window opened on the first record.
        Call pmsCloseProcess(s)
        If (IsNothing(rst) = False) Then
            ' State 1 means the recordset is open, so only an open returns recordset is closed and
            ' released.
            If rst.State = 1 Then
                rst.Close()
                rst = Nothing
            End If
        End If
        ' Closes the count and main recordsets and then the connection. Under Resume Next, a close
        ' that fails here is skipped.
        rs.Close()
        rsp.Close()
        cn.Close()
    End Sub

End Class
