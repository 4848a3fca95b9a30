' Fills the form's MSHFlexGrid with a bill-copy register of replace-in and/or replace-out lines
' for a list of party codes and a date range. Two SQL queries, one per entry type, are built and
' then run singly or joined with UNION ALL according to rptFrom, and are sorted so that related
' rows arrive next to each other. A single pass over the recordset compares each row with
' remembered values to find breaks in party (grouped mode only), entry type and bill number. At
' each break it writes heading and subtotal rows, and after the last row it writes the final
' subtotals and a grand total. It then sets the form caption and title label, shows the form and
' closes its own connection.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports System.Data.OleDb
Partial Public Class EvneVex

    ''' <summary>
    ''' rptFrom picks the source: 1 is replace-in, 2 is replace-out and any other value is both. grp
    ''' turns on grouping by party, which adds a highlighted party heading row and party totals and
    ''' hides the name and city columns. PartyCode is a comma-joined code list placed as written
    ''' inside the SQL IN ( ) clause. cdt1 and cdt2 bound both queries inclusively and appear in the
    ''' title.
    ''' </summary>
    Public Sub AS_ReplaceInOutBillCopyRegister_150911_g160318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal PartyCode As String, ByVal rptFrom As Integer, ByVal grp As Boolean, ByVal LoginOperator As String)
        'rptFrom = 1 for replacement in, 2 for replacement out, otherwise both
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        Dim i As Integer
        Dim s As Integer
        With myform.MSHFlexGrid1

            ' FixedRows is set to 0 before Rows is set to 0, so the grid can be fully emptied. Row
            ' 0 becomes the fixed header again at the end of the routine.
            .FixedRows = 0
            .Rows = 0
            .Cols = 19
            ' In grouped mode the header is followed by a blank row 1, so the first party heading
            ' lands on row 2. That is the row the cursor is placed on at the end.
            If grp = True Then
                .Rows = .Rows + 2
            Else
                .Rows = .Rows + 1
            End If
            ' Alignment 1 is left-centred and 7 is right-centred, so every numeric column except
            ' TAX is right-aligned.
            .TextMatrix(0, 0) = "NO"
            .ColWidth(0) = 1000
            .ColAlignment(0) = 1
            .TextMatrix(0, 1) = "DATE"
            .ColWidth(1) = 1100
            .ColAlignment(1) = 1
            .TextMatrix(0, 2) = "PNAME"
            .ColWidth(2) = 3000
            .ColAlignment(2) = 1
            .TextMatrix(0, 3) = "CITY"
            .ColWidth(3) = 1800
            .ColAlignment(3) = 1
            .TextMatrix(0, 4) = "PRODUCT"
            .ColWidth(4) = 3000
            .ColAlignment(4) = 1
            .TextMatrix(0, 5) = "COMPANY"
            .ColWidth(5) = 2500
            .ColAlignment(5) = 1
            .TextMatrix(0, 6) = "BATCH"
            .ColWidth(6) = 1000
            .ColAlignment(6) = 1
            .TextMatrix(0, 7) = "SCHEME"
            .ColWidth(7) = 1000
            .ColAlignment(7) = 1
            .TextMatrix(0, 8) = "QTY"
            .ColWidth(8) = 1200
            .ColAlignment(8) = 7
            .TextMatrix(0, 9) = "FREE"
            .ColWidth(9) = 1200
            .ColAlignment(9) = 7
            .TextMatrix(0, 10) = "TOT QTY"
            .ColWidth(10) = 1200
            .ColAlignment(10) = 7
            .TextMatrix(0, 11) = "MRP"
            .ColWidth(11) = 1200
            .ColAlignment(11) = 7
            .TextMatrix(0, 12) = "MRP VALUE"
            .ColWidth(12) = 1200
            .ColAlignment(12) = 7
            .TextMatrix(0, 13) = "RATE"
            .ColWidth(13) = 1200
            .ColAlignment(13) = 7
            .TextMatrix(0, 14) = "DIS%"
            .ColWidth(14) = 1000
            .ColAlignment(14) = 7
            .TextMatrix(0, 15) = "DIS AMT"
            .ColWidth(15) = 1200
            .ColAlignment(15) = 7
            .TextMatrix(0, 16) = "TAX"
            .ColWidth(16) = 1000
            .ColAlignment(16) = 1
            .TextMatrix(0, 17) = "TAX AMT"
            .ColWidth(17) = 1200
            .ColAlignment(17) = 7
            .TextMatrix(0, 18) = "TOTAL AMT"
            .ColWidth(18) = 1500
            .ColAlignment(18) = 7

            Dim strSql As String
            ' Joins are nested from the inside out. Products get their maker's name from a second
            ' alias of party, every detail line is kept, and every replacein header in range is
            ' kept with its party, even one that has no detail lines.
            strSql = "SELECT 'Replacement IN' as TblType,replacein.creditno , replacein.creditdate, party.pname, party.city,  [product].[pname] AS ProductName, [Company].[pname] AS CompanyName, " & _
                " replaceindetail.batchno, replaceindetail.scheme, replaceindetail.quantity, replaceindetail.quantityfree, "
            strSql = strSql & " replaceindetail.mrp, replaceindetail.rate1 as netrate, replaceindetail.discountper , replaceindetail.discount, " & _
                " replaceindetail.taxtype, replaceindetail.taxamount, replaceindetail.amount " & _
                "FROM (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) " & _
                "RIGHT OUTER JOIN replaceindetail ON [product].[pno1] = replaceindetail.pno1) RIGHT OUTER JOIN " & _
                "(replacein LEFT OUTER JOIN party ON replacein.pcode = party.pcode) " & _
                "ON replaceindetail.creditno = replacein.creditno) where replacein.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and replacein.pcode in (" & PartyCode & ")"
            Dim strSql2 As String
            ' The replace-out columns are aliased to the replace-in names (invno to creditno,
            ' invdate to creditdate, freequantity to quantityfree, rate to netrate, taxper to
            ' taxtype, tax to taxamount). This lets the outer SELECT and the UNION treat both
            ' sources alike.
            strSql2 = "SELECT 'Replacement OUT' as tbltype,replaceout.invno as creditno, replaceout.invdate as creditdate, party.pname, party.city,  " & _
                "[product].[pname] AS ProductName, Company.pname AS CompanyName, replaceoutdetail.batchno, " & _
                " replaceoutdetail.scheme, replaceoutdetail.quantity, replaceoutdetail.freequantity as quantityfree, " & _
                " replaceoutdetail.mrp, replaceoutdetail.rate as netrate,replaceoutdetail.discountper , replaceoutdetail.discount, " & _
                " replaceoutdetail.taxper AS taxtype ,replaceoutdetail.tax as taxamount,replaceoutdetail.amount " & _
                "FROM  (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) " & _
                "RIGHT OUTER JOIN replaceoutdetail ON [product].[pno1] = replaceoutdetail.pno1) RIGHT OUTER JOIN " & _
                "(replaceout LEFT OUTER JOIN party ON replaceout.pcode = party.pcode) " & _
                "ON replaceoutdetail.invno = replaceout.invno) where replaceout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and replaceout.pcode in (" & PartyCode & ")"

            Dim strOrderByCls As String
            ' The text 'Replacement IN' sorts before 'Replacement OUT', so in-entries come first
            ' within each party or overall. Grouped mode sorts by pname first because the break
            ' test below compares names, not codes.
            If grp = True Then
                strOrderByCls = " order by pname,tbltype,creditdate,creditno"
            Else
                strOrderByCls = " order by tbltype,creditdate,creditno"
            End If


            Dim strTypeQuery As String
            ' The outer SELECT fixes the column order for both sources. It also applies the ORDER
            ' BY to the combined set when both are unioned.
            If rptFrom = 1 Then
                strTypeQuery = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, " & _
                    "quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " & strSql & " ) " & strOrderByCls
            ElseIf rptFrom = 2 Then
                strTypeQuery = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, " & _
                    "quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " & strSql2 & " ) " & strOrderByCls
            Else
                strTypeQuery = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, " & _
                   "quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " & strSql & " union all " & strSql2 & " ) " & strOrderByCls
            End If

            Dim rs As New ADODB.Recordset
            ' A static cursor makes RecordCount a real count. With no rows only the header, plus
            ' the blank row in grouped mode, is left in the grid.
            rs.Open(strTypeQuery, cn, CursorTypeEnum.adOpenStatic)
            If rs.RecordCount > 0 Then
                Dim RecCnt As Integer
                Dim TotPartyCnt As Integer
                Dim ChkCnt As Long
                Dim TotPrtCnt As Integer
                Dim PrintSno As Integer
                ' TotGrpCnt counts bills over the whole report, TotPrtItmCnt counts bills in the
                ' current entry-type section and TotGrpItmCnt counts bills in the current party.
                ' PrintSno counts entry-type sections inside the current party.
                Dim TotGrpCnt As Long
                Dim TotPrtItmCnt As Long
                Dim TotGrpItmCnt As Long

                Dim strCreditno As Long
                Dim strCreditDate As String
                Dim strPCode As String
                Dim strPType As String
                Dim strPName As String
                Dim strCity As String

                ' Party level totals
                Dim gtotqty As Double
                Dim gTOTqtyF As Double
                Dim gtotMrpValue As Double
                ' gtotMRP, ptotMRP and grdTotQty are summed from column 10, which holds quantity
                ' plus free quantity, not from the MRP column.
                Dim gtotMRP As Double
                Dim gtotDISCAmt As Double
                Dim gtottaxamt As Double
                Dim gtotamt As Double

                ' Grand totals
                Dim grdQty As Double
                Dim grdQtyF As Double
                Dim grdMrpValue As Double
                Dim grdTotQty As Double
                Dim grdDiscAmt As Double
                Dim grdTaxAmt As Double
                Dim grdAmt As Double

                ' Entry type level totals
                Dim tmpQty As Double
                Dim tmpQtyF As Double
                Dim ptotMrpValue As Double
                Dim ptotMRP As Double
                Dim ptotDISCAmt As Double
                Dim ptottaxamt As Double
                Dim ptotamt As Double

                TotPartyCnt = 0
                ChkCnt = 0
                TotPrtCnt = 0
                PrintSno = 0
                strCreditno = 0
                strCreditDate = ""
                strPName = ""
                strCity = ""

                gtotqty = 0
                gTOTqtyF = 0
                gtotMrpValue = 0
                gtotMRP = 0
                gtotDISCAmt = 0
                gtottaxamt = 0
                gtotamt = 0

                grdQty = 0
                grdQtyF = 0
                grdMrpValue = 0
                grdTotQty = 0
                grdDiscAmt = 0
                grdTaxAmt = 0
                grdAmt = 0

                tmpQty = 0
                tmpQtyF = 0
                ptotMrpValue = 0
                ptotMRP = 0
                ptotDISCAmt = 0
                ptottaxamt = 0
                ptotamt = 0

                TotGrpCnt = 0
                TotPrtItmCnt = 0
                TotGrpItmCnt = 0
                strPCode = ""
                RecCnt = 0

                ' Breaks are checked from the outermost level inward: party (grouped mode only),
                ' then entry type, then bill number. An outer break clears the state that inner
                ' breaks compare against.
                While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs.EOF = False
                    If grp = True Then
                        ' The party is tracked by name held in strPCode. Rows with the same pname
                        ' form one group even when their codes differ.
                        If (strPCode = "" Or strPCode <> rs.Fields("pname").Value) Then
                            ' Before a new party heading, the previous party's open type subtotal
                            ' and then its party total are written. This keeps the subtotals above
                            ' the next heading.
                            If Not strPCode = "" Then
                                If Not strPType = "" Then
                                    ' A type subtotal appears only for more than one bill. Two
                                    ' bills of three lines each give "Replacement IN Total: 2",
                                    ' while a single bill gets no subtotal row.
                                    If TotPrtItmCnt > 1 Then
                                        .Rows = .Rows + 1
                                        s = .Rows - 1
                                        If grp = True Then
                                            .TextMatrix(s, 4) = strPType & " Total: " & TotPrtItmCnt
                                        Else
                                            .TextMatrix(s, 2) = strPType & " Total: " & TotPrtItmCnt
                                        End If
                                        .TextMatrix(s, 8) = tmpQty
                                        .TextMatrix(s, 9) = CStr(tmpQtyF)
                                        .TextMatrix(s, 10) = ptotMRP
                                        .TextMatrix(s, 12) = Format(ptotMrpValue, "#0.00")
                                        .TextMatrix(s, 15) = Format(ptotDISCAmt, "#0.00")
                                        .TextMatrix(s, 17) = Format(ptottaxamt, "#0.00")
                                        .TextMatrix(s, 18) = Format(ptotamt, "#0.00")
                                        For i = 0 To .Cols - 1
                                            .Col = i
                                            .Row = s
                                            .CellFontItalic = True
                                        Next
                                    End If
                                    TotPrtItmCnt = 0
                                End If
                                If TotGrpItmCnt > 1 Then
                                    ' A party total appears only when the party had both entry
                                    ' types (PrintSno of 2) and more than one bill in all.
                                    ' Otherwise the type subtotal already gives the same figures.
                                    If PrintSno > 1 Then
                                        .Rows = .Rows + 1
                                        s = .Rows - 1

                                        .TextMatrix(s, 4) = "Party Total: " & TotGrpItmCnt

                                        .TextMatrix(s, 8) = gtotqty
                                        .TextMatrix(s, 9) = CStr(gTOTqtyF)
                                        .TextMatrix(s, 10) = gtotMRP
                                        .TextMatrix(s, 12) = Format(gtotMrpValue, "#0.00")
                                        .TextMatrix(s, 15) = Format(gtotDISCAmt, "#0.00")
                                        .TextMatrix(s, 17) = Format(gtottaxamt, "#0.00")
                                        .TextMatrix(s, 18) = Format(gtotamt, "#0.00")
                                        For i = 0 To .Cols - 1
                                            .Col = i
                                            .Row = s
                                            .CellFontItalic = True
                                        Next
                                    End If
                                End If
                            End If
                            ' The party heading goes in column 4 in bold on yellow. All party and
                            ' type accumulators are then zeroed and strPType is cleared, so the
                            ' type block below opens a new section without writing a subtotal a
                            ' second time.
                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 4) = rs.Fields("pname").Value
                            strPCode = rs.Fields("pname").Value
                            .Col = 4
                            .Row = .Rows - 1
                            .CellBackColor = System.Drawing.Color.Yellow
                            .CellFontBold = True
                            RecCnt = 0
                            TotPartyCnt = TotPartyCnt + 1
                            gtotqty = 0
                            gTOTqtyF = 0
                            gtotMrpValue = 0
                            gtotMRP = 0
                            gtotDISCAmt = 0
                            gtottaxamt = 0
                            gtotamt = 0
                            tmpQty = 0
                            tmpQtyF = 0
                            ptotMrpValue = 0
                            ptotMRP = 0
                            ptotDISCAmt = 0
                            ptottaxamt = 0
                            ptotamt = 0
                            TotPrtCnt = 0
                            strPType = ""
                            PrintSno = 0
                            strCreditno = 0
                            strCreditDate = ""
                            strPName = ""
                            strCity = ""
                            TotGrpItmCnt = 0
                        End If
                        ' With strPType cleared at a party break, the party's first row raises
                        ' PrintSno to 1. Its first row of the other type raises it to 2.
                        If strPCode = rs.Fields("pname").Value Then
                            If strPType <> rs.Fields("tbltype").Value Then
                                PrintSno = PrintSno + 1
                            End If
                        End If
                    End If
                    ' This block also runs on the very first row, when strPType is empty. In that
                    ' case it only opens a section and writes no subtotal.
                    If strPType = "" Or strPType <> rs.Fields("tblType").Value Then
                        If Not strPType = "" Then
                            If TotPrtItmCnt > 1 Then
                                .Rows = .Rows + 1
                                s = .Rows - 1
                                If grp = True Then
                                    .TextMatrix(s, 4) = strPType & " Total: " & TotPrtItmCnt
                                Else
                                    .TextMatrix(s, 2) = strPType & " Total: " & TotPrtItmCnt
                                End If
                                .TextMatrix(s, 8) = tmpQty
                                .TextMatrix(s, 9) = tmpQtyF
                                .TextMatrix(s, 10) = ptotMRP
                                .TextMatrix(s, 12) = Format(ptotMrpValue, "#0.00")
                                .TextMatrix(s, 15) = Format(ptotDISCAmt, "#0.00")
                                .TextMatrix(s, 17) = Format(ptottaxamt, "#0.00")
                                .TextMatrix(s, 18) = Format(ptotamt, "#0.00")
                                For i = 0 To .Cols - 1
                                    .Col = i
                                    .Row = s
                                    .CellFontItalic = True
                                Next
                            End If
                            TotPrtItmCnt = 0
                        End If
                        ' A type heading row is written only when rptFrom is exactly 3, which is
                        ' the value the caller passes when both types are wanted.
                        If rptFrom = 3 Then
                            .Rows = .Rows + 1
                            s = 0
                            s = .Rows - 1

                            If grp = True Then
                                .TextMatrix(s, 4) = rs.Fields("tbltype").Value
                                .Col = 4
                            Else
                                .TextMatrix(s, 2) = rs.Fields("tbltype").Value
                                .Col = 2
                            End If

                            .Row = s
                            .CellFontBold = True
                            .CellFontItalic = True
                        End If

                        ' Clearing the bill number, date, name and city means the first line of
                        ' the new section shows all four, even when they match the last line of
                        ' the previous section.
                        strPType = rs.Fields("tbltype").Value

                        tmpQty = 0
                        tmpQtyF = 0
                        ptotMrpValue = 0
                        ptotMRP = 0
                        ptotDISCAmt = 0
                        ptottaxamt = 0
                        ptotamt = 0
                        TotPrtCnt = 0
                        strCreditno = 0
                        strCreditDate = ""
                        strPName = ""
                        strCity = ""
                    End If

                    .Rows = .Rows + 1
                    s = 0
                    s = .Rows - 1

                    ' The bill number is shown only on a bill's first line. The three bill
                    ' counters rise once per bill, so bill 101 with three lines counts as one.
                    If strCreditno = 0 Or (strCreditno <> rs.Fields("creditno").Value) Then

                        .TextMatrix(s, 0) = rs.Fields("creditno").Value

                        strCreditno = rs.Fields("creditno").Value
                        ' Starting a new bill clears the remembered date, name and city, so each
                        ' bill's first line shows them again. Later lines of the same bill leave
                        ' those cells blank unless the value changes.
                        strCreditDate = ""
                        strPName = ""
                        strCity = ""

                        TotGrpCnt = TotGrpCnt + 1
                        TotPrtItmCnt = TotPrtItmCnt + 1
                        TotGrpItmCnt = TotGrpItmCnt + 1

                    End If
                    ' The date is compared and shown as dd/MM/yy. For 5 March 2016 that is
                    ' "05/03/16".
                    If strCreditDate = "" Or strCreditDate <> Format(rs.Fields("creditdate").Value, "dd/MM/yy") Then
                        .TextMatrix(s, 1) = Format(rs.Fields("creditdate").Value, "dd/MM/yy")
                        strCreditDate = Format(rs.Fields("creditdate").Value, "dd/MM/yy")
                    End If
                    If strPName = "" Or strPName <> rs.Fields("pname").Value Then
                        .TextMatrix(s, 2) = rs.Fields("pname").Value
                        strPName = rs.Fields("pname").Value
                    End If
                    ' A null city is treated as an empty string both when comparing and when
                    ' writing.
                    If strCity = "" Or strCity <> IIf(IsDBNull(rs.Fields("city").Value) = True, "", rs.Fields("city").Value) Then
                        .TextMatrix(s, 3) = IIf(IsDBNull(rs.Fields("city").Value) = True, "", rs.Fields("city").Value)
                        strCity = IIf(IsDBNull(rs.Fields("city").Value) = True, "", rs.Fields("city").Value)
                    End If

                    .TextMatrix(s, 4) = rs.Fields("productname").Value
                    .TextMatrix(s, 5) = rs.Fields("companyname").Value
                    .TextMatrix(s, 6) = IIf(IsDBNull(rs.Fields("batchno").Value) = True, "", rs.Fields("batchno").Value)
                    .TextMatrix(s, 7) = IIf(IsDBNull(rs.Fields("scheme").Value) = True, "", rs.Fields("scheme").Value)
                    ' A whole quantity is written as is. A fractional one is written with up to
                    ' four decimals, so 3 shows as "3" and 2.5 as "2.5".
                    If Not CInt(rs.Fields("quantity").Value) = CDbl(rs.Fields("quantity").Value) Then
                        .TextMatrix(s, 8) = Format(rs.Fields("quantity").Value, "#0.0###")
                    Else
                        .TextMatrix(s, 8) = rs.Fields("quantity").Value
                    End If
                    ' Each line adds to three totals at once: the party total (gtot...), the grand
                    ' total (grd...) and the entry-type total (tmp.../ptot...).
                    gtotqty = gtotqty + rs.Fields("quantity").Value
                    grdQty = grdQty + rs.Fields("quantity").Value
                    tmpQty = tmpQty + rs.Fields("quantity").Value
                    If Not CInt(rs.Fields("quantityfree").Value) = CDbl(rs.Fields("quantityfree").Value) Then
                        .TextMatrix(s, 9) = Format(rs.Fields("quantityfree").Value, "#0.0###")
                    Else
                        .TextMatrix(s, 9) = rs.Fields("quantityfree").Value
                    End If
                    gTOTqtyF = gTOTqtyF + rs.Fields("quantityfree").Value
                    grdQtyF = grdQtyF + rs.Fields("quantityfree").Value
                    tmpQtyF = tmpQtyF + rs.Fields("quantityfree").Value
                    ' Column 10 is quantity plus free quantity. For example, 10 plus 2 gives "12",
                    ' and 2.5 plus 1 gives "3.5" after the reformat below.
                    .TextMatrix(s, 10) = rs.Fields("quantity").Value + rs.Fields("quantityfree").Value
                    If Not CInt(Val(.TextMatrix(s, 10))) = Val(.TextMatrix(s, 10)) Then
                        .TextMatrix(s, 10) = Format(Val(.TextMatrix(s, 10)), "#0.0###")
                    End If
                    ' The totals are read back from the cell text with Val. They therefore add the
                    ' value as displayed, not the raw field.
                    gtotMRP = gtotMRP + Val(.TextMatrix(s, 10))
                    grdTotQty = grdTotQty + Val(.TextMatrix(s, 10))
                    ptotMRP = ptotMRP + Val(.TextMatrix(s, 10))

                    .TextMatrix(s, 11) = Format(rs.Fields("mrp").Value, "#0.00")
                    ' MRP value is total quantity times MRP, so 12 × 4.50 gives "54.00". The
                    ' totals add this two-decimal text, so rounding happens per line before
                    ' summing.
                    .TextMatrix(s, 12) = Format((rs.Fields("quantity").Value + rs.Fields("quantityfree").Value) * rs.Fields("mrp").Value, "#0.00")
                    gtotMrpValue = gtotMrpValue + Val(.TextMatrix(s, 12))
                    grdMrpValue = grdMrpValue + Val(.TextMatrix(s, 12))
                    ptotMrpValue = ptotMrpValue + Val(.TextMatrix(s, 12))
                    .TextMatrix(s, 13) = Format(rs.Fields("netrate").Value, "#0.00")
                    .TextMatrix(s, 14) = IIf(IsDBNull(rs.Fields("discountper").Value) = True, "", rs.Fields("discountper").Value)
                    ' Discount, tax and amount totals also add the two-decimal cell text. An
                    ' amount of 10.456 shows as "10.46" and adds 10.46.
                    .TextMatrix(s, 15) = Format(rs.Fields("discount").Value, "#0.00")
                    gtotDISCAmt = gtotDISCAmt + Val(.TextMatrix(s, 15))
                    grdDiscAmt = grdDiscAmt + Val(.TextMatrix(s, 15))
                    ptotDISCAmt = ptotDISCAmt + Val(.TextMatrix(s, 15))

                    .TextMatrix(s, 16) = IIf(IsDBNull(rs.Fields("taxtype").Value) = True, "", rs.Fields("taxtype").Value)
                    .TextMatrix(s, 17) = Format(rs.Fields("taxamount").Value, "#0.00")
                    gtottaxamt = gtottaxamt + Val(.TextMatrix(s, 17))
                    grdTaxAmt = grdTaxAmt + Val(.TextMatrix(s, 17))
                    ptottaxamt = ptottaxamt + Val(.TextMatrix(s, 17))

                    .TextMatrix(s, 18) = Format(rs.Fields("amount").Value, "#0.00")
                    gtotamt = gtotamt + Val(.TextMatrix(s, 18))
                    grdAmt = grdAmt + Val(.TextMatrix(s, 18))
                    ptotamt = ptotamt + Val(.TextMatrix(s, 18))

                    RecCnt = RecCnt + 1
                    ChkCnt = ChkCnt + 1
                    TotPrtCnt = TotPrtCnt + 1

                    rs.MoveNext()

                End While


                ' After the last row, the open type subtotal is written under the same rule of
                ' more than one bill.
                If TotPrtItmCnt > 1 Then

                    .Rows = .Rows + 1
                    s = .Rows - 1

                    If grp = True Then
                        .TextMatrix(s, 4) = strPType & " Total: " & TotPrtItmCnt
                    Else
                        .TextMatrix(s, 2) = strPType & " Total: " & TotPrtItmCnt
                    End If
                    .TextMatrix(s, 8) = tmpQty
                    .TextMatrix(s, 9) = tmpQtyF
                    .TextMatrix(s, 10) = ptotMRP
                    .TextMatrix(s, 12) = Format(ptotMrpValue, "#0.00")
                    .TextMatrix(s, 15) = Format(ptotDISCAmt, "#0.00")
                    .TextMatrix(s, 17) = Format(ptottaxamt, "#0.00")
                    .TextMatrix(s, 18) = Format(ptotamt, "#0.00")
                    For i = 0 To .Cols - 1
                        .Col = i
                        .Row = s
                        .CellFontItalic = True
                    Next
                End If

                ' In grouped mode the last party's total is written under the same two conditions
                ' as at a party break, followed by the grand total.
                If grp = True Then
                    If TotGrpItmCnt > 1 Then
                        If PrintSno > 1 Then
                            .Rows = .Rows + 1
                            s = .Rows - 1

                            .TextMatrix(s, 4) = "Party Total: " & TotGrpItmCnt

                            .TextMatrix(s, 8) = CStr(gtotqty)
                            .TextMatrix(s, 9) = gTOTqtyF
                            .TextMatrix(s, 10) = CStr(gtotMRP)
                            .TextMatrix(s, 12) = Format(gtotMrpValue, "#0.00")
                            .TextMatrix(s, 15) = Format(gtotDISCAmt, "#0.00")
                            .TextMatrix(s, 17) = Format(gtottaxamt, "#0.00")
                            .TextMatrix(s, 18) = Format(gtotamt, "#0.00")
                            For i = 0 To .Cols - 1
                                .Col = i
                                .Row = s
                                .CellFontItalic = True
                            Next
                        End If
                    End If
                    If TotGrpCnt > 0 Then
                        ' Three rows are added and the middle one is used, which leaves a blank
                        ' row on each side. If Rows was 10, it becomes 13 and the total goes on
                        ' row 11.
                        .Rows = .Rows + 3
                        s = .Rows - 2

                        ' The grand total label shows the count of bills, not of item lines.
                        .TextMatrix(s, 4) = "Grand Total: " & TotGrpCnt
                        .TextMatrix(s, 8) = grdQty
                        .TextMatrix(s, 9) = grdQtyF
                        .TextMatrix(s, 10) = grdTotQty
                        .TextMatrix(s, 12) = Format(grdMrpValue, "#0.00")
                        .TextMatrix(s, 15) = Format(grdDiscAmt, "#0.00")
                        .TextMatrix(s, 17) = Format(grdTaxAmt, "#0.00")
                        .TextMatrix(s, 18) = Format(grdAmt, "#0.00")

                        .Row = s
                        .Col = 4
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 8
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 9
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 10
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 12
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 15
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 17
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 18
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                    End If
                    ' In grouped mode name and city already appear in the party heading row, so
                    ' their columns are hidden with a width of 0.
                    .ColWidth(2) = 0
                    .ColWidth(3) = 0
                Else
                    ' The ungrouped grand total depends on at least one data row being written
                    ' (ChkCnt). Its label goes in the name column instead of column 4.
                    If ChkCnt > 0 Then
                        .Rows = .Rows + 3
                        s = .Rows - 2

                        .TextMatrix(s, 2) = "Grand Total: " & TotGrpCnt
                        .TextMatrix(s, 8) = grdQty
                        .TextMatrix(s, 9) = grdQtyF
                        .TextMatrix(s, 10) = grdTotQty
                        .TextMatrix(s, 12) = Format(grdMrpValue, "#0.00")
                        .TextMatrix(s, 15) = Format(grdDiscAmt, "#0.00")
                        .TextMatrix(s, 17) = Format(grdTaxAmt, "#0.00")
                        .TextMatrix(s, 18) = Format(grdAmt, "#0.00")

                        .Row = s
                        .Col = 2
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 8
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 9
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 10
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 12
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 15
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 17
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                        .Col = 18
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                    End If
                End If
            End If

            rs.Close()

            .FixedCols = 0
            ' Row 0 is frozen as the header again now that all rows exist.
            .FixedRows = 1
            ' The cursor starts on the first party heading (row 2, column 4) in grouped mode, or
            ' on the first data row otherwise.
            If grp = True Then
                .Col = 4
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If
        End With

        Dim RptName As String
        ' The report name follows the same rptFrom choice as the query, so any value other than 1
        ' or 2 reads "In/Out".
        If rptFrom = 1 Then
            RptName = "Replacement In"
        Else
            If rptFrom = 2 Then
                RptName = "Replacement Out"
            Else
                RptName = "Replacement In/Out"
            End If
        End If

        ' The title uses day-first dates, while the queries use month-first. For 5 March 2016 the
        ' title shows "05/03/16" and the query shows "03/05/2016".
        myform.Label3.Text = RptName & " Bill Copy Register From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        myform.Text = RptName & " Bill Copy Register"
        myform.Show()


        ' The connection is closed only if it is open, because cn.Open at the start may have
        ' failed with the error ignored.
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cn.Close()
        End If

    End Sub

End Class
