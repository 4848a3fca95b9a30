' Fills the caller's form grid with a pack report for the chosen parties and period. Seven fixed
' columns describe each pack line and its order, followed by one column per product, and a row's
' pack quantity goes only in its own product's column. A first query decides the product columns
' and records each product's grid column in ArrProduct. A second query yields the rows, and each
' row looks up its pno1 in ArrProduct to find where its quantity goes. The party list comes from
' P_TPROD1 and the period from p_Dt1 and p_Dt2, while cdt1 and cdt2 only feed the captions.
Option Strict Off
Option Explicit On

Partial Public Class EvneVex
    Public Sub MR_GPDetail_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal trans As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' From here on a failing statement is skipped and the next one runs, so a bad field value
        ' or a failed query leaves cells or the whole grid blank instead of raising.
        On Error Resume Next
        Dim k, cntrow, rsProduct As Object
        Dim i As Integer
        Dim ToCol, ToRow, TotRows As Object
        Dim Col, Row As Integer
        Dim Ctr, EndCtr As Object
        Dim TempOR As Object

        'Connection String
        Dim conPMS As New ADODB.Connection
        conPMS.Open(constring)

        Dim R2 As Object
        R2 = 0

        Dim PCol, PRow, CurPos, Progress As Integer
        Dim PStr1, PStr2 As String
        Dim Pos, errnum As Integer
        Dim Clms As Long
        Dim sSQL1, cdt2str, fromdate, todate As String
        Dim TProd() As String
        Dim test() As String
        Dim TempCDt1, TempCDt2, TempCDt3, postingdatetemp, currentstockDatetemp As Date
        Dim balamt As Double
        'Record Sets 

        Dim rsRec As New ADODB.Recordset


        '........For Product ROWS..... Added Date 27/7/2005
        Dim rsPInvCount As New ADODB.Recordset
        Dim rsPro As New ADODB.Recordset
        Dim rsgeneric As New ADODB.Recordset
        Dim rsOpnPur As New ADODB.Recordset
        Dim rsOpnSal As New ADODB.Recordset
        Dim rsOpnStk As New ADODB.Recordset
        Dim rsPInv As New ADODB.Recordset
        Dim rsPur As New ADODB.Recordset
        Dim rsSale As New ADODB.Recordset

        Dim rsPro1 As New ADODB.Recordset
        Dim rsSubAcc As New ADODB.Recordset
        Dim rsPinvMrp As New ADODB.Recordset
        '........For Product ROWS..... Added Date 27/7/2005
        Dim rsPProduct, rsMRPLPack As New ADODB.Recordset
        Dim rsVAT As New ADODB.Recordset
        Dim rsMRP As New ADODB.Recordset
        Dim rsIType As New ADODB.Recordset
        Dim rsProduct1, rsTempPinv, srsTempPinv, rsDam As New ADODB.Recordset
        Dim rsOpnDSl, rsSRet, rsPRet, rsPt, rsKacha As New ADODB.Recordset
        Dim rsphysic, rsVirtual, rsVProduct As New ADODB.Recordset
        Dim TProdArrLen As Integer
        Dim RefArr() As Object
        '............Array Defined....
        Dim ProdArr(100) As Object
        Dim PrArrPos As Integer


        Dim TpCode() As String
        Dim ProductArray(,) As Object
        Dim Msg As String
        Dim PercPos As Integer
        Dim TempCDt As Date
        Dim MRPTempStr As String
        Dim OrdValue1 As Double
        Dim sVatPer As String
        Dim sAddVatPer As String

        Dim rsOrd As New ADODB.Recordset
        Dim rsinv As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim rsParty As New ADODB.Recordset
        Dim rsDistrict As New ADODB.Recordset
        Dim rsPack As New ADODB.Recordset
        Dim rsPackdetail As New ADODB.Recordset
        Dim rsTP As New ADODB.Recordset
        Dim rsStfMember As New ADODB.Recordset
        Dim rsSaleMan As New ADODB.Recordset
        Dim rsGrpno As New ADODB.Recordset
        Dim groupno As Object

        Dim RowCnt, colm As Integer


        Dim ArrRowHd() As Object
        ReDim ArrRowHd(100)
        ' ArrRowHd is read from index 1. Entries 1 to 7 are the fixed headings and colm ends at 7,
        ' so the first product heading lands in entry 8, which is grid column 7.
        colm = 1
        ArrRowHd(colm) = "INV DATE"
        colm = colm + 1
        ArrRowHd(colm) = "INV NO"
        colm = colm + 1
        ArrRowHd(colm) = "PARTY"
        colm = colm + 1
        ArrRowHd(colm) = "DISTRICT"
        colm = colm + 1
        ArrRowHd(colm) = "MRO NO"
        colm = colm + 1
        ArrRowHd(colm) = "MRO DATE"
        colm = colm + 1
        ArrRowHd(colm) = "QTY"

        Dim rsprProduct As New ADODB.Recordset
        Dim ProQty As New ADODB.Recordset
        Dim PoQty As New ADODB.Recordset
        Dim ArrProduct(,) As Object
        ' With trans equal to 0 the product columns are every product of the group named VERTUAL,
        ' with no party or date filter. Otherwise they are the PHYSICAL products packed to the
        ' chosen parties inside the period.
        If trans = 0 Then
            sSQL1 = "Select product.pname,Product.pno1 from Product where ucase(ltrim(rtrim(Product.groupname)))='VERTUAL'" _
            & " order by product.pname"
        Else
            ' The ? placeholders come after the party IN list, so the values below are passed in
            ' that order: party items, then start date, then end date.
            sSQL1 = "Select distinct product.pname,Product.pno1 from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join PACK on quotation.invno=PACK.lrno)  left join PACKdetail on PACK.invno=PACKdetail.invno)left join product on PACKdetail.pno1=product.pno1)left join party on PACK.pcode=party.pcode)left join district on party.partydistrict=district.districtno where ucase(ltrim(rtrim(Product.groupname)))='PHYSICAL' and PARTY.PCODE in(" & Rpt_Marks(Rpt_Items(P_TPROD1)) & ") and PACK.invdate between ? and ? order by product.pname"
        End If
        'Using Connection String Open Method
        rsprProduct = Nothing
        rsprProduct = New ADODB.Recordset
        ' The trans 0 query has no placeholders, so it gets an empty parameter array.
        rsprProduct.Open(Rpt_CmdT(conPMS, sSQL1, If(trans = 0, New Object() {}, New Object() {Rpt_Items(P_TPROD1), Rpt_MDY(p_Dt1), Rpt_MDY(p_Dt2)})), , ADODB.CursorTypeEnum.adOpenStatic)
        If rsprProduct.RecordCount > 0 Then
            RowCnt = Val(rsprProduct.RecordCount)
            ' ReDim (RowCnt, 2) gives indexes 0 to RowCnt, one more row than there are products.
            ' The extra row stays empty, and the lookup loop further down also visits it.
            ReDim ArrProduct(RowCnt, 2)
        Else
            MsgBox("No Virtual Product Found!, Exiting")
            rsprProduct.Close()
            conPMS.Close()
            Exit Sub
        End If
        'Filling Array
        k = 0
        ' Each product takes the next heading entry and grid column. With three products, colm
        ' goes 8, 9, 10 and the products sit in grid columns 7, 8 and 9, which ArrProduct(k, 0)
        ' records beside the pno1 in ArrProduct(k, 1).
        Do While Not rsprProduct.EOF
            colm = colm + 1
            ArrRowHd(colm) = rsprProduct.Fields("pname").Value
            myform.MSHFlexGrid1.set_Colwidth(colm - 1, 2500)
            myform.MSHFlexGrid1.set_ColAlignment(colm - 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(colm - 1, 7)
            ArrProduct(k, 0) = colm - 1
            ArrProduct(k, 1) = rsprProduct.Fields("pno1").Value
            k = k + 1
            rsprProduct.MoveNext()
        Loop

        ' FOR TOTAL COLUMN
        myform.MSHFlexGrid1.rows = 2
        myform.MSHFlexGrid1.set_Cols(colm)
        For Col = 1 To colm
            myform.MSHFlexGrid1.set_TextMatrix(0, Col - 1, ArrRowHd(Col).ToString)
        Next
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_Colwidth(1, 900)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_Colwidth(2, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.mshflexgrid1.fixedrows = 1
        With myform
            .Show()
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            '----- title 
            myform.Text = "GP DETAIL REPORT "
            ' Captions use cdt1 and cdt2 in dd/MM/yy form, while the queries use p_Dt1 and p_Dt2,
            ' so both pairs must describe the same period.
            myform.Label3.Text = "GP DETAIL REPORT FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            Row = 1
            Dim Qtystr1 As Object
            Dim qtyvalue As String
            Dim TempPosi, TempPostn As String
            Dim TempPos As Object
            Dim TempPosition() As String
            Dim TotNothing As Object
            Dim Valueqty(), valueproduct() As String
            Dim Hdaray As String
            Dim CntrRow As Integer

            Dim srsSQL46, srsOredrQty, srsInvQty, strSql46 As String
            Dim rsDet As New ADODB.Recordset

            Hdaray = "purchaserate"
            qtyvalue = P_TPROD1
            Valueqty = Split(P_TPROD1, ",")
            valueproduct = Split(TotNothing, ",")
            CntrRow = 1

            ' TempPostn is a copy of P_TPROD1, and it is what the row query reads for its party
            ' list.
            TempPostn = P_TPROD1

            sSQL1 = ""
            ' Returns one row per order, pack and product for PHYSICAL products packed to the
            ' chosen parties within the period, with order and pack quantities summed per group.
            ' The alias sno holds orderin.refno and orddate holds orderin.validdate, and these
            ' fill the MRO NO and MRO DATE columns. Rows are sorted by pack date, then AUTOINC, so
            ' the grid reads in pack order.
            sSQL1 = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,PACKdetail.pno1,Product.saleableno,product.pname,sum(orderindetail.quantity) as ordqty,sum(PACKdetail.quantity) as outqty,PACK.invno,PACK.AUTOINC,PACK.invdate " _
            & " from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join PACK on quotation.invno=PACK.lrno)  left join PACKdetail on PACK.invno=PACKdetail.invno)left join product on PACKdetail.pno1=product.pno1)left join party on PACK.pcode=party.pcode)left join district on party.partydistrict=district.districtno where ucase(ltrim(rtrim(Product.groupname)))='PHYSICAL' and PARTY.PCODE in(" & Rpt_Marks(Rpt_Items(TempPostn)) & ") and PACK.invdate between ? and ? " _
            & " group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,PACKdetail.pno1,Product.saleableno,product.pname ,PACK.invno,PACK.AUTOINC,PACK.invdate" _
            & " order by PACK.invdate,PACK.AUTOINC,orderin.date,orderin.sno"
            'Using Connection String Open Method
            rs = Nothing
            rs = New ADODB.Recordset
            ' The row query applies the party list and dates whatever trans is, so a row whose
            ' pno1 has no product column gets no quantity cell.
            rs.Open(Rpt_CmdT(conPMS, sSQL1, Rpt_Items(TempPostn), Rpt_MDY(p_Dt1), Rpt_MDY(p_Dt2)), , ADODB.CursorTypeEnum.adOpenStatic)
            i = 0
            If rs.RecordCount > 0 Then
                Do While Not rs.EOF

                    'Progress Bar Function Start
                    CurPos = rs.AbsolutePosition
                    Progress = CurPos
                    PStr1 = "GP DETAIL REPORT From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(Progress) = 1 Then
                        PercPos = pmsSetProcess("Please Wait !!! Preparing Report.....", PStr1)
                    Else
                        ' A True result closes the recordsets and the connection and ends the sub
                        ' at once. The rows written so far stay in the grid.
                        If pmsProcessStatus(PercPos, "") = True Then
                            rs.Close()
                            rsprProduct.Close()
                            conPMS.Close()
                            Exit Sub
                        End If
                    End If
                    PStr2 = "Gathering Information....."
                    i = 0

                    ' A null invoice date writes a blank cell. District below is simply skipped
                    ' when null, so its cell is left untouched.
                    If Not IsDBNull(rs.Fields("invdate").Value) Then : .MSHFlexGrid1.set_TextMatrix(CntrRow, i, Format(rs.Fields("invdate").Value, "dd/MM/yy")) : Else : .MSHFlexGrid1.set_TextMatrix(CntrRow, i, "")
                    End If
                    i = i + 1
                    .MSHFlexGrid1.set_TextMatrix(CntrRow, i, rs.Fields("invNO").Value)
                    i = i + 1
                    .MSHFlexGrid1.set_TextMatrix(CntrRow, i, rs.Fields("PARTY").Value)
                    i = i + 1
                    If Not IsDBNull(rs.Fields("districtname").Value) Then : .MSHFlexGrid1.set_TextMatrix(CntrRow, i, rs.Fields("districtname").Value)
                    End If
                    i = i + 1
                    .MSHFlexGrid1.set_TextMatrix(CntrRow, i, rs.Fields("Sno").Value)
                    i = i + 1
                    .MSHFlexGrid1.set_TextMatrix(CntrRow, i, Format(rs.Fields("ORDDATE").Value, "dd/MM/yy"))

                    i = i + 1
                    .MSHFlexGrid1.set_TextMatrix(CntrRow, i, rs.Fields("ORDQTY").Value)

                    i = i + 1
                    ' TempPos is reset to 0 on every pass and is kept only when a match triggers
                    ' Exit For. An unmatched pno1 therefore ends with TempPos 0.
                    For k = 0 To UBound(ArrProduct)
                        TempPos = 0
                        If ArrProduct(k, 1) = rs.Fields("pno1").Value Then
                            TempPos = ArrProduct(k, 0)
                            Exit For
                        End If
                    Next

                    ' Product columns start at 7, so any value above 6 is a product column and 0
                    ' means no match. outqty is shown with two decimals, for example 12 becomes
                    ' 12.00.
                    If TempPos > 6 Then
                        .MSHFlexGrid1.set_TextMatrix(CntrRow, TempPos, Format(rs.Fields("outQTY").Value, "########0.00"))
                    End If


                    ' CntrRow takes the current row count as the next row to fill, then the grid
                    ' grows by one, so one empty row always follows the last filled row. Starting
                    ' with CntrRow 1 and 2 rows, after the first record the next record writes row
                    ' 2 and the grid has 3 rows.
                    CntrRow = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    rs.MoveNext()
                Loop
            End If

            ' Only recordsets still open (State 1) are closed before each reference is dropped.
            ' Ones never opened are just released.
            If Not IsNothing(rsDet) Then : If rsDet.State = 1 Then : rsDet.Close() : End If : rsDet = Nothing : End If
            If Not IsNothing(rsinv) Then : If rsinv.State = 1 Then : rsinv.Close() : End If : rsinv = Nothing : End If
            If Not IsNothing(ProQty) Then : If ProQty.State = 1 Then : ProQty.Close() : End If : ProQty = Nothing : End If
            If Not IsNothing(PoQty) Then : If PoQty.State = 1 Then : PoQty.Close() : End If : PoQty = Nothing : End If
            If Not IsNothing(rsprProduct) Then : If rsprProduct.State = 1 Then : rsprProduct.Close() : End If : rsprProduct = Nothing : End If
            If Not IsNothing(rsGrpno) Then : If rsGrpno.State = 1 Then : rsGrpno.Close() : End If : rsGrpno = Nothing : End If
            If Not IsNothing(rsPro) Then : If rsPro.State = 1 Then : rsPro.Close() : End If : rsPro = Nothing : End If
            If Not IsNothing(rsPProduct) Then : If rsPProduct.State = 1 Then : rsPProduct.Close() : End If : rsPProduct = Nothing : End If
            If Not IsNothing(rsOpnPur) Then : If rsOpnPur.State = 1 Then : rsOpnPur.Close() : End If : rsOpnPur = Nothing : End If
            If Not IsNothing(rsOpnSal) Then : If rsOpnSal.State = 1 Then : rsOpnSal.Close() : End If : rsOpnSal = Nothing : End If
            If Not IsNothing(rsOpnStk) Then : If rsOpnStk.State = 1 Then : rsOpnStk.Close() : End If : rsOpnStk = Nothing : End If
            If Not IsNothing(rsProduct1) Then : If rsProduct1.State = 1 Then : rsProduct1.Close() : End If : rsProduct1 = Nothing : End If
            If Not IsNothing(rsPur) Then : If rsPur.State = 1 Then : rsPur.Close() : End If : rsPur = Nothing : End If
            If Not IsNothing(rsSale) Then : If rsSale.State = 1 Then : rsSale.Close() : End If : rsSale = Nothing : End If
            If Not IsNothing(rsMRPLPack) Then : If rsMRPLPack.State = 1 Then : rsMRPLPack.Close() : End If : rsMRPLPack = Nothing : End If
            If Not IsNothing(rsVAT) Then : If rsVAT.State = 1 Then : rsVAT.Close() : End If : rsVAT = Nothing : End If
            If Not IsNothing(rsMRP) Then : If rsMRP.State = 1 Then : rsMRP.Close() : End If : rsMRP = Nothing : End If
            If Not IsNothing(rsIType) Then : If rsIType.State = 1 Then : rsIType.Close() : End If : rsIType = Nothing : End If
            If Not IsNothing(rsPInv) Then : If rsPInv.State = 1 Then : rsPInv.Close() : End If : rsPInv = Nothing : End If
            If Not IsNothing(rsTempPinv) Then : If rsTempPinv.State = 1 Then : rsTempPinv.Close() : End If : rsTempPinv = Nothing : End If
            If Not IsNothing(srsTempPinv) Then : If srsTempPinv.State = 1 Then : srsTempPinv.Close() : End If : srsTempPinv = Nothing : End If
            If Not IsNothing(rsDam) Then : If rsDam.State = 1 Then : rsDam.Close() : End If : rsDam = Nothing : End If
            If Not IsNothing(rsOpnDSl) Then : If rsOpnDSl.State = 1 Then : rsOpnDSl.Close() : End If : rsOpnDSl = Nothing : End If
            If Not IsNothing(rsSRet) Then : If rsSRet.State = 1 Then : rsSRet.Close() : End If : rsSRet = Nothing : End If
            If Not IsNothing(rsPRet) Then : If rsPRet.State = 1 Then : rsPRet.Close() : End If : rsPRet = Nothing : End If
            If Not IsNothing(rsPt) Then : If rsPt.State = 1 Then : rsPt.Close() : End If : rsPt = Nothing : End If
            If Not IsNothing(rsKacha) Then : If rsKacha.State = 1 Then : rsKacha.Close() : End If : rsKacha = Nothing : End If
            If Not IsNothing(rsphysic) Then : If rsphysic.State = 1 Then : rsphysic.Close() : End If : rsphysic = Nothing : End If
            If Not IsNothing(rsVirtual) Then : If rsVirtual.State = 1 Then : rsVirtual.Close() : End If : rsVirtual = Nothing : End If
            If Not IsNothing(rsVProduct) Then : If rsVProduct.State = 1 Then : rsVProduct.Close() : End If : rsVProduct = Nothing : End If
            If Not IsNothing(rsSubAcc) Then : If rsSubAcc.State = 1 Then : rsSubAcc.Close() : End If : rsSubAcc = Nothing : End If
            If Not IsNothing(rsPinvMrp) Then : If rsPinvMrp.State = 1 Then : rsPinvMrp.Close() : End If : rsPinvMrp = Nothing : End If
            If Not IsNothing(rsStfMember) Then : If rsStfMember.State = 1 Then : rsStfMember.Close() : End If : rsStfMember = Nothing : End If
            If Not IsNothing(rsSaleMan) Then : If rsSaleMan.State = 1 Then : rsSaleMan.Close() : End If : rsSaleMan = Nothing : End If


        End With

        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If

        ' Adds one more empty row below the trailing blank row the loop leaves.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' Also reached when the row query returned nothing and pmsSetProcess never ran. In that
        ' case PercPos still holds its default of 0.
        Call pmsCloseProcess(PercPos)
        conPMS.Close()
        rs = Nothing
        rsRec = Nothing
        rsOrd = Nothing
        rsinv = Nothing
        rsParty = Nothing
        rsDistrict = Nothing
        rsPack = Nothing
        rsPackdetail = Nothing
        rsProduct = Nothing

        rsPProduct = Nothing
        rsPinvMrp = Nothing
        rsMRPLPack = Nothing
        rsVAT = Nothing
        rsTempPinv = Nothing
        srsTempPinv = Nothing
        rsDam = Nothing
        rsIType = Nothing
        rsMRP = Nothing
        rsPInvCount = Nothing
        rsPro = Nothing
        rsgeneric = Nothing
        rsOpnPur = Nothing
        rsOpnSal = Nothing
        rsOpnStk = Nothing
        rsPInv = Nothing
        rsPur = Nothing
        rsSale = Nothing
        rsProduct1 = Nothing
        rsVirtual = Nothing
        rsphysic = Nothing
        rsVProduct = Nothing
        rsSubAcc = Nothing

        ' Forces a garbage collection after all references are dropped, so the released ADODB
        ' wrappers can be collected now rather than later.
        System.GC.Collect()
    End Sub


End Class
