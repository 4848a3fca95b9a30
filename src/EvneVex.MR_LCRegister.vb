' Builds an LC register in the form's MSHFlexGrid1, with nine fixed columns for invoice, party,
' district, quotation, order and quantity, then one column per product, then a godown column when
' godowns exist. A product query runs first; it sets the product columns and fills arrPno, which
' maps each product number to its grid column. A second query joins sale lines (Type1 1) and pack
' lines (Type1 2) to their orders and quotations. Each record becomes one grid row, with its
' outgoing quantity in the matching product column and added to DOCR. A yellow, bold TOTAL row
' then shows the per-column sums.
Imports PmsCls
Imports ADODB
Imports pmethod_class.myPrint.modPrintData
Imports System.Math
Imports SK_ModGlobal
Partial Public Class EvneVex
    Public Sub MR_LCRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal trans As Integer, ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal P_TPROD7 As String, ByVal P_TPROD8 As String, ByVal P_TPROD9 As String, ByVal chkval As Boolean, ByVal G_DWN1 As String, ByVal G_DWN2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and the next one runs. The Err.Number checks after
        ' opening the connection and after the main query are the only places where an error stops
        ' the report.
        On Error Resume Next
        Dim mR_data As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim I, ss As Object
        Dim M As Object
        Dim c_r, c3 As Object

        cn.Open(constring)
        ' If the connection fails, the error is shown and the sub leaves before the form is
        ' touched.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Sub
        End If
        I = 0
        Dim X, colwith, crow As Integer
        Dim MA, k3 As Object
        Dim qn, q2 As String
        Dim cu2, mStep As Integer
        Dim ccu As Long
        Dim v1, PART As String
        Dim QT_row, PCODE_W, PCODE_WWW, PQO_W, PQO_WWW As Object

        Dim rs6, rs7, rs4, rs3, rs9, rs5, rs10 As New ADODB.Recordset
        Dim rs1, rs2, rs21 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rs13 As New ADODB.Recordset
        Dim rs14 As New ADODB.Recordset
        Dim rs15 As New ADODB.Recordset
        Dim rs16 As New ADODB.Recordset
        Dim rs17 As New ADODB.Recordset
        Dim rs18 As New ADODB.Recordset
        Dim rs19 As New ADODB.Recordset
        Dim rs20 As New ADODB.Recordset
        Dim rs22 As New ADODB.Recordset
        Dim rs23 As New ADODB.Recordset
        Dim rs24 As New ADODB.Recordset
        Dim rs25 As New ADODB.Recordset
        Dim rs26 As New ADODB.Recordset
        Dim rs27 As New ADODB.Recordset
        Dim R As Object
        Dim arrPno(,) As Object
        Dim arr(15) As String
        ' With letterformat 0 the form is shown. With any other value it is hidden, but the grid
        ' is still filled the same way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| LC REGISTER ||"
        myform.Label3.Text = "LC REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        rs5 = Nothing
        rs5 = New ADODB.Recordset
        ' Only the godown count is used here. A count above zero (c3 > 0) adds the godown column
        ' and switches the main query to the versions filtered and grouped by godown.
        rs5.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", cn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs5.RecordCount > 0 Then
            c3 = 0
            c3 = rs5.RecordCount
        Else
            c3 = 0
        End If
        If rs5.State = 1 Then
            rs5.Close()
        End If
        ' colwith holds the index of the last header written. After the nine fixed headers it is
        ' 8, so arr(0) to arr(8) run from INV DATE to QTY.
        colwith = 0

        arr(colwith) = "INV DATE"
        colwith = colwith + 1
        arr(colwith) = "INV NO"
        colwith = colwith + 1
        arr(colwith) = "PARTY"
        colwith = colwith + 1
        arr(colwith) = "DISTRICT"
        colwith = colwith + 1
        arr(colwith) = "QRO NO"
        colwith = colwith + 1
        arr(colwith) = "QRO DATE"
        colwith = colwith + 1
        arr(colwith) = "MRO NO"
        colwith = colwith + 1
        arr(colwith) = "MRO DATE"
        colwith = colwith + 1
        arr(colwith) = "QTY"

        ' trans 0 takes products straight from the product table, filtered by the group list
        ' G_TPROD2 and the product list P_TPROD7. Any other value takes only products that appear
        ' on sale or pack lines for the parties in P_TPROD1 within the dates. These lists are
        ' pasted into IN clauses as they stand, so they must already be comma-separated SQL
        ' values.
        If (trans = 0) Then  'pending order
            qn = "Select product.pname,Product.pno1,Product.noofcase from Product where Product.groupname IN(" & G_TPROD2 & ") and Product.PNO1 IN(" & P_TPROD7 & ") order by product.pname"
        Else  'delivery order
            ' p_Dt1 and p_Dt2 are pasted as text between # date delimiters, so they must be in a
            ' form the database reads as a date.
            qn = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno)  left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno where saledetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            q2 = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno)  left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno where packdetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & P_TPROD1 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            ' union, not union all, so a product sold and packed gives only one column. The final
            ' order by pname puts the product columns in name order.
            qn = qn & " union " & q2 & " order by product.pname "
        End If
        rs14 = Nothing
        rs14 = New ADODB.Recordset
        rs14.Open(qn, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' arr grows to hold the nine fixed headers, one header per product and one for godown. For
        ' example, with 3 products it is resized to 8+1+3 = 12, giving indices 0 to 12: fixed 0–8,
        ' products 9–11 and godown 12.
        If rs14.RecordCount > 0 Then
            c_r = Val(rs14.RecordCount)
            ReDim arrPno(c_r, 2)
            ReDim Preserve arr(colwith + 1 + c_r)
        Else
            ' With no products there are no columns to report on, so the sub ends here.
            MsgBox("No Transaction Found!, Exiting")
            rs14.Close()
            cn.Close()
            Exit Sub
        End If

        M = 0

        ' ss starts at the nine fixed columns and goes up by one before each set_Cols. The first
        ' product therefore makes 10 columns, and its index, 9, is the last one.
        ss = 9
        ' MA starts at the first product column, 9. XX ends the loop one past the last product
        ' column and is brought back by one afterwards. With 3 products, MA is 9 and XX ends at
        ' 11.
        MA = colwith + 1
        Dim XX As Object
        Dim BTY As Object
        XX = MA
        Do While Not rs14.EOF
            colwith = colwith + 1
            ss = ss + 1
            myform.MSHFlexGrid1.set_Cols(ss)
            arr(colwith) = rs14("pname").Value
            myform.MSHFlexGrid1.set_Colwidth(colwith, 2500)
            myform.MSHFlexGrid1.set_ColAlignment(colwith, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(colwith, 7)
            ' Row M of arrPno holds the product's grid column in slot 0 and its pno1 in slot 1.
            ' The record loop searches it to place each quantity.
            arrPno(M, 0) = colwith
            arrPno(M, 1) = rs14("pno1").Value
            M = M + 1
            XX = XX + 1
            rs14.MoveNext()
        Loop
        XX = XX - 1
        ' DOCR is indexed by grid column up to the last product column. It keeps each product
        ' column's running total for the TOTAL row.
        Dim DOCR(colwith) As Double
        ' The godown column follows the last product column, and BTY keeps its index for the
        ' record loop.
        If Val(c3) > 0 Then
            colwith = colwith + 1
            BTY = colwith
            myform.MSHFlexGrid1.set_Cols(colwith + 1)
            myform.MSHFlexGrid1.set_ColAlignment(colwith, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(colwith, 1)
            myform.MSHFlexGrid1.set_Colwidth(colwith, 2000)
            arr(colwith) = "GODOWN"

        End If

        ' Row 0 holds the headers and row 1 takes the first record. Later rows are added one by
        ' one as records are written.
        myform.MSHFlexGrid1.rows = 2

        ' The header loop runs over the grid's real column count, so every column needs a matching
        ' arr entry.
        colwith = myform.MSHFlexGrid1.get_Cols()
        For X = 0 To (colwith - 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, X, arr(X).ToString)
        Next X
        ' In the flex grid's alignment values, 1 is left-centre and 7 is right-centre. Text
        ' columns go left and the QTY column goes right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_Colwidth(2, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.mshflexgrid1.fixedrows = 1
        Dim frm_obj As Object = myform
        X = 1
        Dim pur2 As String = "purchaserate"
        Dim arr1() As String
        Dim arr2() As String
        Dim SSS As String
        SSS = P_TPROD1
        arr1 = Split(P_TPROD1, ",")
        arr2 = Split(R, ",")
        ' crow is the grid row that the next record is written to.
        crow = 1
        Dim partyW As String = P_TPROD1
        qn = ""
        If Val(c3) > 0 Then

            ' The sale part joins order to quotation where the order's sno, as text, equals
            ' quotation.orderno, then quotation to sale where quotation.invno equals sale.lrno.
            ' Grouping sums order quantity and sale quantity per order, invoice, product and
            ' godown. Only godowns in G_DWN2 are kept.
            qn = " Select 1 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate,quotation.invno as qinv,quotation.invdate as qdate,godown.godownname  from (((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno)  left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno) left join godown on saledetail.godownname=godown.godownname where saledetail.PNO1 IN(" & P_TPROD7 & ") and godown.godownname in (" & G_DWN2 & ") and PARTY.PCODE in(" & partyW & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase ,sale.invno,sale.csno,sale.invdate,quotation.invno ,quotation.invdate,godown.godownname  "
            ' For packs, the outgoing quantity is quantity + freequantity + repqty − convqty.
            ' pack.AUTOINC is returned as csno so both parts have the same column names. The
            ' closing order by sorts the whole union by invoice date, then Type1, so on the same
            ' date sale rows come before pack rows.
            q2 = " Select 2 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.AUTOINC as csno,pack.invdate,quotation.invno as qinv,quotation.invdate as qdate,godown.godownname  from (((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno)  left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno) left join godown on packdetail.godownname=godown.godownname where packdetail.PNO1 IN(" & P_TPROD7 & ") and godown.godownname in (" & G_DWN2 & ") and PARTY.PCODE in(" & partyW & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase ,pack.invno,pack.AUTOINC,pack.invdate,quotation.invno ,quotation.invdate,godown.godownname order by invdate,Type1,csno,orddate2,sno2"
            ' union all keeps every row from both parts, even identical ones.
            qn = qn & " union all " & q2
        Else
            ' This is the same pair of queries as above without the godown join, filter and
            ' column. It is used when no godowns exist.
            qn = " Select 1 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate,quotation.invno as qinv,quotation.invdate as qdate  from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno)  left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno where saledetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & partyW & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase ,sale.invno,sale.csno,sale.invdate,quotation.invno ,quotation.invdate  "
            q2 = " Select 2 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.AUTOINC as csno,pack.invdate,quotation.invno as qinv,quotation.invdate as qdate  from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno)  left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno where packdetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & partyW & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase ,pack.invno,pack.AUTOINC,pack.invdate,quotation.invno ,quotation.invdate order by invdate,Type1,csno,orddate2,sno2"
            qn = qn & " union all " & q2

        End If
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' The error is cleared so that the check below only reflects the main query.
        Err.Clear()
        rs1.Open(qn, cn, ADODB.CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If cn.State = 1 Then cn.Close()
            Exit Sub
        End If

        X = 0
        QT_row = 0
        PCODE_W = "" : PCODE_WWW = ""
        PQO_W = "" : PQO_WWW = ""
        If rs1.RecordCount > 0 Then

            Do While Not rs1.EOF
                ' AbsolutePosition is 1 on the first record, which opens the progress window. For
                ' each later record, a True from pmsProcessStatus closes the recordsets and
                ' connection and leaves, keeping the rows written so far.
                cu2 = rs1.AbsolutePosition

                ccu = cu2
                v1 = "LC REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(ccu) = 1 Then
                    mStep = pmsSetProcess("Please Wait !!! Preparing Report.....", v1)
                Else
                    If pmsProcessStatus(mStep, "") = True Then
                        rs1.Close()
                        rs14.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If

                PART = "Gathering Information....."
                X = 0
                PCODE_W = Format(CDate(rs1("invdate").Value), "dd/MM/yy")
                ' A null invoice date leaves the first cell blank.
                If Not IsDBNull(rs1("invdate").Value) Then
                    frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, Format(CDate(rs1("invdate").Value), "dd/MM/yy"))
                Else
                    frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, "")

                End If
                PCODE_WWW = Format(CDate(rs1("invdate").Value), "dd/MM/yy")

                X = X + 1
                frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, rs1("invNO").Value)

                X = X + 1
                frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, rs1("PARTY").Value)

                X = X + 1
                If Not IsDBNull(rs1("districtname").Value) Then
                    frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, rs1("districtname").Value)
                End If

                X = X + 1
                frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, rs1("qinv").Value)
                X = X + 1
                frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, Format(CDate(rs1("qdate").Value), "dd/MM/yy"))
                X = X + 1
                frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, rs1("Sno").Value)
                X = X + 1
                PQO_W = Format(CDate(rs1("ORDDATE").Value), "dd/MM/yy")
                frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, Format(rs1("ORDDATE").Value, "dd/MM/yy"))
                PQO_WWW = Format(CDate(rs1("ORDDATE").Value), "dd/MM/yy")
                X = X + 1
                ' With chkval, the order quantity is shown in cases to three decimals. For
                ' example, 120 with noofcase 24 gives 5.000. A zero or missing noofcase shows
                ' 0.000.
                If chkval = True Then
                    If Val(rs1("noofcase").Value) > 0 Then
                        frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, Format((Val(rs1("ORDQTY").Value.ToString) / Val(rs1("noofcase").Value)), "########0.000"))
                    Else
                        frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, "0.000")
                    End If
                Else
                    frm_obj.MSHFlexGrid1.set_TextMatrix(crow, X, rs1("ORDQTY").Value)
                End If

                X = X + 1
                Dim av As Object
                ' This is a linear search of arrPno by pno1. k3 is reset on each pass, so it stays
                ' 0 when the record's product has no column.
                For av = 0 To UBound(arrPno, 1)
                    k3 = 0
                    If arrPno(av, 1) = rs1("pno1").Value Then
                        k3 = arrPno(av, 0)
                        Exit For
                    End If
                Next
                ' Product columns start at 9, so any column found passes this test. A k3 of 0
                ' writes no quantity and adds nothing to the totals.
                If k3 > 6 Then
                    If chkval = True Then
                        If Val(rs1("noofcase").Value) > 0 Then
                            ' With chkval, an outgoing quantity of 48 and noofcase 24 shows 2.000
                            ' in that product's column and adds 2 to DOCR for that column.
                            frm_obj.MSHFlexGrid1.set_TextMatrix(crow, k3, Format((Val(rs1("outQTY").Value) / Val(rs1("noofcase").Value)), "########0.000"))
                            DOCR(k3) = DOCR(k3) + Val((Val(rs1("outQTY").Value) / Val(rs1("noofcase").Value)))

                        Else
                            frm_obj.MSHFlexGrid1.set_TextMatrix(crow, k3, "0.000")

                        End If


                    Else
                        ' Without chkval, the raw outgoing quantity is shown and added to the
                        ' column's total.
                        frm_obj.MSHFlexGrid1.set_TextMatrix(crow, k3, Val(rs1("outQTY").Value))
                        DOCR(k3) = DOCR(k3) + Val(rs1("outQTY").Value)

                    End If
                End If

                If Val(c3) > 0 Then
                    ' The godown name goes into column BTY, after the last product column.
                    If Not IsDBNull(rs1("godownname").Value.ToString) Then
                        frm_obj.MSHFlexGrid1.set_TextMatrix(crow, BTY, rs1("godownname").Value.ToString)
                    End If
                End If

                ' crow takes the current row count, which is the index of the row about to be
                ' added. Then one row is added. For example, with 2 rows, crow becomes 2 and the
                ' grid grows to 3 rows, so each record gets a fresh row.
                crow = frm_obj.MSHFlexGrid1.rows
                frm_obj.MSHFlexGrid1.rows = frm_obj.MSHFlexGrid1.rows + 1


                rs1.MoveNext()

            Loop

        End If
        ' The record loop always leaves one empty row at the end. The TOTAL row is added after it,
        ' so a blank row separates the data from the totals. With no records, row 1 stays blank
        ' and TOTAL goes in row 2.
        crow = frm_obj.MSHFlexGrid1.rows
        frm_obj.MSHFlexGrid1.rows = frm_obj.MSHFlexGrid1.rows + 1
        ' Setting row and col picks the cell that cellbackcolor and cellFontBold act on.
        frm_obj.MSHFlexGrid1.row = crow
        frm_obj.MSHFlexGrid1.col = 2
        frm_obj.MSHFlexGrid1.cellbackcolor = (Color.Yellow)
        frm_obj.MSHFlexGrid1.cellFontBold = (True)
        frm_obj.MSHFlexGrid1.set_TextMatrix(crow, 2, "TOTAL")
        ' This loop covers only the product columns, MA to XX. Each one is coloured and bold and
        ' gets its DOCR sum, shown to three decimals when chkval is set.
        Do While MA <= XX
            frm_obj.MSHFlexGrid1.row = crow
            frm_obj.MSHFlexGrid1.col = MA
            frm_obj.MSHFlexGrid1.cellbackcolor = (Color.Yellow)
            frm_obj.MSHFlexGrid1.cellFontBold = (True)
            If chkval = True Then
                frm_obj.MSHFlexGrid1.set_TextMatrix(crow, MA, Format(Val(DOCR(MA)), "########0.000"))
            Else
                frm_obj.MSHFlexGrid1.set_TextMatrix(crow, MA, Val(DOCR(MA)))
            End If
            MA = MA + 1
        Loop

        ' Each recordset that is still open (State 1) is closed, then its reference is released.
        If Not IsNothing(rs13) Then
            If rs13.State = 1 Then rs13.Close()
            rs13 = Nothing
        End If
        If Not IsNothing(rs18) Then
            If rs18.State = 1 Then rs18.Close()
            rs18 = Nothing
        End If
        If Not IsNothing(rs17) Then
            If rs17.State = 1 Then rs17.Close()
            rs17 = Nothing
        End If
        If Not IsNothing(rs16) Then
            If rs16.State = 1 Then rs16.Close()
            rs16 = Nothing
        End If
        If Not IsNothing(rs15) Then
            If rs15.State = 1 Then rs15.Close()
            rs15 = Nothing
        End If
        If Not IsNothing(rs14) Then
            If rs14.State = 1 Then rs14.Close()
            rs14 = Nothing
        End If
        If Not IsNothing(rs2) Then
            If rs2.State = 1 Then rs2.Close()
            rs2 = Nothing
        End If
        If Not IsNothing(rs19) Then
            If rs19.State = 1 Then rs19.Close()
            rs19 = Nothing
        End If
        If Not IsNothing(rs20) Then
            If rs20.State = 1 Then rs20.Close()
            rs20 = Nothing
        End If
        If Not IsNothing(rs21) Then
            If rs21.State = 1 Then rs21.Close()
            rs21 = Nothing
        End If
        If Not IsNothing(rs22) Then
            If rs22.State = 1 Then rs22.Close()
            rs22 = Nothing
        End If
        If Not IsNothing(rs23) Then
            If rs23.State = 1 Then rs23.Close()
            rs23 = Nothing
        End If
        If Not IsNothing(rs25) Then
            If rs25.State = 1 Then rs25.Close()
            rs25 = Nothing
        End If
        If Not IsNothing(rs24) Then
            If rs24.State = 1 Then rs24.Close()
            rs24 = Nothing
        End If
        If Not IsNothing(rs12) Then
            If rs12.State = 1 Then rs12.Close()
            rs12 = Nothing
        End If
        If Not IsNothing(rs11) Then
            If rs11.State = 1 Then rs11.Close()
            rs11 = Nothing
        End If
        If Not IsNothing(rs26) Then
            If rs26.State = 1 Then rs26.Close()
            rs26 = Nothing
        End If
        If Not IsNothing(rs10) Then
            If rs10.State = 1 Then rs10.Close()
            rs10 = Nothing
        End If
        If Not IsNothing(rs9) Then
            If rs9.State = 1 Then rs9.Close()
            rs9 = Nothing
        End If
        If Not IsNothing(rs8) Then
            If rs8.State = 1 Then rs8.Close()
            rs8 = Nothing
        End If
        If Not IsNothing(rs7) Then
            If rs7.State = 1 Then rs7.Close()
            rs7 = Nothing
        End If
        If Not IsNothing(rs6) Then
            If rs6.State = 1 Then rs6.Close()
            rs6 = Nothing
        End If
        If Not IsNothing(rs27) Then
            If rs27.State = 1 Then rs27.Close()
            rs27 = Nothing
        End If
        frm_obj = Nothing
        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If

        ' One more empty row is added below the TOTAL row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' Closes the progress window, using the handle from the first record.
        Call pmsCloseProcess(mStep)

        cn.Close()
        rs1 = Nothing
        rs2 = Nothing
        rs4 = Nothing
        rs14 = Nothing
        rs15 = Nothing
        rs16 = Nothing
        rs17 = Nothing
        rs18 = Nothing
        rs19 = Nothing
        rs20 = Nothing
        rs21 = Nothing
        rs22 = Nothing
        rs23 = Nothing
        rs24 = Nothing
        rs25 = Nothing
        rs26 = Nothing
        rs27 = Nothing
        rs6 = Nothing
        rs7 = Nothing
        rs8 = Nothing
        rs9 = Nothing
        rs10 = Nothing
        rs11 = Nothing
        rs12 = Nothing
        rs13 = Nothing
        System.GC.Collect()
    End Sub

End Class
