' Builds a GST tax report in the flex grid of the passed form by reading sales and purchases over
' one shared ADO connection for the date range p_Dt1 to p_Dt2. When p_tp is 1 it first lists each
' sale line beside the latest purchase of that product, and works out the purchase-side tax by
' running the product's taxplan rows. Both layouts then total purchase value and purchase tax per
' purchase tax name for products sold in the range, and next total sale value and sale tax per
' sale tax name. A final row shows sale tax minus purchase tax. Rows are appended through one
' cursor variable, and the running totals carry from one section to the next.
Partial Public Class EvneVex

    Public Sub MR_GstInputOutput_g23022019(ByRef myform As Object, ByRef constring As Object, ByRef p_Dt1 As String, ByRef p_Dt2 As String, ByRef cdt1 As Date, ByRef cdt2 As Date, ByVal p_tp As Integer, ByVal perval As Integer, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "")

        ' Any failing statement is skipped and execution goes on with the next one, so the State,
        ' RecordCount and EOF checks below decide which results are read and which sections run.
        On Error Resume Next

        ' All working values are late-bound Objects, so arithmetic follows runtime conversion, and
        ' a total that is never set before its first sum starts as Nothing, which adds as zero.
        Dim i, j, I1, I2, cfg, SK, c As Object
        Dim SQL1, SQL2, Rs, sCondition, cmpnm As Object
        Dim tmppno1, invno, BILLDTL, gst2 As Object
        Dim taxname, gno, sno, tino, purTxDef, Ctax, MRP, Excise, pc As Object
        Dim tibill, Qtyfree, Amt, DisRs As Object
        Dim dblTaxAmt, dblClacOnExc, AfterTax, Stotaxper, FirstTaxAmt, stotaxamt2, stotaxamt, GstTotal As Object
        Dim Stx, afterbefore, taxonrate, taxonfree, calculateon, lessperonamt As Object
        Dim purVat1, purVat, DisAmt, ActualTaxAmt, ActualTaxPer, AfterapplyTaxAmt, dblAfterAmt, Stotaxper2, tt As Object
        Dim CalFlag, tmpi, dblNewVatAmt1, costwithGst As Object
        ' Grand totals of the purchase summary: amount plus tax, tax alone, amount alone, and
        ' amount raised by the profit percent. Each group adds to them once when its row is
        ' written out.
        Dim cfsk, Tstask, cfgsk, costwithGstsk As Object
        ' The same four grand totals for the sale summary, kept apart so the final difference row
        ' can subtract the purchase tax total from the sale tax total.
        Dim saleCfsk, saleTstask, saleCfgsk, saleCostwithGstsk As Object

        Dim cn As New ADODB.Connection
        ' This one connection serves every recordset below, and the exit paths that check cn.State
        ' close it.
        cn.Open(constring)

        Dim Rs0 As New ADODB.Recordset
        Dim rsAda As New ADODB.Recordset
        Dim rsSal As New ADODB.Recordset
        Dim RsPur As New ADODB.Recordset
        Dim rsTempTax As New ADODB.Recordset
        Dim taccode As String = ""
        Dim rscon As New ADODB.Recordset
        ' Captions are stored from index 1, so grid column c shows TCD(c + 1). The twelve detail
        ' captions fit within the bound of 15.
        Dim TCD(15) As String
        ' Starts as a number: added to the formatted tax below, Nothing would join it as text.
        dblNewVatAmt1 = 0

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "GST SALE BASED TAX REPORT"
        ' The heading shows the Date parameters cdt1 and cdt2, but every query splices the strings
        ' p_Dt1 and p_Dt2 between # delimiters, so both pairs must describe the same range.
        myform.Label3.Text = "GST SALE BASED TAX REPORT From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        myform.Show()

        ' A value of 1 adds the bill-wise detail section with twelve columns. Any other value sets
        ' up only the five summary columns. Both paths then run the purchase and sale summaries.
        If p_tp = 1 Then

            I = 1
            TCD(I) = "INV NO" : I = I + 1 : TCD(I) = "INV DATE" : I = I + 1 : TCD(I) = "PRODUCT" : I = I + 1 : TCD(I) = "QTY"
            I = I + 1 : TCD(I) = "RATE" : I = I + 1 : TCD(I) = "TAX%" : I = I + 1 : TCD(I) = "TAX AMT"

            I = I + 1 : TCD(I) = "PUR NO" : I = I + 1 : TCD(I) = "PUR DATE" : I = I + 1 : TCD(I) = "RATE" : I = I + 1 : TCD(I) = "TAX%" : I = I + 1 : TCD(I) = "TAX AMT"

            ' Two rows leave the fixed header at row 0 and an empty row 1. The column count is the
            ' caption counter, which ends at 12 here.
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(I)
            myform.MSHFlexGrid1.FixedCols = 0
            myform.MSHFlexGrid1.Fixedrows = 1

            For c = 0 To I - 1
                myform.MSHFlexGrid1.set_TextMatrix(0, c, TCD(c + 1))
            Next

            myform.MSHFlexGrid1.set_ColWidth(0, 1000)
            myform.MSHFlexGrid1.set_ColWidth(1, 1300)
            myform.MSHFlexGrid1.set_ColWidth(2, 3000)
            myform.MSHFlexGrid1.set_ColWidth(3, 1900)
            myform.MSHFlexGrid1.set_ColWidth(4, 1700)
            myform.MSHFlexGrid1.set_ColWidth(5, 1000)
            myform.MSHFlexGrid1.set_ColWidth(6, 1500)
            myform.MSHFlexGrid1.set_ColWidth(7, 1200)
            myform.MSHFlexGrid1.set_ColWidth(8, 1500)
            myform.MSHFlexGrid1.set_ColWidth(9, 800)
            myform.MSHFlexGrid1.set_ColWidth(10, 1300)
            myform.MSHFlexGrid1.set_ColWidth(11, 1500)

            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            myform.MSHFlexGrid1.set_ColAlignment(3, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            myform.MSHFlexGrid1.set_ColAlignment(6, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            myform.MSHFlexGrid1.set_ColAlignment(7, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
            myform.MSHFlexGrid1.set_ColAlignment(8, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            myform.MSHFlexGrid1.set_ColAlignment(9, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
            myform.MSHFlexGrid1.set_ColAlignment(10, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
            myform.MSHFlexGrid1.set_ColAlignment(11, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)

            ' Appending a row works the same way everywhere: i takes the current row count, which
            ' is the index of the row about to exist, and then the count grows by one. Example:
            ' with 2 rows, i becomes 2 and the grid grows to 3 rows, so i addresses the new empty
            ' row.
            i = myform.MSHFlexGrid1.rows

            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            ' ROW and COL pick the one cell whose background cellbackcolor sets, so only the
            ' heading cell turns yellow.
            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 2
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, "BILL WISE DETAIL")

            ' Opens the empty row that receives the first detail line. Row 1 stays blank above the
            ' heading.
            i = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            ' rsTempTax holds one row per tax name with the sum of its component percents.
            ' Example: two taxplan rows of 9 give prt2 = 18, which is shown as the combined rate.
            SQL1 = "Select TAxname,sum(percent) as prt2 from taxplan group by taxname"
            If rsTempTax.State = 1 Then rsTempTax.Close()
            rsTempTax = Nothing
            rsTempTax = New ADODB.Recordset
            rsTempTax.Open(SQL1, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Finds the distinct tax accounts used on purchase lines of any product sold within
            ' the range.
            SQL1 = " SELECT  distinct taxplan.account FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN taxplan " & _
            " ON purchasedetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and purchasedetail.pno1 in (Select distinct pno1 from sale left join saledetail on sale.invno=saledetail.invno Where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) "

            If rscon.State = 1 Then rscon.Close()
            rscon = Nothing
            rscon = New ADODB.Recordset
            rscon.Open(SQL1, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Joins the account codes with commas into an IN list. They are spliced unquoted, so
            ' the IN clause compares them as written.
            Do While (rscon.State = 1 AndAlso rscon.EOF = False)
                If taccode = "" Then
                    taccode = rscon.Fields("account").Value
                Else
                    taccode = taccode & "," & rscon.Fields("account").Value
                End If
                rscon.MoveNext()
            Loop

            ' With no tax account there is nothing to report, so the connection is closed and the
            ' grid keeps only its headings.
            If taccode = "" Then
                If cn.State = 1 Then cn.Close()
                Exit Sub
            End If

            If rsAda.State = 1 Then rsAda.Close()
            rsAda = Nothing
            rsAda = New ADODB.Recordset
            ' rsAda holds the party names of those accounts that have accounttype 20. Further down
            ' it decides which tax components count in the purchase tax column.
            rsAda.Open("select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & taccode & ") order by pcode", cn, ADODB.CursorTypeEnum.adOpenStatic)


            ' One row per invoice, product, tax name, rate, MRP values and discount percent, with
            ' amounts, tax and quantities summed. Lines without a tax name are left out.
            Rs = " SELECT sale.invdate,sale.invno,saledetail.pno1,Product.pname, sum(saledetail.amount) as amt2,sum(discount) as discount2 ,taxper,  sum(tax) as tax2, sum(quantity) as quantity2 ,sum(freequantity) as freequantity2, saledetail.rate, discountper, sum(disfornet) as disfornet2 , " & _
            " sum(discountrs) as discountrs2, saledetail.orgmrp, saledetail.mrp, saledetail.OrgRate FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)left join  product on saledetail.pno1=product.pno1 WHERE isnull(taxper)=false and invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# " & _
            " group by sale.invdate,sale.invno,saledetail.pno1,Product.pname,saledetail.taxper, saledetail.rate, saledetail.orgmrp, saledetail.mrp, saledetail.OrgRate, saledetail.discountper"

            sCondition = Rs

            If Rs0.State = 1 Then Rs0.Close()
            Rs0 = Nothing
            Rs0 = New ADODB.Recordset
            Rs0.Open(sCondition, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' No taxed sale lines in the range ends the report after the heading rows.
            If Rs0.RecordCount = 0 Then
                If cn.State = 1 Then cn.Close()
                Exit Sub
            End If

            Do While (Rs0.EOF = False)

                ' At the first record, pmsSetProcess opens the progress display and its handle is
                ' kept in SK. On each later record, a True result from pmsProcessStatus closes the
                ' connection and ends the report with the grid partly filled.
                I1 = Rs0.AbsolutePosition
                I2 = I1
                If Val(I2) = 1 Then
                    SK = pmsSetProcess("Please Wait !!! Preparing Report.....", "Input Tax Preparation.....")
                ElseIf pmsProcessStatus(SK, "") Then
                    If cn.State = 1 Then cn.Close()
                    Exit Sub
                End If

                cmpnm = "Gathering Information....."


                invno = Rs0.Fields("invno").Value
                ' tmppno1 holds the previous row's invoice, so a run of lines from one invoice
                ' shows its number and date only on the first line.
                If invno <> tmppno1 Then

                    myform.MSHFlexGrid1.set_TextMatrix(i, 0, Rs0.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(Rs0.Fields("invdate").Value, "dd/MM/yy"))
                End If

                myform.MSHFlexGrid1.set_TextMatrix(i, 2, Rs0.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(i, 3, Rs0.Fields("quantity2").Value)
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Rs0.Fields("rate").Value)

                ' The filter narrows rsTempTax to the line's tax name to read its combined
                ' percent. It is cleared straight after, so each later filter starts from the full
                ' set.
                rsTempTax.Filter = "taxname='" & Rs0.Fields("taxper").Value & "'"
                myform.MSHFlexGrid1.set_TextMatrix(i, 5, rsTempTax.Fields("prt2").Value)

                rsTempTax.Filter = ADODB.FilterGroupEnum.adFilterNone

                myform.MSHFlexGrid1.set_TextMatrix(i, 6, Rs0.Fields("tax2").Value)

                ' Running sum of sale tax, written in the TOTAL row under column 6.
                BILLDTL = BILLDTL + Val(Rs0.Fields("tax2").Value)

                ' For this product, the inner query groups purchases by date, bill and tax name.
                ' The outer query keeps last() values per purchase tax name, ordered by tax name,
                ' so there is one row for each tax name the product was bought under.
                Rs = " select last(sdate2) as sdate,last(sno2) as sno,taxper2 as taxper, last(actualrate2) as actualrate,last(orgmrp2) as orgmrp , last(purchaserate2) as purchaserate, " & _
                " last(mrp2) as mrp, last(Excise2) as excise,last(CstSuffered2) as CstSuffered,last(discountper2) as discountper,last(discountrs2) as discountrs, " & _
                " last(DisForNet2) as DisForNet  from(Select Purchase.sdate as sdate2,Purchase.sno as sno2,purchasedetail.taxper as taxper2 , last(actualrate) as actualrate2,last(orgmrp) as orgmrp2 , " & _
                " last(purchasedetail.purchaserate) as purchaserate2, last(purchasedetail.mrp) as mrp2, last(Excise) as excise2,last(CstSuffered) as CstSuffered2, " & _
                " last(purchasedetail.discountper) as discountper2,0 as discountrs2,0 as DisForNet2 from purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno " & _
                " where pno1 =" & Rs0.Fields("pno1").Value & " group by  sdate,Purchase.sno,purchasedetail.taxper)group by taxper2 order by taxper2"

                If RsPur.State = 1 Then RsPur.Close()
                RsPur = Nothing
                RsPur = New ADODB.Recordset
                RsPur.Open(Rs, cn, ADODB.CursorTypeEnum.adOpenStatic)

                ' Purchase columns 7 to 11 are filled only when the query opened and returned
                ' rows. Otherwise the row keeps just its sale columns.
                If RsPur.State = 1 Then
                    If RsPur.RecordCount > 0 Then

                        ' Only the first row, the lowest purchase tax name in sort order, feeds
                        ' the purchase columns and the tax calculation.
                        myform.MSHFlexGrid1.set_TextMatrix(i, 7, RsPur.Fields("sno").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(i, 8, Format(RsPur.Fields("sdate").Value, "dd/MM/yy"))

                        myform.MSHFlexGrid1.set_TextMatrix(i, 9, RsPur.Fields("purchaserate").Value)

                        ' Shows the combined percent of the purchase tax name, looked up the same
                        ' way as the sale one.
                        rsTempTax.Filter = "taxname='" & RsPur.Fields("taxper").Value & "'"
                        myform.MSHFlexGrid1.set_TextMatrix(i, 10, rsTempTax.Fields("prt2").Value)
                        rsTempTax.Filter = ADODB.FilterGroupEnum.adFilterNone

                        taxname = RsPur.Fields("taxper").Value
                        ' On the bill-wise path, purchase tax is worked out on the quantity sold
                        ' (gno) and the free quantity sold (sno), priced at the purchase rate.
                        gno = Rs0.Fields("quantity2").Value
                        sno = Rs0.Fields("freequantity2").Value
                        tino = RsPur.Fields("purchaserate").Value

                        ' purTxDef is the purchase discount percent. Rate-based components deduct
                        ' it before their percent applies.
                        purTxDef = RsPur.Fields("discountper").Value
                        Ctax = 0
                        ' A nonzero orgmrp takes precedence over mrp as the price used by
                        ' MRP-based components.
                        Ctax = RsPur.Fields("orgmrp").Value
                        If Ctax <> 0 Then
                            MRP = Ctax
                        Else
                            MRP = RsPur.Fields("mrp").Value
                        End If

                        ' The excise and CST per unit are added together. The calculation adds the
                        ' sum times the quantity only for rate-based components.
                        Excise = RsPur.Fields("Excise").Value + RsPur.Fields("CstSuffered").Value

                        If rsSal.State = 1 Then rsSal.Close()
                        ' rsSal holds the component rows of the tax plan in orderby order, each
                        ' with its party name in tx. The name is trimmed and its quotes are
                        ' doubled before being spliced in.
                        rsSal.Open("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxname)), "'", "''") & "' order by orderby", cn, ADODB.CursorTypeEnum.adOpenStatic)

                        ' A null actualrate passes as 0. RG_GetSaleRate receives it with the
                        ' purchase rate and the tax components, and its result replaces tino as
                        ' the unit price for the calculation.
                        pc = 0
                        If IsDBNull(RsPur.Fields("actualrate").Value) = False Then
                            pc = Val(RsPur.Fields("actualrate").Value)
                        End If

                        tino = RG_GetSaleRate(pc, RsPur.Fields("purchaserate").Value, rsSal)

                        ' Rewinds rsSal, because it was handed to RG_GetSaleRate, so the loop
                        ' starts at the first component.
                        If rsSal.RecordCount > 0 Then rsSal.MoveFirst()
                        ' Resets all tax state for each product, so components of one product
                        ' never carry into the next.
                        dblTaxAmt = 0
                        dblClacOnExc = 0
                        AfterTax = 0
                        Stotaxper = 0
                        FirstTaxAmt = 0
                        stotaxamt2 = 0
                        stotaxamt = 0
                        GstTotal = 0
                        Stotaxper2 = 0

                        ' Components are applied in orderby order. Stotaxper holds the tax added
                        ' so far, stotaxamt keeps a parallel running total, and FirstTaxAmt keeps
                        ' the first nonzero running tax, so later components can be charged on
                        ' earlier tax.
                        Do While (rsSal.State = 1 AndAlso rsSal.EOF = False)
                            GstTotal = GstTotal + Stotaxper

                            Stx = rsSal.Fields("taxsur").Value
                            afterbefore = rsSal.Fields("afterbefore").Value
                            taxonrate = rsSal.Fields("taxonrate").Value
                            taxonfree = rsSal.Fields("taxonfree").Value
                            calculateon = rsSal.Fields("calculateon").Value
                            lessperonamt = rsSal.Fields("lessperonamt").Value

                            'Code Start For Calculating VAT Amount on the basis of Rate Column
                            'It is assumed that there is separate tax-entry for CST

                            If taxonrate = 1 Then

                                ' Rate-based base: unit price times the billed quantity, or times
                                ' billed plus free quantity when taxonfree is set. Example: tino
                                ' 100, gno 10, sno 2 gives 1000, or 1200.
                                If taxonfree = False Then

                                    purVat1 = tino * gno
                                    purVat = tino * gno

                                Else

                                    purVat1 = tino * (gno + sno)
                                    purVat = tino * (gno + sno)

                                End If

                                If DisAmt > 0 Then
                                    ActualTaxAmt = DisAmt
                                Else
                                    ' The deduction is the discount percent of the base. Example:
                                    ' 1000 at 5 gives 50.
                                    ActualTaxAmt = (purVat * purTxDef) / 100
                                End If

                            ElseIf taxonrate = 2 Then

                                ' MRP-based base: MRP times the quantity, with no deduction.
                                If taxonfree = False Then
                                    purVat1 = MRP * gno
                                Else
                                    purVat1 = MRP * (gno + sno)
                                End If

                                ActualTaxAmt = 0

                            ElseIf taxonrate = 3 Then

                                If taxonfree = False Then
                                    ' MRP is first stripped of this component's own percent.
                                    ' Example: MRP 118 at 18 gives 100 / 118 × 118 = 100 per unit.
                                    purVat1 = ((100 / (100 + Val(rsSal.Fields("percent").Value))) * MRP) * gno
                                Else
                                    purVat1 = ((100 / (100 + Val(rsSal.Fields("percent").Value))) * MRP) * (gno + sno)
                                End If

                                ActualTaxAmt = 0

                            End If


                            ' When calculateon is 2 the base stays as is. Otherwise the tax from
                            ' earlier components is added, so this one is charged on value plus
                            ' earlier tax. Example: 1000 + 90 = 1090.
                            If calculateon = 2 Then
                                purVat1 = purVat1
                            Else
                                purVat1 = purVat1 + Stotaxper

                            End If

                            ' lessperonamt cuts the base by that percent. Example: 1000 with 30
                            ' gives 700.
                            If lessperonamt <> 0 Then
                                purVat1 = purVat1 - ((purVat1 * lessperonamt) / 100)
                            End If

                            ' Excise per unit is added only for rate-based components, after the
                            ' percentage cut. Example: excise 2 on 10 units adds 20.
                            If taxonrate = 1 Then

                                If Excise <> 0 Then
                                    purVat1 = purVat1 + (Excise * gno)
                                End If
                            End If

                            If ActualTaxPer > 0 Then
                                ActualTaxAmt = ActualTaxAmt - ((ActualTaxAmt * ActualTaxPer) / 100)
                            End If

                            dblTaxAmt = 0
                            ' Both the working total and the base for this component start from
                            ' the adjusted value.
                            AfterapplyTaxAmt = purVat1
                            stotaxamt2 = AfterapplyTaxAmt

                            ' A component with a negative percent is skipped and adds nothing.
                            If Val(rsSal.Fields("percent").Value) >= 0 Then


                                ' For taxsur 2 the base becomes tax already computed: FirstTaxAmt
                                ' when calculateon is 2, otherwise stotaxamt. Example: earlier tax
                                ' 90 at 10 percent gives 9.
                                If rsSal.Fields("taxsur").Value = 2 Then

                                    If calculateon = 2 Then
                                        stotaxamt2 = FirstTaxAmt
                                    Else
                                        stotaxamt2 = stotaxamt
                                    End If

                                End If

                                If rsSal.Fields("afterbefore").Value = 1 Then

                                    dblAfterAmt = stotaxamt2 - ActualTaxAmt

                                Else
                                    dblAfterAmt = stotaxamt2

                                End If

                                ' With afterbefore 1 the percent applies to the base less the
                                ' deduction. Example: (1000 − 50) × 18 / 100 = 171, against 180
                                ' without it.
                                If rsSal.Fields("afterbefore").Value = 1 Then

                                    ' A taxsur 3 component is subtracted from AfterapplyTaxAmt and
                                    ' added to tt. dblTaxAmt stays 0 and Stotaxper is unchanged,
                                    ' so it adds nothing to the reported tax.
                                    If rsSal.Fields("taxsur").Value = 3 Then

                                        Stotaxper2 = stotaxamt - Stotaxper2 + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                        tt = tt + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                        AfterapplyTaxAmt = AfterapplyTaxAmt - ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                    Else

                                        ' Any other taxsur adds its amount to the running totals
                                        ' and sets dblTaxAmt, which is what gets reported.
                                        stotaxamt = stotaxamt - Stotaxper2 + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                        Stotaxper = Stotaxper + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                        dblTaxAmt = ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                        AfterapplyTaxAmt = AfterapplyTaxAmt + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                        dblClacOnExc = (stotaxamt2 - ActualTaxAmt)

                                    End If

                                Else

                                    If rsSal.Fields("taxsur").Value = 3 Then
                                        Stotaxper2 = stotaxamt - Stotaxper2 + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                        tt = tt + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                        AfterapplyTaxAmt = AfterapplyTaxAmt - ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                    Else

                                        stotaxamt = stotaxamt - Stotaxper2 + (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                        Stotaxper = Stotaxper + (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                        dblTaxAmt = (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                        AfterapplyTaxAmt = AfterapplyTaxAmt + (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                        dblClacOnExc = stotaxamt2

                                    End If

                                End If

                                ' FirstTaxAmt is set from the first component that leaves a
                                ' nonzero running tax and is not changed afterwards.
                                If FirstTaxAmt = 0 Then
                                    FirstTaxAmt = Stotaxper
                                End If

                                If rsSal.Fields("taxsur").Value = 1 Then
                                    stotaxamt2 = AfterapplyTaxAmt
                                ElseIf rsSal.Fields("taxsur").Value = 3 Then
                                    stotaxamt2 = AfterapplyTaxAmt
                                End If

                                CalFlag = 0

                                tmpi = 1
                                ' rsAda is rewound for each component. The component's tax,
                                ' rounded by Format to two decimals, is added once for each rsAda
                                ' party whose name equals the component's tx.
                                If rsAda.RecordCount > 0 Then rsAda.MoveFirst()
                                Do While (rsAda.State = 1 AndAlso rsAda.EOF = False)
                                    If rsSal.Fields("tx").Value = rsAda.Fields("pname").Value Then
                                        dblNewVatAmt1 = dblNewVatAmt1 + Format(Val(dblTaxAmt), "########0.00")

                                    End If
                                    tmpi = tmpi + 1

                                    rsAda.MoveNext()
                                Loop

                            End If

                            rsSal.MoveNext()
                        Loop

                        ' Writes the summed purchase-side tax for this line, adds it to gst2 for
                        ' the TOTAL row, and clears it for the next line.
                        myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(Val(dblNewVatAmt1), "########0.00"))

                        gst2 = gst2 + Val(dblNewVatAmt1)

                        dblNewVatAmt1 = 0
                    End If

                End If

                ' Every sale line moves to a new row, whether or not a purchase was found.
                i = myform.MSHFlexGrid1.rows
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

                ' Stored only after the comparison above, so the next row is compared with this
                ' one.
                tmppno1 = Rs0.Fields("invno").Value
                Rs0.MoveNext()

            Loop


            ' After the loop, i points at the empty row appended after the last line, and the
            ' TOTAL figures go there.
            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL:")

            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 6
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(BILLDTL), "########0.00"))

            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 11
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(Val(gst2), "########0.00"))

            ' One blank spacer row, then a row that repeats the summary captions, because the grid
            ' header still carries the twelve detail captions.
            i = myform.MSHFlexGrid1.rows

            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            i = myform.MSHFlexGrid1.rows

            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "GST A/C")
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, "PURCHASE AMT")
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, "GST TAX")
            myform.MSHFlexGrid1.set_TextMatrix(i, 3, "PUR AMT+TAX")
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, "PROFIT" & perval & "% WITHOUT GST")

            i = myform.MSHFlexGrid1.rows

            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            ' Closes this section's progress display. The purchase summary opens a new one at its
            ' first record.
            pmsCloseProcess(SK)

        Else

            ' Summary-only layout with five captions. perval appears in the profit caption.
            I = 1
            TCD(I) = "GST A/C" : I = I + 1 : TCD(I) = "PURCHASE AMT" : I = I + 1 : TCD(I) = "GST TAX"
            I = I + 1 : TCD(I) = "PUR AMT+TAX" : I = I + 1 : TCD(I) = "PROFIT" & perval & "% WITHOUT GST"

            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(I)
            myform.MSHFlexGrid1.FixedCols = 0
            myform.MSHFlexGrid1.Fixedrows = 1

            For c = 0 To I - 1
                myform.MSHFlexGrid1.set_TextMatrix(0, c, TCD(c + 1))
            Next

            myform.MSHFlexGrid1.set_ColWidth(0, 1300)
            myform.MSHFlexGrid1.set_ColWidth(1, 2800)
            myform.MSHFlexGrid1.set_ColWidth(2, 1700)
            myform.MSHFlexGrid1.set_ColWidth(3, 1900)
            myform.MSHFlexGrid1.set_ColWidth(4, 1700)

            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_ColAlignment(1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            myform.MSHFlexGrid1.set_ColAlignment(2, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            myform.MSHFlexGrid1.set_ColAlignment(3, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            I = 1

        End If

        ' Both layouts continue here with the purchase summary heading in column 1.
        i = myform.MSHFlexGrid1.rows

        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

        myform.MSHFlexGrid1.ROW = i
        myform.MSHFlexGrid1.COL = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, "PURCHASE ON SALE BASIS")

        i = myform.MSHFlexGrid1.rows
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1


        ' Same account query as in the detail section. Codes are appended to any already in
        ' taccode, and a repeated code selects the same party.
        SQL1 = "SELECT  distinct taxplan.account FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN taxplan" & _
        " ON purchasedetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and purchasedetail.pno1 in (Select distinct pno1 from sale left join saledetail on sale.invno=saledetail.invno Where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) "

        If rscon.State = 1 Then rscon.Close()
        rscon = Nothing
        rscon = New ADODB.Recordset
        rscon.Open(SQL1, cn, ADODB.CursorTypeEnum.adOpenStatic)

        Do While (rscon.State = 1 AndAlso rscon.EOF = False)
            If taccode = "" Then
                taccode = rscon.Fields("account").Value
            Else
                taccode = taccode & "," & rscon.Fields("account").Value
            End If
            rscon.MoveNext()
        Loop

        If taccode = "" Then
            If cn.State = 1 Then cn.Close()
            Exit Sub
        End If

        If rsAda.State = 1 Then rsAda.Close()
        rsAda = Nothing
        rsAda = New ADODB.Recordset
        rsAda.Open("select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & taccode & ") order by pcode", cn, ADODB.CursorTypeEnum.adOpenStatic)


        ' RsPur holds the total billed and free quantity sold per sale tax name and product within
        ' the range.
        SQL1 = " select taxper2 as taxper,pno2, sum(qty2) as qtybilled,sum(qtyfree2) as qtyfree from(Select invdate as sdate2,saledetail.taxper as taxper2,saledetail.pno1 as pno2 , sum(saledetail.quantity) as qty2, " & _
        " sum(saledetail.freequantity) as qtyfree2 from sale left join saledetail on sale.invno=saledetail.invno Where sale.invdate between #" & p_Dt1 & "# and " & _
        "#" & p_Dt2 & "#  group by invdate,saledetail.taxper,saledetail.pno1)group by taxper2,pno2"

        RsPur = Nothing
        RsPur = New ADODB.Recordset
        RsPur.Open(SQL1, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' rsTempTax pairs each sale tax name (taxper2) with purchase tax names (txpp) whose
        ' taxplan rows share an account with that sale tax's plan. Blank purchase tax names are
        ' dropped.
        SQL2 = "select distinct taxper2,purchasedetail.taxper as txpp from ((select distinct saledetail.taxper as taxper2,taxplan.account " & _
        " from (sale inner join saledetail on sale.invno=saledetail.invno)inner join taxplan on saledetail.taxper=taxplan.taxname) as pp left join taxplan on taxplan.account=pp.account)left join" & _
        " purchasedetail on taxplan.taxname=purchasedetail.taxper where purchasedetail.taxper  <>''"

        If rsTempTax.State = 1 Then rsTempTax.Close()
        rsTempTax = Nothing
        rsTempTax = New ADODB.Recordset
        rsTempTax.Open(SQL2, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' One row per purchase tax name and product sold in the range, holding last() purchase
        ' values. The ordering by tax name keeps each tax name's rows together, and the grouping
        ' below relies on that.
        Rs = " select taxper2 as taxper,pno2, last(actualrate2) as actualrate,last(orgmrp2) as orgmrp , last(purchaserate2) as purchaserate, " & _
        " last(mrp2) as mrp, last(Excise2) as excise,last(CstSuffered2) as CstSuffered,last(discountper2) as discountper,last(discountrs2) as discountrs, " & _
        " last(DisForNet2) as DisForNet  from(Select sdate as sdate2,purchasedetail.taxper as taxper2,purchasedetail.pno1 as pno2 , last(actualrate) as actualrate2,last(orgmrp) as orgmrp2 , " & _
        " last(purchasedetail.purchaserate) as purchaserate2, last(purchasedetail.mrp) as mrp2, last(Excise) as excise2,last(CstSuffered) as CstSuffered2, " & _
        " last(purchasedetail.discountper) as discountper2,0 as discountrs2,0 as DisForNet2 from purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno " & _
        " where pno1 in (Select distinct pno1 from sale left join saledetail on sale.invno=saledetail.invno Where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#)" & _
        " group by  sdate,purchasedetail.taxper,purchasedetail.pno1)group by taxper2,pno2 order by taxper2,pno2"


        sCondition = Rs

        If Rs0.State = 1 Then Rs0.Close()
        Rs0 = Nothing
        Rs0 = New ADODB.Recordset
        Rs0.Open(sCondition, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' With no purchase rows, both summaries are skipped and only the connection is closed.
        If Rs0.RecordCount <> 0 Then

            ' Primes the previous tax name. j = 1 still forces the first group to start.
            tmppno1 = Rs0.Fields("taxper").Value

            j = 0
            cfg = 0


            Do While (Rs0.State = 1 AndAlso Rs0.EOF = False)

                I1 = Rs0.AbsolutePosition
                I2 = I1
                If Val(I2) = 1 Then
                    SK = pmsSetProcess("Please Wait !!! Preparing Report.....", "Input Tax Preparation.....")
                ElseIf pmsProcessStatus(SK, "") Then
                    If cn.State = 1 Then cn.Close()
                    Exit Sub
                End If

                cmpnm = "Gathering Information....."


                ' j counts rows read. j = 1 marks the first row, and j > 1 means there is an
                ' earlier group to write out.
                j = j + 1

                ' The quantity comes from the first sale tax name mapped to this purchase tax,
                ' with RsPur summed for that name and this product. Example: two RsPur rows of 5
                ' and 7 billed give tibill 12.
                rsTempTax.Filter = "txpp='" & Rs0.Fields("taxper").Value & "'"

                tibill = 0
                Qtyfree = 0

                ' Without a mapped sale tax name, both quantities stay 0, so the product adds no
                ' amount.
                If rsTempTax.RecordCount > 0 Then

                    RsPur.Filter = "taxper='" & rsTempTax.Fields("taxper2").Value & "' and pno2=" & Rs0.Fields("pno2").Value

                    If RsPur.RecordCount > 0 Then

                        Do While (RsPur.State = 1 AndAlso RsPur.EOF = False)
                            tibill = tibill + Val(RsPur.Fields("qtybilled").Value)
                            Qtyfree = Qtyfree + Val(RsPur.Fields("qtyfree").Value)

                            RsPur.MoveNext()
                        Loop

                    End If
                End If
                ' Clears both filters, so the next row's lookups start from the full sets.
                RsPur.Filter = ADODB.FilterGroupEnum.adFilterNone
                rsTempTax.Filter = ADODB.FilterGroupEnum.adFilterNone

                invno = Rs0.Fields("taxper").Value

                ' A change of purchase tax name closes the previous group and opens a new row
                ' label.
                If invno <> tmppno1 Or j = 1 Then

                    If j > 1 Then
                        ' Writes the finished group: amount, tax, their sum, and the amount raised
                        ' by perval. Example: cfg 2000 with perval 10 gives 2200. The group's
                        ' figures are then added to the grand totals.
                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(Val(cfg), "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(dblNewVatAmt1), "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(cfg) + Val(dblNewVatAmt1), "########0.00"))
                        costwithGst = Val(cfg) + Val(cfg) * Val(perval) / 100
                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(costwithGst), "########0.00"))
                        cfsk = cfsk + (Val(cfg) + Val(dblNewVatAmt1))
                        Tstask = Tstask + Val(dblNewVatAmt1)
                        cfgsk = cfgsk + Val(cfg)
                        costwithGstsk = costwithGstsk + Val(costwithGst)
                        dblNewVatAmt1 = 0
                        costwithGst = 0
                        ' The row advances only when the group's amount is positive. Otherwise the
                        ' next group writes its name and figures over the same row, though the
                        ' zero group is already in the grand totals.
                        If cfg > 0 Then
                            i = myform.MSHFlexGrid1.rows
                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                        End If
                        cfg = 0
                    End If

                    ' Labels the row with the tax name of the group now starting.
                    myform.MSHFlexGrid1.set_TextMatrix(i, 0, Rs0.Fields("taxper").Value)

                End If

                ' Group amount grows by quantity sold times latest purchase rate. Example: 12 × 50
                ' adds 600.
                cfg = cfg + Val(tibill) * Val(Rs0.Fields("purchaserate").Value)

                taxname = Rs0.Fields("taxper").Value
                ' Here the tax is worked out on the summed sale quantities, priced at the latest
                ' purchase rate.
                gno = tibill
                sno = Qtyfree
                tino = Rs0.Fields("purchaserate").Value

                purTxDef = Rs0.Fields("discountper").Value
                Ctax = 0
                Ctax = Rs0.Fields("orgmrp").Value
                If Ctax <> 0 Then
                    MRP = Ctax
                Else
                    MRP = Rs0.Fields("mrp").Value
                End If

                Excise = Rs0.Fields("Excise").Value + Rs0.Fields("CstSuffered").Value

                If rsSal.State = 1 Then rsSal.Close()
                rsSal.Open("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxname)), "'", "''") & "' order by orderby", cn, ADODB.CursorTypeEnum.adOpenStatic)

                pc = 0
                If IsDBNull(Rs0.Fields("actualrate").Value) = False Then
                    pc = Val(Rs0.Fields("actualrate").Value)
                End If

                ' As in the detail section, the rate returned by RG_GetSaleRate from actualrate,
                ' the purchase rate and the components becomes the unit price.
                tino = RG_GetSaleRate(pc, Rs0.Fields("purchaserate").Value, rsSal)


                If rsSal.RecordCount > 0 Then rsSal.MoveFirst()
                dblTaxAmt = 0
                dblClacOnExc = 0
                AfterTax = 0
                Stotaxper = 0
                FirstTaxAmt = 0
                stotaxamt2 = 0
                stotaxamt = 0
                GstTotal = 0
                Stotaxper2 = 0

                Do While (rsSal.State = 1 AndAlso rsSal.EOF = False)
                    GstTotal = GstTotal + Stotaxper

                    Stx = rsSal.Fields("taxsur").Value
                    afterbefore = rsSal.Fields("afterbefore").Value
                    taxonrate = rsSal.Fields("taxonrate").Value
                    taxonfree = rsSal.Fields("taxonfree").Value
                    calculateon = rsSal.Fields("calculateon").Value
                    lessperonamt = rsSal.Fields("lessperonamt").Value

                    'Code Start For Calculating VAT Amount on the basis of Rate Column
                    'It is assumed that there is separate tax-entry for CST

                    If taxonrate = 1 Then

                        If taxonfree = False Then

                            purVat1 = tino * gno
                            purVat = tino * gno

                        Else

                            purVat1 = tino * (gno + sno)
                            purVat = tino * (gno + sno)

                        End If

                        If DisAmt > 0 Then
                            ActualTaxAmt = DisAmt
                        Else
                            ActualTaxAmt = (purVat * purTxDef) / 100
                        End If

                    ElseIf taxonrate = 2 Then

                        If taxonfree = False Then
                            purVat1 = MRP * gno
                        Else
                            purVat1 = MRP * (gno + sno)
                        End If

                        ActualTaxAmt = 0

                    ElseIf taxonrate = 3 Then

                        If taxonfree = False Then
                            purVat1 = ((100 / (100 + Val(rsSal.Fields("percent").Value))) * MRP) * gno
                        Else
                            purVat1 = ((100 / (100 + Val(rsSal.Fields("percent").Value))) * MRP) * (gno + sno)
                        End If

                        ActualTaxAmt = 0

                    End If


                    If calculateon = 2 Then
                        purVat1 = purVat1
                    Else
                        purVat1 = purVat1 + Stotaxper

                    End If

                    If lessperonamt <> 0 Then
                        purVat1 = purVat1 - ((purVat1 * lessperonamt) / 100)
                    End If

                    If taxonrate = 1 Then

                        If Excise <> 0 Then
                            purVat1 = purVat1 + (Excise * gno)
                        End If
                    End If

                    If ActualTaxPer > 0 Then
                        ActualTaxAmt = ActualTaxAmt - ((ActualTaxAmt * ActualTaxPer) / 100)
                    End If

                    dblTaxAmt = 0

                    AfterapplyTaxAmt = purVat1
                    stotaxamt2 = AfterapplyTaxAmt

                    If Val(rsSal.Fields("percent").Value) >= 0 Then


                        If rsSal.Fields("taxsur").Value = 2 Then

                            If calculateon = 2 Then
                                stotaxamt2 = FirstTaxAmt
                            Else
                                stotaxamt2 = stotaxamt
                            End If

                        End If

                        If rsSal.Fields("afterbefore").Value = 1 Then

                            dblAfterAmt = stotaxamt2 - ActualTaxAmt

                        Else
                            dblAfterAmt = stotaxamt2

                        End If

                        If rsSal.Fields("afterbefore").Value = 1 Then

                            If rsSal.Fields("taxsur").Value = 3 Then

                                Stotaxper2 = stotaxamt - Stotaxper2 + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                tt = tt + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                AfterapplyTaxAmt = AfterapplyTaxAmt - ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                            Else

                                stotaxamt = stotaxamt - Stotaxper2 + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                Stotaxper = Stotaxper + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                dblTaxAmt = ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                AfterapplyTaxAmt = AfterapplyTaxAmt + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                dblClacOnExc = (stotaxamt2 - ActualTaxAmt)

                            End If

                        Else

                            If rsSal.Fields("taxsur").Value = 3 Then
                                Stotaxper2 = stotaxamt - Stotaxper2 + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                tt = tt + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                AfterapplyTaxAmt = AfterapplyTaxAmt - ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                            Else

                                stotaxamt = stotaxamt - Stotaxper2 + (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                Stotaxper = Stotaxper + (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                dblTaxAmt = (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                AfterapplyTaxAmt = AfterapplyTaxAmt + (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                dblClacOnExc = stotaxamt2

                            End If

                        End If

                        If FirstTaxAmt = 0 Then
                            FirstTaxAmt = Stotaxper
                        End If

                        If rsSal.Fields("taxsur").Value = 1 Then
                            stotaxamt2 = AfterapplyTaxAmt
                        ElseIf rsSal.Fields("taxsur").Value = 3 Then
                            stotaxamt2 = AfterapplyTaxAmt
                        End If

                        CalFlag = 0

                        tmpi = 1
                        ' There is no party filter here: every component with a nonnegative
                        ' percent adds its tax, rounded to two decimals.
                        dblNewVatAmt1 = dblNewVatAmt1 + Format(Val(dblTaxAmt), "########0.00")

                    End If

                    rsSal.MoveNext()
                Loop

                ' Remembers this row's tax name for the group-change test.
                tmppno1 = Rs0.Fields("taxper").Value

                Rs0.MoveNext()

            Loop

            ' Writes out the last group. Unlike the in-loop write, the row always advances here.
            If j > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(Val(cfg), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(dblNewVatAmt1), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(cfg) + Val(dblNewVatAmt1), "########0.00"))
                costwithGst = Val(cfg) + Val(cfg) * Val(perval) / 100
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(costwithGst), "########0.00"))
                cfsk = cfsk + (Val(cfg) + Val(dblNewVatAmt1))
                Tstask = Tstask + Val(dblNewVatAmt1)
                cfgsk = cfgsk + Val(cfg)
                costwithGstsk = costwithGstsk + Val(costwithGst)
                dblNewVatAmt1 = 0
                costwithGst = 0
                cfg = 0
                i = myform.MSHFlexGrid1.rows
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            End If

            ' Purchase grand totals row in yellow: amount, tax, amount plus tax, and amount with
            ' profit.
            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "GST TOTAL:")

            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(Val(cfgsk), "########0.00"))

            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 2
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(Tstask), "########0.00"))

            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 3
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(cfsk), "########0.00"))

            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(costwithGstsk), "########0.00"))

            ' A blank spacer row, then the sale summary heading on its own row.
            i = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            i = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            myform.MSHFlexGrid1.ROW = i
            myform.MSHFlexGrid1.COL = 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, "TAX INFO FOR SALE")

            i = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

            ' Clears group state before the sale pass. Excise is zeroed because sale rows never
            ' set it, so the last purchase row's excise would otherwise be added to rate-based
            ' sale bases.
            dblNewVatAmt1 = 0
            cfg = 0
            j = 0
            invno = ""
            tmppno1 = ""
            Excise = 0

            ' Accounts of tax plans used on sale lines within the range, appended to the codes
            ' already collected.
            SQL1 = "SELECT  distinct taxplan.account FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN taxplan " & _
            " ON saledetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  "

            If rscon.State = 1 Then rscon.Close()
            rscon = Nothing
            rscon = New ADODB.Recordset
            rscon.Open(SQL1, cn, ADODB.CursorTypeEnum.adOpenStatic)

            Do While (rscon.State = 1 AndAlso rscon.EOF = False)
                If taccode = "" Then
                    taccode = rscon.Fields("account").Value
                Else
                    taccode = taccode & "," & rscon.Fields("account").Value
                End If
                rscon.MoveNext()
            Loop

            If taccode = "" Then
                Exit Sub
            End If

            If rsAda.State = 1 Then rsAda.Close()
            rsAda = Nothing
            rsAda = New ADODB.Recordset
            ' Reloads rsAda from the collected codes before the sale pass.
            rsAda.Open("select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & taccode & ") order by pcode", cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Each taxed sale line is read individually, ordered by tax name so each group's lines
            ' are consecutive.
            Rs = "SELECT invdate, saledetail.amount,discount,taxper, quantity,freequantity, rate, discountper, disfornet , discountrs, orgmrp, mrp, OrgRate FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno " & _
            "WHERE isnull(taxper)=false and invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#   order by taxper"

            sCondition = Rs

            If Rs0.State = 1 Then Rs0.Close()
            Rs0 = Nothing
            Rs0 = New ADODB.Recordset
            Rs0.Open(sCondition, cn, ADODB.CursorTypeEnum.adOpenStatic)

            If Rs0.RecordCount <> 0 Then

                tmppno1 = Rs0.Fields("taxper").Value
                j = 0

                Do While (Rs0.State = 1 AndAlso Rs0.EOF = False)

                    j = j + 1

                    invno = Rs0.Fields("taxper").Value

                    ' A change of sale tax name closes the previous group, just as in the purchase
                    ' summary.
                    If invno <> tmppno1 Or j = 1 Then

                        If j > 1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(Val(cfg), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(dblNewVatAmt1), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(cfg) + Val(dblNewVatAmt1), "########0.00"))
                            costwithGst = Val(cfg) + Val(cfg) * Val(perval) / 100
                            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(costwithGst), "########0.00"))
                            saleCfsk = saleCfsk + (Val(cfg) + Val(dblNewVatAmt1))
                            saleTstask = saleTstask + Val(dblNewVatAmt1)
                            saleCfgsk = saleCfgsk + Val(cfg)
                            saleCostwithGstsk = saleCostwithGstsk + Val(costwithGst)
                            cfg = 0
                            dblNewVatAmt1 = 0
                            costwithGst = 0
                            ' In the sale pass the row always advances after a group is written,
                            ' even when its amount is 0.
                            i = myform.MSHFlexGrid1.rows
                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(i, 0, Rs0.Fields("taxper").Value)

                    End If

                    ' Group amount grows by quantity times sale rate. Example: 3 × 250 adds 750.
                    cfg = Val(cfg) + Val(Rs0.Fields("quantity").Value * Rs0.Fields("rate").Value)
                    Amt = Rs0.Fields("amount").Value
                    ' ActualTaxAmt starts as the line's discount. A component with taxonrate 1, 2
                    ' or 3 replaces it before it is used.
                    ActualTaxAmt = Rs0.Fields("discount").Value
                    stotaxamt = 0

                    taxname = Rs0.Fields("taxper").Value
                    ' Sale quantity, free quantity and rate feed the same component calculation
                    ' used for purchases.
                    gno = Rs0.Fields("quantity").Value
                    sno = Rs0.Fields("freequantity").Value
                    tino = Rs0.Fields("rate").Value
                    purTxDef = Rs0.Fields("discountper").Value
                    DisRs = Rs0.Fields("disfornet").Value + Rs0.Fields("discountrs").Value

                    Ctax = 0
                    Ctax = Rs0.Fields("orgmrp").Value
                    ' Unlike the purchase passes, orgmrp is passed through Val before the nonzero
                    ' test.
                    If Val(Ctax) <> 0 Then
                        MRP = Val(Ctax)
                    Else
                        MRP = Rs0.Fields("mrp").Value
                    End If

                    If rsSal.State = 1 Then rsSal.Close()
                    rsSal.Open("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxname)), "'", "''") & "' order by orderby", cn, ADODB.CursorTypeEnum.adOpenStatic)

                    ' Here RG_GetSaleRate receives the line's orgrate and rate, and its result
                    ' becomes the unit price.
                    tino = RG_GetSaleRate(Rs0.Fields("orgrate").Value, Rs0.Fields("rate").Value, rsSal)

                    If rsSal.RecordCount > 0 Then rsSal.MoveFirst()
                    dblTaxAmt = 0
                    dblClacOnExc = 0
                    AfterTax = 0
                    Stotaxper = 0
                    FirstTaxAmt = 0
                    stotaxamt2 = 0
                    stotaxamt = 0
                    GstTotal = 0
                    Stotaxper2 = 0

                    Do While (rsSal.State = 1 AndAlso rsSal.EOF = False)
                        GstTotal = GstTotal + Stotaxper

                        Stx = rsSal.Fields("taxsur").Value
                        afterbefore = rsSal.Fields("afterbefore").Value
                        taxonrate = rsSal.Fields("taxonrate").Value
                        taxonfree = rsSal.Fields("taxonfree").Value
                        calculateon = rsSal.Fields("calculateon").Value
                        lessperonamt = rsSal.Fields("lessperonamt").Value

                        If taxonrate = 1 Then

                            If taxonfree = False Then

                                purVat1 = tino * gno
                                purVat = tino * gno

                            Else

                                purVat1 = tino * (gno + sno)
                                purVat = tino * (gno + sno)

                            End If

                            If DisAmt > 0 Then
                                ActualTaxAmt = DisAmt
                            Else
                                ActualTaxAmt = (purVat * purTxDef) / 100
                            End If

                        ElseIf taxonrate = 2 Then

                            If taxonfree = False Then
                                purVat1 = MRP * gno
                            Else
                                purVat1 = MRP * (gno + sno)
                            End If

                            ActualTaxAmt = 0

                        ElseIf taxonrate = 3 Then

                            If taxonfree = False Then
                                purVat1 = ((100 / (100 + Val(rsSal.Fields("percent").Value))) * MRP) * gno
                            Else
                                purVat1 = ((100 / (100 + Val(rsSal.Fields("percent").Value))) * MRP) * (gno + sno)
                            End If

                            ActualTaxAmt = 0

                        End If


                        If calculateon = 2 Then
                            purVat1 = purVat1
                        Else
                            purVat1 = purVat1 + Stotaxper

                        End If

                        If lessperonamt <> 0 Then
                            purVat1 = purVat1 - ((purVat1 * lessperonamt) / 100)
                        End If

                        If taxonrate = 1 Then

                            If Excise <> 0 Then
                                purVat1 = purVat1 + (Excise * gno)
                            End If
                        End If

                        If ActualTaxPer > 0 Then
                            ActualTaxAmt = ActualTaxAmt - ((ActualTaxAmt * ActualTaxPer) / 100)
                        End If

                        dblTaxAmt = 0

                        AfterapplyTaxAmt = purVat1
                        stotaxamt2 = AfterapplyTaxAmt

                        If Val(rsSal.Fields("percent").Value) >= 0 Then


                            If rsSal.Fields("taxsur").Value = 2 Then

                                If calculateon = 2 Then
                                    stotaxamt2 = FirstTaxAmt
                                Else
                                    stotaxamt2 = stotaxamt
                                End If

                            End If

                            If rsSal.Fields("afterbefore").Value = 1 Then

                                dblAfterAmt = stotaxamt2 - ActualTaxAmt

                            Else
                                dblAfterAmt = stotaxamt2

                            End If

                            If rsSal.Fields("afterbefore").Value = 1 Then

                                If rsSal.Fields("taxsur").Value = 3 Then

                                    Stotaxper2 = stotaxamt - Stotaxper2 + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                    tt = tt + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                    AfterapplyTaxAmt = AfterapplyTaxAmt - ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                Else

                                    stotaxamt = stotaxamt - Stotaxper2 + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                    Stotaxper = Stotaxper + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                    dblTaxAmt = ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                    AfterapplyTaxAmt = AfterapplyTaxAmt + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100

                                    dblClacOnExc = (stotaxamt2 - ActualTaxAmt)

                                End If

                            Else

                                If rsSal.Fields("taxsur").Value = 3 Then
                                    Stotaxper2 = stotaxamt - Stotaxper2 + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                    tt = tt + ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                    AfterapplyTaxAmt = AfterapplyTaxAmt - ((stotaxamt2 - ActualTaxAmt) * rsSal.Fields("percent").Value) / 100
                                Else

                                    stotaxamt = stotaxamt - Stotaxper2 + (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                    Stotaxper = Stotaxper + (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                    dblTaxAmt = (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                    AfterapplyTaxAmt = AfterapplyTaxAmt + (stotaxamt2 * rsSal.Fields("percent").Value) / 100
                                    dblClacOnExc = stotaxamt2

                                End If

                            End If

                            If FirstTaxAmt = 0 Then
                                FirstTaxAmt = Stotaxper
                            End If

                            If rsSal.Fields("taxsur").Value = 1 Then
                                stotaxamt2 = AfterapplyTaxAmt
                            ElseIf rsSal.Fields("taxsur").Value = 3 Then
                                stotaxamt2 = AfterapplyTaxAmt
                            End If

                            CalFlag = 0

                            tmpi = 1
                            ' Every component with a nonnegative percent adds its rounded tax to
                            ' the group's sale tax.
                            dblNewVatAmt1 = dblNewVatAmt1 + Format(Val(dblTaxAmt), "########0.00")

                        End If

                        rsSal.MoveNext()
                    Loop

                    tmppno1 = Rs0.Fields("taxper").Value

                    Rs0.MoveNext()

                Loop

                ' Writes out the last sale group and adds it to the sale grand totals.
                If j > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(Val(cfg), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(dblNewVatAmt1), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(cfg) + Val(dblNewVatAmt1), "########0.00"))
                    costwithGst = Val(cfg) + Val(cfg) * Val(perval) / 100
                    myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(costwithGst), "########0.00"))
                    saleCfsk = saleCfsk + (Val(cfg) + Val(dblNewVatAmt1))
                    saleTstask = saleTstask + Val(dblNewVatAmt1)
                    saleCfgsk = saleCfgsk + Val(cfg)
                    saleCostwithGstsk = saleCostwithGstsk + Val(costwithGst)
                    cfg = 0
                    dblNewVatAmt1 = 0
                    costwithGst = 0
                    i = myform.MSHFlexGrid1.rows
                    myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                End If

                ' Sale grand totals row, in the same four columns as the purchase one.
                myform.MSHFlexGrid1.ROW = i
                myform.MSHFlexGrid1.COL = 0
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 0, "GST TOTAL:")

                myform.MSHFlexGrid1.ROW = i
                myform.MSHFlexGrid1.COL = 1
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(Val(saleCfgsk), "########0.00"))

                myform.MSHFlexGrid1.ROW = i
                myform.MSHFlexGrid1.COL = 2
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(saleTstask), "########0.00"))

                myform.MSHFlexGrid1.ROW = i
                myform.MSHFlexGrid1.COL = 3
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(saleCfsk), "########0.00"))

                myform.MSHFlexGrid1.ROW = i
                myform.MSHFlexGrid1.COL = 4
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(saleCostwithGstsk), "########0.00"))

                i = myform.MSHFlexGrid1.rows
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

                i = myform.MSHFlexGrid1.rows
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

                myform.MSHFlexGrid1.ROW = i
                myform.MSHFlexGrid1.COL = 0
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                ' Sale tax total minus purchase tax total. Example: 1800 − 1200 shows 600, and the
                ' figure is negative when purchase tax is larger.
                myform.MSHFlexGrid1.set_TextMatrix(i, 0, "DIFF. AMT TO PAY")

                myform.MSHFlexGrid1.ROW = i
                myform.MSHFlexGrid1.COL = 2
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(saleTstask) - Val(Tstask), "########0.00"))

                i = myform.MSHFlexGrid1.rows
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

                ' Closes the progress display and the connection once the report is complete.
                pmsCloseProcess(SK)
                If cn.State = 1 Then cn.Close()

            Else
                ' With no taxed sale lines, the sale totals and difference rows are not written.
                pmsCloseProcess(SK)
                If cn.State = 1 Then cn.Close()
            End If

        Else
            ' Reached when the purchase query returned no rows, so only the headings remain in the
            ' grid.
            If cn.State = 1 Then cn.Close()
        End If

    End Sub

End Class
