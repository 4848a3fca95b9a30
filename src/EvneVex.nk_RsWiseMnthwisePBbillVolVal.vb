' Fills the form's grid with a cross-tab report: one row per party, grouped under each MSR or
' salesperson, and a VOL and VAL column pair for each product, covering sales, transfers out or
' both in a date range. A first query picks the products that become column pairs, and a second
' lists the MSRs or salespeople. For each of their parties, one aggregate query per product fills
' the two cells, with credit notes subtracted when asked. Column sums gather in s and end up in a
' TOTAL row. All queries share the connection ck, and recordsets are recreated before each reuse.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    ''' <summary>
    ''' cc &gt; 0 selects the MSR-based queries (PARTY.MSRNO and the msr table), otherwise the
    ''' salesperson-based ones. P_RTYPE 1 is sale, 2 is transfer out, and any other value is both.
    ''' IN_CD 1 subtracts credit notes, and NET_AMT 1 sums stored net amounts. msrn and GRP_PROD are
    ''' pasted into IN (...) lists, so GRP_PROD must already be quoted. p_Dt1 and p_Dt2 go into
    ''' #...# literals, so they must be month-first text, as the _Main caller passes them.
    ''' </summary>
    Sub nk_RsWiseMnthwisePBbillVolVal(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal msrn As Object, ByVal IN_CD As Object, ByVal h_cdt1 As Date, ByVal cc As Object, ByVal NET_AMT As Integer, ByVal GRP_PROD As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement, such as a bad query, is skipped and the Sub carries on, so a
        ' failure shows up as missing or zero cells rather than an error.
        On Error Resume Next

        Dim g As New clsPmsErrorLog
        Dim ck As New ADODB.Connection
        ck.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim chk As New ADODB.Recordset
        Dim chk1 As New ADODB.Recordset
        Dim rs1 As ADODB.Field
        ' letterformat 0 shows the form, and any other value builds the grid on a hidden form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "RSwise Mnthwse PB Bill Vol Val"
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "RSwise Mnthwse PB Bill Vol Val From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "RSwise Mnthwse PB Bill Vol Val From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        Dim rs2 As String
        Dim rs3 As String
        Dim rs4 As String
        ' The product query keeps only products with a matching invoice in the date range for the
        ' chosen MSRs or salespeople and groups. Its PNAME order sets the left-to-right order of
        ' the column pairs.
        If cc > 0 Then
            If P_RTYPE = 1 Then
                rs2 = "SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME FROM ((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE  WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND PARTY.MSRNO IN(" & msrn & ")" & " AND PRODUCT.GROUPNAME IN (" & GRP_PROD & ") ORDER BY PRODUCT.PNAME"   'sal
            ElseIf P_RTYPE = 2 Then
                rs2 = "SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME FROM ((PRODUCT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND PARTY.MSRNO IN(" & msrn & ")" & " AND PRODUCT.GROUPNAME IN (" & GRP_PROD & ") ORDER BY PRODUCT.PNAME"
            Else
                ' With both types, UNION merges the sale and transfer product lists, so a product
                ' sold both ways gets one column pair, not two.
                rs2 = "SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME FROM ((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND PARTY.MSRNO IN(" & msrn & ")" & " AND PRODUCT.GROUPNAME IN (" & GRP_PROD & ")" & " UNION SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME FROM ((PRODUCT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND PARTY.MSRNO IN(" & msrn & ")" & " AND PRODUCT.GROUPNAME IN (" & GRP_PROD & ") ORDER BY PNAME"
            End If
        Else
            If P_RTYPE = 1 Then
                rs2 = "SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME FROM ((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE  WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND sale.saleSPERSONNO IN(" & msrn & ")" & "AND PRODUCT.GROUPNAME IN (" & GRP_PROD & ") ORDER BY PRODUCT.PNAME"   'sal
            ElseIf P_RTYPE = 2 Then
                rs2 = "SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME FROM ((PRODUCT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND transferout.saleSPERSONNO IN(" & msrn & ")" & " AND PRODUCT.GROUPNAME IN (" & GRP_PROD & ") ORDER BY PRODUCT.PNAME"
            Else
                rs2 = "SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME FROM ((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND sale.saleSPERSONNO IN(" & msrn & ")" & " AND PRODUCT.GROUPNAME IN (" & GRP_PROD & ")" & " UNION SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME FROM ((PRODUCT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND transferout.saleSPERSONNO IN(" & msrn & ")" & " AND PRODUCT.GROUPNAME IN (" & GRP_PROD & ") ORDER BY PNAME"
            End If
        End If
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(rs2, ck, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim cols As String
        Dim cols1 As String
        Dim cols2 As String
        Dim vm1 As Integer = 0
        myform.MSHFlexGrid1.set_Cols(3)
        ' Setting Rows to 0 wipes any earlier report. Two rows are then added: row 0 holds product
        ' names and row 1 holds the VOL/VAL captions.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, vm1, "SL") : myform.MSHFlexGrid1.set_ColWidth(vm1, 800) : myform.MSHFlexGrid1.CelllAlignment(vm1, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(vm1, 1) : myform.MSHFlexGrid1.set_ColAlignment(vm1, 1) : vm1 = vm1 + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, vm1, "RS NAME") : myform.MSHFlexGrid1.set_ColWidth(vm1, 2500) : myform.MSHFlexGrid1.set_ColAlignmentFixed(vm1, 1) : myform.MSHFlexGrid1.set_ColAlignment(vm1, 1) : vm1 = vm1 + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, vm1, "TOWN") : myform.MSHFlexGrid1.set_ColWidth(vm1, 1800) : myform.MSHFlexGrid1.set_ColAlignmentFixed(vm1, 1) : myform.MSHFlexGrid1.set_ColAlignment(vm1, 1) : vm1 = vm1 + 1
        While Not rs.EOF
            ' Each product adds two columns with the same name in row 0, so volume columns fall at
            ' 3, 5, 7… and value columns at 4, 6, 8….
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, vm1, IIf(IsDBNull(rs.Fields("pname").Value), "", rs.Fields("pname").Value)) : myform.MSHFlexGrid1.set_ColAlignment(vm1, 3) : myform.MSHFlexGrid1.set_ColAlignmentFixed(vm1, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, vm1, "VOL") : myform.MSHFlexGrid1.set_ColWidth(vm1, 2500) : myform.MSHFlexGrid1.set_ColAlignment(vm1, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(vm1, 7) : vm1 = vm1 + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, vm1, IIf(IsDBNull(rs.Fields("pname").Value), "", rs.Fields("pname").Value)) : myform.MSHFlexGrid1.set_ColAlignment(vm1, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(vm1, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, vm1, "VAL") : myform.MSHFlexGrid1.set_ColWidth(vm1, 2500) : myform.MSHFlexGrid1.set_ColAlignment(vm1, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(vm1, 7) : vm1 = vm1 + 1
            rs.MoveNext()
        End While
        ' rs is closed before it is reused for the MSR query.
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close() : rs = Nothing
        End If

        ' Dim s(n) gives n+1 slots (0..n), so every grid column index has a slot. s(c) accumulates
        ' the total for column c.
        Dim s(VB.Val(myform.MSHFlexGrid1.get_Cols)) As Double
        If cc > 0 Then
            ' The second query lists the people whose parties form the row groups. Without MSRs,
            ' salespeople come from sale and transfer invoices in the range, and UNION removes
            ' repeats.
            rs2 = "select msr.msrname,msr.msrno,district.districtname from (msr left join party on party.pcode=msr.pcode)left join district on district.districtno=party.partydistrict WHERE msr.MSRNO IN (" & msrn & ") order by msr.msrname"
        Else
            rs2 = "SELECT SALESMAN.PNAME AS MSRNAME, SALESMAN.PCODE AS MSRNO,district.districtname FROM ((sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=SALE.SALESPERSONNO) left join district on district.districtno=salesman.partydistrict WHERE SALESMAN.PCODE IN (" & msrn & ") And SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " union SELECT SALESMAN.PNAME AS MSRNAME, SALESMAN.PCODE AS MSRNO,district.districtname FROM ((transferout LEFT JOIN PARTY ON PARTY.PCODE=transferout.PCODE) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=transferout.saleSPERSONNO) left join district on district.districtno=salesman.partydistrict WHERE SALESMAN.PCODE IN (" & msrn & ") And transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " order by msrname"
        End If


        ' NET_AMT 1 sums stored NETAMOUNT. Otherwise value is quantity × rate − discount, e.g. 10
        ' × 50 − 20 = 480. Credits use rate1 in that case.
        If NET_AMT = 1 Then
            cols = " SUM(SALEDETAIL.NETAMOUNT) "
            cols1 = " SUM(TRANSFEROUTDETAIL.NETAMOUNT) "
            cols2 = " SUM((CREDITDETAIL.amount+CREDITDETAIL.TAXAMOUNT)-creditdetail.discount) "
        Else
            cols = " SUM((saledetail.quantity * saledetail.rate) - saledetail.discount)"
            cols1 = " SUM((TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate)-TRANSFEROUTdetail.discount)"
            cols2 = " SUM(creditdetail.quantity*creditdetail.rate1-creditdetail.discount) "
        End If

        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(rs2, ck, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim j As Integer
        Dim k As Integer
        Dim cnt1 As Integer
        Dim tt As Long
        Dim rs31 As String
        Dim progress As Integer

        Dim cval As Double
        Dim qty As Double
        Dim ChkNo As String
        Dim pcode As String
        Dim pname As String
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
            ' j starts on the caption row 1, so the first party lands on row 2. From then on j
            ' always holds the last grid row written.
            j = 1
            While Not rs.EOF
                cnt1 = rs.AbsolutePosition
                tt = cnt1
                rs31 = "Rswise Monthwise PB Bill Vol Val From " & CStr(cdt1) & " To " & CStr(cdt2)
                ' The progress display is created at the first MSR. From the second on, a True
                ' from pmsProcessStatus closes the recordsets and the connection and ends the Sub,
                ' leaving a partly filled grid.
                If VB.Val(tt) = 1 Then
                    progress = pmsSetProcess("Please Wait !!! Preparing Report.....", rs31)
                Else
                    If pmsProcessStatus(progress, "") Then
                        If Not IsNothing(chk1) Then
                            If chk1.State = 1 Then chk1.Close() : chk1 = Nothing
                        End If
                        If Not IsNothing(rs) Then
                            If rs.State = 1 Then rs.Close() : rs = Nothing
                        End If
                        If ck.State = 1 Then ck.Close()
                        Exit Sub
                    End If
                End If
                ChkNo = "Gathering Information....."


                ' k is the SL serial and restarts at 1 for each MSR's parties.
                k = 0
                If cc > 0 Then
                    ' With MSRs, the parties are those assigned to this MSR, whether or not they
                    ' traded. Otherwise they are the parties invoiced by this salesperson in the
                    ' range, and UNION lists a party once even if it had both sales and transfers.
                    rs2 = "SELECT DISTINCT party.pname, party.pcode,PARTY.CITY FROM msr inner JOIN party ON party.msrno=msr.msrno WHERE msr.MSRNO IN (" & rs.Fields("MSRNO").Value & ") order by  party.pname"
                Else
                    rs2 = "SELECT  party.pname, party.pcode,party.city FROM (sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=SALE.SALESPERSONNO WHERE SALE.SALESPERSONNO IN (" & rs.Fields("MSRNO").Value & ")" & " and SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " union SELECT party.pname, party.pcode,party.city FROM (transferout LEFT JOIN PARTY ON PARTY.PCODE=transferout.PCODE) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=transferout.SALESPERSONNO WHERE transferout.SALESPERSONNO IN (" & rs.Fields("MSRNO").Value & ")" & " and transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "order by  party.pname"

                End If



                chk1 = Nothing
                chk1 = New ADODB.Recordset
                chk1.Open(rs2, ck, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                While Not chk1.EOF
                    j = j + 1
                    ' Each party adds exactly one row, keeping Rows equal to j + 1.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : k = k + 1 : myform.MSHFlexGrid1.set_TextMatrix(j, 0, k)
                    rs1 = chk1.Fields("PNAME") : myform.MSHFlexGrid1.set_TextMatrix(j, 1, rs1.Value)
                    rs1 = chk1.Fields("CITY") : myform.MSHFlexGrid1.set_TextMatrix(j, 2, rs1.Value)
                    ' Step 2 visits only the VOL columns. The matching VAL column is always vm1 +
                    ' 1.
                    For vm1 = 3 To myform.MSHFlexGrid1.get_Cols - 1 Step 2
                        pcode = chk1.Fields("PCODE").Value
                        ' The product name is read back from the header, and quotes are doubled to
                        ' keep the SQL literal valid, e.g. Men's becomes Men''s.
                        pname = Replace(CStr(myform.MSHFlexGrid1.get_TextMatrix(0, vm1)), "'", "''")
                        If P_RTYPE = 1 Then
                            rs2 = "SELECT SUM(saledetail.quantity) AS QTY," & cols & " AS AMT FROM (saledetail LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO) LEFT JOIN PRODUCT ON PRODUCT.PNO1=SALEDETAIL.PNO1 WHERE PRODUCT.PNAME IN('" & pname & "') AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND SALE.PCODE =" & pcode & ""
                        ElseIf P_RTYPE = 2 Then
                            rs2 = "SELECT SUM(TRANSFEROUTdetail.quantity) AS QTY," & cols1 & " AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO) LEFT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1 WHERE PRODUCT.PNAME IN('" & pname & "') AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND TRANSFEROUT.PCODE =" & pcode & ""
                        Else
                            rs4 = "SELECT SUM(saledetail.quantity) AS QTY1," & cols & " AS AMT1 FROM (saledetail LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO) LEFT JOIN PRODUCT ON PRODUCT.PNO1=SALEDETAIL.PNO1 WHERE PRODUCT.PNAME IN('" & pname & "') AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND SALE.PCODE =" & pcode & ""
                            rs3 = "SELECT SUM(TRANSFEROUTdetail.quantity) AS QTY1," & cols1 & " AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO) LEFT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1 WHERE PRODUCT.PNAME IN('" & pname & "') AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND TRANSFEROUT.PCODE =" & pcode & ""
                            ' UNION ALL keeps both sub-results even when they are equal. With
                            ' plain UNION, a sale of 5 and a transfer of 5 would collapse into one
                            ' row and sum to 5 instead of 10.
                            rs2 = "SELECT SUM(QTY1) AS QTY,SUM(AMT1) AS AMT FROM " & "(" & rs4 & " UNION ALL " & rs3 & ")"
                        End If

                        chk = Nothing
                        chk = New ADODB.Recordset

                        chk.Open(rs2, ck, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        ' A SUM over no matching rows is Null, which becomes 0 here, so products
                        ' the party never bought show 0.00.
                        cval = 0 : If Not IsDBNull(chk.Fields("AMT").Value) Then cval = chk.Fields("AMT").Value
                        qty = 0 : If Not IsDBNull(chk.Fields("QTY").Value) Then qty = chk.Fields("QTY").Value
                        chk.Close()
                        If Not IsNothing(chk) Then
                            If chk.State = 1 Then chk.Close() : chk = Nothing
                        End If


                        If IN_CD = 1 Then
                            ' Credit notes for the same product, party and range are subtracted.
                            ' E.g. sale qty 10, value 500 with credit qty 2, value 100 shows 8 and
                            ' 400, and totals can go negative.
                            rs2 = "SELECT SUM(creditdetail.quantity) AS QTY," & cols2 & " AS AMT FROM (creditdetail LEFT JOIN credit ON credit.creditno=creditdetail.creditno) LEFT JOIN PRODUCT ON PRODUCT.PNO1=creditDETAIL.pNO1 WHERE PRODUCT.PNAME IN('" & pname & "') AND CREDIT.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "AND CREDIT.PCODE= " & pcode & ""

                            chk = Nothing
                            chk = New ADODB.Recordset
                            chk.Open(rs2, ck, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If Not IsDBNull(chk.Fields("AMT").Value) Then cval = cval - chk.Fields("AMT").Value
                            If Not IsDBNull(chk.Fields("QTY").Value) Then qty = qty - chk.Fields("QTY").Value
                            If Not IsNothing(chk) Then
                                If chk.State = 1 Then chk.Close() : chk = Nothing
                            End If
                        End If

                        ' Column totals build up party by party, already net of credits, and feed
                        ' the TOTAL row.
                        s(vm1) = s(vm1) + qty : myform.MSHFlexGrid1.set_TextMatrix(j, vm1, Format(qty, "##########0.00"))
                        s(vm1 + 1) = s(vm1 + 1) + cval : myform.MSHFlexGrid1.set_TextMatrix(j, vm1 + 1, Format(cval, "##########0.00"))
                    Next
                    chk1.MoveNext()
                End While


                ' After an MSR's party rows, a yellow row names the MSR and its headquarters
                ' district. It is added only if that MSR had parties and holds no subtotals.
                If chk1.RecordCount > 0 Then
                    j = j + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = j
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    myform.MSHFlexGrid1.set_TextMatrix(j, 1, "SR:" & rs.Fields("msrname").Value)
                    myform.MSHFlexGrid1.Row = j
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    myform.MSHFlexGrid1.set_TextMatrix(j, 2, "HQtr:" & rs.Fields("districtname").Value)
                End If
                If Not IsNothing(chk1) Then
                    If chk1.State = 1 Then chk1.Close() : chk1 = Nothing
                End If
                rs.MoveNext()
            End While

        End If


        ' Skipping two rows leaves one blank row before TOTAL. With no MSR rows, j is still 0, so
        ' TOTAL falls on row 2, right under the captions.
        j = j + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, 1, "TOTAL:-")


        ' Step 1 writes totals for both VOL and VAL columns.
        For vm1 = 3 To myform.MSHFlexGrid1.get_Cols - 1 Step 1
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = vm1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j, vm1, Format(s(vm1), "##########0.00"))
        Next
        j = j + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' Only row 0 is frozen, so the VOL/VAL caption row scrolls with the data.
        myform.MSHFlexGrid1.FixedRows = 1
        ' The log entry uses the form title and at most 200 characters of the heading.
        WriteUserlog((myform.Text), Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(progress)
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close() : rs = Nothing
        End If
        If ck.State = 1 Then ck.Close()

    End Sub

End Class
