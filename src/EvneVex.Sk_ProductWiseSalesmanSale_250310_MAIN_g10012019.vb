' Builds a salesman and product-wise sales report through a chain of selection dialogs, then hands
' the collected filters to Sk_ProductWiseSalesmanSale. The steps run in this order: settle the
' date range, read the report-word prefixes and the salesman join mode from the parameter table,
' and show an option dialog for invoice type, salesmen, HQtr and bill series. It can then narrow
' the report to chosen company orders (loads), builds WHERE fragments for Sale and Transferout,
' shows an invoice picker, and records every setting in one row of DispRecord. Each dialog is read
' back through SK_FrmCusparty's grids right after Sk_LoadCusparty returns, so these calls must
' keep their order. The connection G_con1 serves the queries and is closed just before the result
' collection is returned.
Partial Public Class EvneVex
    ''' <summary>
    ''' Returns retval11, a collection holding the incremented stack index under key "1" and the
    ''' DispRecord array under key "2". It returns Nothing when the user rejects a dialog, a grid
    ''' holds only its header row, or the date dialog returns 5. The new row is written straight
    ''' into DispRecord, so the caller's array sees it even though it is passed ByVal, because ByVal
    ''' copies only the array reference.
    ''' </summary>
    Public Function Sk_ProductWiseSalesmanSale_250310_MAIN_g10012019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With Resume Next, a failing query, field read or grid access does not stop the method.
        ' Execution carries on with whatever values the variables already hold.
        On Error Resume Next
        Dim G_con1 As ADODB.Connection
        G_con1 = New ADODB.Connection
        G_con1.Open(constring)
        ' Clears the calling form's grid, label and caption before any dialog opens, so a
        ' cancelled run leaves the form blank instead of showing the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim np2 As String
        Dim no As String
        Dim ns1 As String
        Dim ns2 As String
        Dim ns3 As String
        Dim nw3 As String
        Dim ns4 As String
        Dim ns5 As String
        Dim ns6 As String
        Dim ns7 As String
        Dim ns8 As String
        Dim np1 As String
        Dim ns1s As String
        Dim np3 As String = Nothing
        Dim nw As String = Nothing
        Dim ny As String = Nothing
        Dim nx As String = Nothing
        Dim n1 As String
        Dim nh As String
        Dim ndd As String
        Dim nd As String = Nothing
        Dim ng As String = Nothing
        Dim nz As String
        Dim nw3s As String
        Dim nscr As String
        Dim ncap As String
        Dim cz As String
        Dim cy As String
        Dim cx As String
        Dim cs As String
        Dim csel As String = Nothing
        Dim rs As ADODB.Recordset = New ADODB.Recordset
        Dim rs31 As ADODB.Recordset = New ADODB.Recordset
        Dim ibg As Integer
        Dim np4 As String
        Dim np4s As String
        Dim dh1 As Date
        Dim carr As Object
        Dim cd As String
        Dim cd1 As String
        Dim y As String
        Dim nob As String
        Dim mains As String
        Dim mainw As String
        Dim Stype As String
        Dim Strans As String
        Dim nx1 As Integer
        ' These accumulators start as empty strings because the loops below test for "" to decide
        ' whether a separator is needed before the next item.
        cd = "" : ng = "" : nh = "" : ndd = ""
        ' cdt1 and cdt2 are the working range for every later query. They start as the passed
        ' dates and may be replaced below.
        cdt1 = cddt1
        cdt2 = cddt2
        ' Without the universal report date, an unset range (not a date, or the bare midnight
        ' value an empty Date shows) falls back to the company's yearfrom and yearto, and the date
        ' dialog is shown in every case. With it, the dialog appears only when the passed range is
        ' unset.
        If UseReportDateUniv = False Then
            Dim rs32 As ADODB.Recordset : rs32 = New ADODB.Recordset
            cd = "SELECT yearfrom, yearto,prefix From company"
            rs32.Open(cd, G_con1, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs32.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs32.Fields("yearto").Value
                cdt1.AddDays(1)
                dh1 = rs32.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs32.Close()
            ' A result of 5 from the date dialog ends the method before any report query runs,
            ' returning Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If
        End If
        ' Both ends are rendered as MM/dd/yyyy because the queries embed them between # signs,
        ' which Access SQL reads month-first; 5 March 2024 becomes #03/05/2024#.
        Dim cdt11 As String = Format(cdt1, "MM/dd/yyyy")
        Dim cdt22 As String = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open("Select * From Parameter", G_con1, ADODB.CursorTypeEnum.adOpenStatic)
        ' The sale and transfer-out report words become quoted SQL literals with a trailing
        ' hyphen, which the final queries prepend to each invoice number. A word S'X gives
        ' 'S''X-', so invoice 12 shows as S'X-12. An empty word yields '' and the prefix adds
        ' nothing.
        If rs.Fields("SaleReportWord").Value <> "" Then
            mains = "'" & Replace(rs.Fields("SaleReportWord").Value & "", "'", "''") & "-'"
        Else
            mains = "''"
        End If
        If rs.Fields("ToutReportWord").Value <> "" Then
            mainw = "'" & Replace(rs.Fields("ToutReportWord").Value & "", "'", "''") & "-'"
        Else
            mainw = "''"
        End If
        ' Closes the first parameter recordset before the same table is opened again below to read
        ' salespersonshow.
        If Not IsNothing(rs) Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            rs = Nothing
        End If
        cd = "SELECT parameter.* FROM parameter"
        rs31 = Nothing
        rs31 = New ADODB.Recordset
        rs31.Open(cd, G_con1, ADODB.CursorTypeEnum.adOpenStatic)
        ' Moves to the first row so salespersonshow is read from the first parameter record. brows
        ' later decides whether invoices are tied to salesmen through detail lines (value 2) or
        ' through the invoice header (any other value).
        If rs31.RecordCount > 0 Then
            rs31.MoveFirst()
        End If
        Dim brows As Integer = rs31.Fields("salespersonshow").Value
        ' Comma-separated option list for the first dialog. Its ten entries are read back below as
        ' grid rows 1 to 10, in this same order.
        nscr = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,INCLUDE SALES RETURN,INCLUDE DETAIL,MULTI-LINE PRODUCT NAME,ONE LINE SPACE,GROUP BY HQtr,SHOW INV-DATE,INCLUDE HQtr-SUBTOTAL,LOAD WISE BILL SELECTION"
        np2 = "SELECT"
        no = "3000"
        ns1 = "1"
        ' Salesman list query: parties whose accounttype is 30, sorted by name. The user's picks
        ' are read back from MSHFlexGrid2.
        ns2 = "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname"
        ns3 = "SALESMAN"
        ns4 = "3500"
        ns5 = "1"
        ns6 = "Select Districtname From District Order By Districtname"
        ns7 = "HQtr"
        ns8 = "3500"
        np1 = "1"
        ns1s = "Select SeriesName From BillSeries Order By SeriesName"
        np3 = "BILL SERIES"
        nw = "3500"
        ny = "1"
        ncap = "Select Invoice Type/SalesMan/HQtr/Bill Series"
        ' Shows the option dialog. Options come back in MSHFlexGrid1, salesmen in MSHFlexGrid2,
        ' HQtr districts in MSHFlexGrid3, bill series in MSHFlexGrid4, and a numeric text box in
        ' Text1.
        Sk_LoadCusparty(nscr, 1, np2, no, ns1, 2, G_con1, 0, "NO OF CHARACTERS FOR MULTI-LINE PRODUCT", "USE PRODUCT CODE FOR PRODUCT NAME", ns2, 0, ns3, ns4, ns5, 1, G_con1, ns6, 0, ns7, ns8, np1, 1, G_con1, ns1s, 0, np3, nw, ny, 1, G_con1, "Saleman/Product Wise Sale", 1, 1, 0, 0, 0, 1, 1, False, ncap, "", "", False)
        ' A reject tick, an option grid with only its header row, or an empty salesman list each
        ' ends the report with Nothing returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            Exit Function
        End If
        ' Column 1 of each option row holds 1 when ticked. nx1 sets the type list np4 used in load
        ' selection and picks the Sale, Transferout or UNION query at the end.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                nx1 = 3       'both
            Else
                nx1 = 1       'sale
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                nx1 = 2       'transfer out
            Else
                nx1 = 3       'none selected: both
            End If
        End If
        ' The flags npr through nyl build no SQL here. They are passed on to
        ' Sk_ProductWiseSalesmanSale and stored in DispRecord slots 23 to 30; nyl also switches on
        ' load-wise bill selection below.
        Dim npr As Integer
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            npr = 1        'inc return
        Else
            npr = 0
        End If
        Dim nincp As Integer
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
            nincp = 1        'INC DETAIL
        Else
            nincp = 0
        End If
        Dim nml As Integer
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
            nml = 1         'MULTI-LINE
        Else
            nml = 0
        End If
        Dim nls As Integer
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(6, 1) = 1 Then
            nls = 1
        Else
            nls = 0
        End If
        Dim ngb As Integer
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(7, 1) = 1 Then
            ngb = 1        'GROUP BY HQtr
        Else
            ngb = 0
        End If
        Dim nsi As Integer
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(8, 1) = 1 Then
            nsi = 1
        Else
            nsi = 0
        End If
        Dim nhts As Integer
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(9, 1) = 1 Then
            nhts = 1
        Else
            nhts = 0
        End If
        Dim nyl As Integer
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(10, 1) = 1 Then
            nyl = 1
        Else
            nyl = 0
        End If

        ' Character count for multi-line product names. Blank, zero or non-numeric text gives Val
        ' 0 and falls back to 4, so "abc" becomes 4 and "12" stays 12.
        Dim nnc As Integer
        nnc = Val(SK_FrmCusparty.Text1.Text)
        If Val(nnc) = 0 Then
            nnc = 4
        End If
        ' nac becomes 5 as soon as one salesman is ticked. At 0 (none ticked) the next loop takes
        ' every listed salesman into cd and ng, but csel stays unset, so no salesman filter is
        ' applied later.
        Dim nac As Integer = 0
        Dim i As Object
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                nac = 5
                csel = "YES"
                Exit For
            End If
        Next i
        ' cd collects the names as quoted, comma-joined SQL literals with embedded quotes doubled,
        ' while ng keeps the raw names joined by ::. Ticking O'Neil and Ray gives cd
        ' 'O''Neil','Ray' and ng O'Neil::Ray.
        cd = ""
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If nac = 0 Or SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If cd = "" Then
                    cd = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    cd = cd & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If
                If ng = "" Then
                    ng = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                Else
                    ng = ng & "::" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                End If
            End If
        Next
        ' Only ticked HQtr districts go into nh, as quoted literals. With none ticked, nh stays
        ' empty and the district filter is dropped.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                If nh = "" Then
                    nh = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    nh = nh & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2), "'", "''") & "'"
                End If
            End If
        Next
        ' Ticked bill series are joined with plain commas and no quotes, because ndd is later
        ' split and each entry becomes a LIKE prefix, not an IN value.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                If ndd = "" Then
                    ndd = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2)
                Else
                    ndd = ndd & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2)
                End If
            End If
        Next
        Dim ndnewe As Integer
        ' The state of Check1 is carried on as ndnewe, to the report call and DispRecord slot 12.
        If SK_FrmCusparty.Check1.Checked = True Then
            ndnewe = 1
        Else
            ndnewe = 0
        End If
        Dim rs4 As ADODB.Recordset
        Dim ns As Integer
        Dim ldlcount As Double
        ' Load-wise bill selection finds company orders in the date range whose bill details carry
        ' the chosen invoice types, lets the user pick among them, then collects the Sale and
        ' Transferout invoice numbers linked to the picked orders.
        If Val(nyl) > 0 Then
            If nx1 = 1 Then
                np4 = "'SALE'"
            End If
            If nx1 = 2 Then
                np4 = "'TOUT'"
            End If
            If nx1 = 3 Then
                np4 = "'SALE','TOUT'"
                ldlcount = 0
            End If
            ' When salesmen were ticked, orders are limited through an inner join to those whose
            ' Salespersonno matches one of them. Otherwise a left join keeps orders whatever their
            ' salesman.
            If LTrim(RTrim(csel)) <> "" Then
                rs4 = Nothing
                rs4 = New ADODB.Recordset
                rs4.Open("SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode Where Party.Pname In (" & cd & ") And companyorder.date Between #" & cdt11 & "# And #" & cdt22 & "# And CompanyOrderbilldetails.Type In (" & np4 & ") Order BY companyorder.sno", G_con, ADODB.CursorTypeEnum.adOpenStatic)
            Else
                rs4 = Nothing
                rs4 = New ADODB.Recordset
                rs4.Open("SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode Where companyorder.date Between #" & cdt11 & "# And #" & cdt22 & "# And CompanyOrderbilldetails.Type In (" & np4 & ") Order BY companyorder.sno", G_con, ADODB.CursorTypeEnum.adOpenStatic)
            End If
            ' This first query only tells whether any order exists. With none, the load dialog is
            ' skipped and ldlcount stays 0, so the date-range filters below apply instead.
            ns = rs4.RecordCount
            If ns > 0 Then
                If LTrim(RTrim(csel)) <> "" Then
                    ' Lists each order with its date, salesman, customer party, district, item
                    ' count, number of linked invoices (counted per order by the GROUP BY) and
                    ' narration.
                    cd1 = "SELECT companyorder.sno, Format(companyorder.date,'dd/MM/yy'), Party.Pname,party_1.pname, district.districtname, companyorder.noofitem, Count(CompanyOrderbilldetails.Invno) AS CountOfInvno, companyorder.narration FROM (((companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode) LEFT JOIN party As party_1 ON companyorder.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where Party.Pname In (" & cd & ") And companyorder.date Between #" & cdt11 & "# And #" & cdt22 & "# And CompanyOrderbilldetails.Type In (" & np4 & ") GROUP BY companyorder.sno, companyorder.date,party.pname, party_1.pname, district.districtname, companyorder.noofitem, companyorder.narration ORDER BY companyorder.sno, companyorder.date"
                Else
                    cd1 = "SELECT companyorder.sno, Format(companyorder.date,'dd/MM/yy'), Party.Pname,party_1.pname, district.districtname, companyorder.noofitem, Count(CompanyOrderbilldetails.Invno) AS CountOfInvno, companyorder.narration FROM (((companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode) LEFT JOIN party As party_1 ON companyorder.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where companyorder.date Between #" & cdt11 & "# And #" & cdt22 & "# And CompanyOrderbilldetails.Type In (" & np4 & ") GROUP BY companyorder.sno, companyorder.date,party.pname, party_1.pname, district.districtname, companyorder.noofitem, companyorder.narration ORDER BY companyorder.sno, companyorder.date"
                End If
                np4s = "NO,DATE,SALESMAN,PARTY NAME,HQtr,N.ITEM,N.BILLS,NARRATION"
                nz = "1000,1000,3000,3000,2000,1000,1000,4000"
                nw3s = "1,1,1,1,1,1,1,1"
                ncap = "Select SalesMan Wise Report"
                ' The order picker reuses SK_FrmCusparty, so MSHFlexGrid1 now holds orders, not
                ' the options read earlier, and column 2 is the order number.
                Sk_LoadCusparty(cd1, 0, np4s, nz, nw3s, 1, G_con1, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ncap, "", "", False)
                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    Exit Function
                End If
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    Exit Function
                End If
                ' As with salesmen, if no order is ticked every listed order is taken. Val turns
                ' each number into a numeric value, so nd is an unquoted list such as 12,15 for
                ' the numeric sno IN tests.
                nac = 0
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                        nac = 5
                        Exit For
                    End If
                Next
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If nac = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                        If nd = "" Then
                            nd = Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)) 'NO
                        Else
                            nd = nd & "," & Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2))
                        End If
                    End If
                Next
                If Not IsNothing(rs4) Then
                    If rs4.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs4.Close()
                    End If
                    rs4 = Nothing
                End If
                ' cz and cy start as the literal '0' and are only appended to, so the invoice IN
                ' lists are never empty. Found numbers follow it, as in '0','101','102'.
                cz = "'0'"
                cy = "'0'"
                ' A correlated count of bill-detail rows tying a sale invoice to one of the chosen
                ' orders. It matches when the invoice date lies within the order's fromdate and
                ' todate, or equals the order date. The two conditions are OR-ed as complete AND
                ' chains; cs repeats this for transfer-out invoices.
                cx = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & nd & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & nd & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
                cs = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & nd & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & nd & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"
                ' iif turns a Null count into 0, so an invoice is kept only when at least one link
                ' exists. The UNION of both sources is then read in date and number order.
                Stype = "SELECT 'SALE' As Type, sale.invno As Invno, sale.invdate As Invdate FROM sale Where iif((" & cx & ")Is Not Null,(" & cx & "),0) > (0)"
                Strans = "SELECT 'TOUT' As Type, Transferout.invno As Invno, Transferout.invdate As Invdate FROM Transferout Where iif((" & cs & ")Is Not Null,(" & cs & "),0) > (0)"
                rs4 = Nothing
                rs4 = New ADODB.Recordset
                rs4.Open(Stype & " UNION " & Strans & " Order By Invdate,Invno", G_con1, ADODB.CursorTypeEnum.adOpenStatic)
                ns = rs4.RecordCount
                If ns > 0 Then
                    ' Each row's Type sends its invoice number, quotes doubled, to cz for SALE or
                    ' cy for TOUT. ldlcount counts every invoice found and decides the filter
                    ' style below.
                    While Not rs4.EOF
                        If rs4.Fields("Type").Value = "SALE" Then
                            If cz = "" Then
                                cz = "'" & Replace(rs4.Fields("Invno").Value & "", "'", "''") & "'"
                            Else
                                cz = cz & "," & "'" & Replace(rs4.Fields("Invno").Value & "", "'", "''") & "'"
                            End If
                        Else
                            If rs4.Fields("Type").Value = "TOUT" Then
                                If cy = "" Then
                                    cy = "'" & Replace(rs4.Fields("Invno").Value & "", "'", "''") & "'"
                                Else
                                    cy = cy & "," & "'" & Replace(rs4.Fields("Invno").Value & "", "'", "''") & "'"
                                End If
                            End If
                        End If
                        rs4.MoveNext()
                        ldlcount = Val(ldlcount) + 1
                    End While
                End If
            End If
            If Not IsNothing(rs4) Then
                If rs4.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rs4.Close()
                End If
                rs4 = Nothing
            End If
        End If
        ' With invoices found through orders, the WHERE fragments nx (Sale) and n1 (Transferout)
        ' filter by those invoice lists instead of by date. Salesman, district and bill-series
        ' conditions are added only when their lists are set.
        If Val(ldlcount) > 0 Then
            If LTrim(RTrim(ndd)) <> "" Then
                If LTrim(RTrim(nh)) <> "" Then
                    ' One clause is built per bill series, each a full AND chain, and the clauses
                    ' are joined with OR; since AND binds tighter than OR, each series keeps its
                    ' own filters. For ndd A,B the Sale fragment reads ... Sale.Invno Like 'A%'
                    ' ... OR ... Sale.Invno Like 'B%' ....
                    carr = Split(ndd, ",")
                    For i = LBound(carr) To UBound(carr)
                        ny = Replace(carr(i), "'", "''") & "%"
                        If LTrim(RTrim(csel)) <> "" Then
                            np3 = "Sale.Invno In (" & cz & ") And Sale.Invno Like '" & ny & "' And Party.Pname In (" & cd & ") And district.districtname In (" & nh & ")"
                            nw3 = "Transferout.Invno In (" & cy & ") And Transferout.Invno Like '" & ny & "' And Party.Pname In (" & cd & ") And district.districtname In (" & nh & ")"
                        Else
                            np3 = "Sale.Invno In (" & cz & ") And Sale.Invno Like '" & ny & "' And district.districtname In (" & nh & ")"
                            nw3 = "Transferout.Invno In (" & cy & ") And Transferout.Invno Like '" & ny & "' And district.districtname In (" & nh & ")"
                        End If
                        ' nx and n1 start as Nothing, which VB compares equal to "", so the first
                        ' clause goes in without a leading OR.
                        If nx = "" Then
                            nx = np3
                        Else
                            nx = nx & " OR " & np3
                        End If
                        If n1 = "" Then
                            n1 = nw3
                        Else
                            n1 = n1 & " OR " & nw3
                        End If
                    Next i
                Else
                    carr = Split(ndd, ",")
                    For i = LBound(carr) To UBound(carr)
                        ny = Replace(carr(i), "'", "''") & "%"
                        If LTrim(RTrim(csel)) <> "" Then
                            np3 = "Sale.Invno In (" & cz & ") And Sale.Invno Like '" & ny & "' And Party.Pname In (" & cd & ")"
                            nw3 = "Transferout.Invno In (" & cy & ") And Transferout.Invno Like '" & ny & "' And Party.Pname In (" & cd & ")"
                        Else
                            np3 = "Sale.Invno In (" & cz & ") And Sale.Invno Like '" & ny & "'"
                            nw3 = "Transferout.Invno In (" & cy & ") And Transferout.Invno Like '" & ny & "'"
                        End If
                        If nx = "" Then
                            nx = np3
                        Else
                            nx = nx & " OR " & np3
                        End If
                        If n1 = "" Then
                            n1 = nw3
                        Else
                            n1 = n1 & " OR " & nw3
                        End If
                    Next i
                End If
            Else
                ' Without bill series, one clause is built straight from the invoice lists plus
                ' any salesman and district filters.
                If LTrim(RTrim(csel)) <> "" Then
                    If LTrim(RTrim(nh)) <> "" Then
                        nx = "Sale.Invno In (" & cz & ") And Party.Pname In (" & cd & ") And district.districtname In (" & nh & ")"
                        n1 = "Transferout.Invno In (" & cy & ") And Party.Pname In (" & cd & ") And district.districtname In (" & nh & ")"
                    Else
                        nx = "Sale.Invno In (" & cz & ") And Party.Pname In (" & cd & ")"
                        n1 = "Transferout.Invno In (" & cy & ") And Party.Pname In (" & cd & ")"
                    End If
                Else
                    If LTrim(RTrim(nh)) <> "" Then
                        nx = "Sale.Invno In (" & cz & ") And district.districtname In (" & nh & ")"
                        n1 = "Transferout.Invno In (" & cy & ") And district.districtname In (" & nh & ")"
                    Else
                        nx = "Sale.Invno In (" & cz & ") "
                        n1 = "Transferout.Invno In (" & cy & ") "
                    End If
                End If
            End If
        Else
            ' Without invoices found through orders, the Invdate range takes the place of the
            ' invoice lists, and the series, salesman and district rules are the same as above.
            If LTrim(RTrim(ndd)) <> "" Then
                If LTrim(RTrim(nh)) <> "" Then
                    carr = Split(ndd, ",")
                    For i = LBound(carr) To UBound(carr)
                        ny = Replace(carr(i), "'", "''") & "%"
                        If LTrim(RTrim(csel)) <> "" Then
                            np3 = "Sale.Invno Like '" & ny & "' And Party.Pname In (" & cd & ") And district.districtname In (" & nh & ") And Sale.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                            nw3 = "Transferout.Invno Like '" & ny & "' And Party.Pname In (" & cd & ") And district.districtname In (" & nh & ") And Transferout.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                        Else
                            np3 = "Sale.Invno Like '" & ny & "' And district.districtname In (" & nh & ") And Sale.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                            nw3 = "Transferout.Invno Like '" & ny & "' And district.districtname In (" & nh & ") And Transferout.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                        End If
                        If nx = "" Then
                            nx = np3
                        Else
                            nx = nx & " OR " & np3
                        End If
                        If n1 = "" Then
                            n1 = nw3
                        Else
                            n1 = n1 & " OR " & nw3
                        End If
                    Next i
                Else
                    carr = Split(ndd, ",")
                    For i = LBound(carr) To UBound(carr)
                        ny = Replace(carr(i), "'", "''") & "%"
                        If LTrim(RTrim(csel)) <> "" Then
                            np3 = "Sale.Invno Like '" & ny & "' And Party.Pname In (" & cd & ") And Sale.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                            nw3 = "Transferout.Invno Like '" & ny & "' And Party.Pname In (" & cd & ") And Transferout.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                        Else
                            np3 = "Sale.Invno Like '" & ny & "' And Sale.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                            nw3 = "Transferout.Invno Like '" & ny & "' And Transferout.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                        End If
                        If nx = "" Then
                            nx = np3
                        Else
                            nx = nx & " OR " & np3
                        End If
                        If n1 = "" Then
                            n1 = nw3
                        Else
                            n1 = n1 & " OR " & nw3
                        End If
                    Next i
                End If
            Else
                If LTrim(RTrim(csel)) <> "" Then
                    If LTrim(RTrim(nh)) <> "" Then
                        nx = "Party.Pname In (" & cd & ") And district.districtname In (" & nh & ") And Sale.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                        n1 = "Party.Pname In (" & cd & ") And district.districtname In (" & nh & ") And Transferout.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                    Else
                        nx = "Party.Pname In (" & cd & ") And Sale.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                        n1 = "Party.Pname In (" & cd & ") And Transferout.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                    End If
                Else
                    If LTrim(RTrim(nh)) <> "" Then
                        nx = "district.districtname In (" & nh & ") And Sale.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                        n1 = "district.districtname In (" & nh & ") And Transferout.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                    Else
                        ' With no list chosen at all, only the date range applies.
                        nx = "Sale.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                        n1 = "Transferout.Invdate Between #" & cdt11 & "# And #" & cdt22 & "#"
                    End If
                End If
            End If
        End If

        ' The invoice lists go back to '0' so they can be refilled from the invoice picker. The
        ' fragments nx and n1 already hold the filters built above.
        cz = "'0'"
        cy = "'0'"

        ' brows 2 ties Party to the salesman on each detail line, so an invoice appears under a
        ' salesman who sold any of its lines; other values use the header salesman. Each query
        ' returns the prefixed number for display plus the raw number Invno1, a Type tag, the
        ' number's length and the raw date for ordering.
        If brows = 2 Then
            If nx1 = 1 Then
                ' Ordering by date, then number length, then number puts numeric invoice numbers
                ' in natural order: 9 (length 1) comes before 10 (length 2), where text order
                ' alone would put 10 first.
                cd1 = "Select " & mains & "+ Sale.Invno As Invno,Format(Sale.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Sale.Gross,'########0.00') As Gross,Sale.Invno As Invno1,'SALE' AS Type,Len(Sale.Invno) As Linv,Sale.Invdate As Invdate1 From (((Sale INNER JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO) INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & nx & " Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno"
            Else
                If nx1 = 2 Then
                    cd1 = "Select " & mainw & "+ Transferout.Invno As Invno,Format(Transferout.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Transferout.Gross,'########0.00') As Gross,Transferout.Invno As Invno1,'TOUT' AS Type,Len(Transferout.Invno) As Linv,Transferout.Invdate As Invdate1 From (((TRANSFEROUT INNER JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO) INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & n1 & " Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno"
                Else
                    If nx1 = 3 Then
                        ' For both types the two selects are joined by UNION and sorted on the
                        ' aliases Invdate1, Linv and Invno, because a UNION's ORDER BY works on
                        ' its result columns.
                        nscr = "Select " & mains & "+ Sale.Invno As Invno,Format(Sale.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Sale.Gross,'########0.00') As Gross,Sale.Invno As Invno1,'SALE' AS Type,Len(Sale.Invno) As Linv,Sale.Invdate As Invdate1 From (((Sale INNER JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO) INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & nx & ""
                        ns2 = "Select " & mainw & "+ Transferout.Invno As Invno,Format(Transferout.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Transferout.Gross,'########0.00') As Gross,Transferout.Invno As Invno1,'TOUT' AS Type,Len(Transferout.Invno) As Linv,Transferout.Invdate As Invdate1 From (((TRANSFEROUT INNER JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO) INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & n1 & ""
                        cd1 = nscr & " UNION " & ns2 & " Order By Invdate1,Linv,Invno"
                    End If
                End If
            End If
        Else
            If nx1 = 1 Then
                cd1 = "Select " & mains & "+ Sale.Invno As Invno,Format(Sale.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Sale.Gross,'########0.00') As Gross,Sale.Invno As Invno1,'SALE' AS Type,Len(Sale.Invno) As Linv,Sale.Invdate As Invdate1 From ((Sale INNER JOIN Party On Sale.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & nx & " Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno"
            Else
                If nx1 = 2 Then
                    cd1 = "Select " & mainw & "+ Transferout.Invno As Invno,Format(Transferout.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Transferout.Gross,'########0.00') As Gross,Transferout.Invno As Invno1,'TOUT' AS Type,Len(Transferout.Invno) As Linv,Transferout.Invdate As Invdate1 From ((Transferout INNER JOIN Party On Transferout.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & n1 & " Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno"
                Else
                    If nx1 = 3 Then
                        nscr = "Select " & mains & "+ Sale.Invno As Invno,Format(Sale.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Sale.Gross,'########0.00') As Gross,Sale.Invno As Invno1,'SALE' AS Type,Len(Sale.Invno) As Linv,Sale.Invdate As Invdate1 From ((Sale INNER JOIN Party On Sale.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & nx & ""
                        ns2 = "Select " & mainw & "+ Transferout.Invno As Invno,Format(Transferout.Invdate,'dd/MM/yy') As Invdate,Party_1.Pname As Party,Format(Transferout.Gross,'########0.00') As Gross,Transferout.Invno As Invno1,'TOUT' AS Type,Len(Transferout.Invno) As Linv,Transferout.Invdate As Invdate1 From ((Transferout INNER JOIN Party On Transferout.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & n1 & ""
                        cd1 = nscr & " UNION " & ns2 & " Order By Invdate1,Linv,Invno"
                    End If
                End If
            End If
        End If
        np4s = "INV NO,DATE,PARTY NAME,GROSS,INVNO1,TYPE,LINV,INVDATE"
        ' The width of 1 leaves the helper columns INVNO1, TYPE, LINV and INVDATE next to
        ' invisible while keeping them in the grid for reading back.
        nz = "1800,1000,3000,1500,1,1,1,1"
        nw3s = "1,1,1,7,1,1,1,1"
        ncap = "Select Invoice Wise Report "
        ' Invoice picker. Counting the tick column as 1, column 6 of each row holds the raw
        ' invoice number and column 7 its type.
        Sk_LoadCusparty(cd1, 0, np4s, nz, nw3s, 1, G_con1, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ncap, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        ' Again, no ticked invoice means all listed invoices are used. The lists are rebuilt from
        ' '0', each raw number sorted by type, so a picked SALE 101 and TOUT 7 give cz '0','101'
        ' and cy '0','7'.
        nac = 0
        cz = "'0'"
        cy = "'0'"
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                nac = 5
                Exit For
            End If
        Next
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If nac = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                y = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 7)
                nob = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                If y = "SALE" Then
                    If cz = "" Then
                        cz = "'" & Replace(nob, "'", "''") & "'"
                    Else
                        cz = cz & "," & "'" & Replace(nob, "'", "''") & "'"
                    End If
                Else
                    If y = "TOUT" Then
                        If cy = "" Then
                            cy = "'" & Replace(nob, "'", "''") & "'"
                        Else
                            cy = cy & "," & "'" & Replace(nob, "'", "''") & "'"
                        End If
                    End If
                End If
            End If
        Next
        If SK_FrmCusparty.Check1.Checked = True Then
            ibg = 1
        Else
            ibg = 0
        End If
        ' Pushes one entry onto the display stack. Slot 0 holds a tag string and slot 1 the form,
        ' and slots 2 to 31 hold the values passed to Sk_ProductWiseSalesmanSale. Slot 11 also
        ' keeps the final invoice query cd1, and LoginOperator is not stored. DispRecord needs at
        ' least DispStack+1 rows and 32 columns.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Salesman By Product[SpecialReport]" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt11
        DispRecord(DispStack, 4) = cdt22
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cd
        DispRecord(DispStack, 8) = ng
        DispRecord(DispStack, 9) = nh
        DispRecord(DispStack, 10) = ndd
        DispRecord(DispStack, 11) = cd1
        DispRecord(DispStack, 12) = CStr(ndnewe)
        DispRecord(DispStack, 13) = CStr(nx1)
        DispRecord(DispStack, 14) = nd
        DispRecord(DispStack, 15) = cz
        DispRecord(DispStack, 16) = cy
        DispRecord(DispStack, 17) = nx
        DispRecord(DispStack, 18) = n1
        DispRecord(DispStack, 19) = CStr(nac)
        DispRecord(DispStack, 20) = mains
        DispRecord(DispStack, 21) = mainw
        DispRecord(DispStack, 22) = CStr(nnc)
        DispRecord(DispStack, 23) = CStr(npr)
        DispRecord(DispStack, 24) = CStr(nincp)
        DispRecord(DispStack, 25) = CStr(nml)
        DispRecord(DispStack, 26) = CStr(nls)
        DispRecord(DispStack, 27) = CStr(ngb)
        DispRecord(DispStack, 28) = CStr(nsi)
        DispRecord(DispStack, 29) = CStr(nhts)
        DispRecord(DispStack, 30) = CStr(nyl)
        DispRecord(DispStack, 31) = CStr(ldlcount)
        ' Runs the report body with the settled filters. The dates go in both as MM/dd/yyyy
        ' strings for SQL and as Date values.
        Call Sk_ProductWiseSalesmanSale(myform, constring, cdt11, cdt22, cdt1, cdt2, cd, ng, nh, ndd, ndnewe, nx1, nd, cz, cy, nx, n1, CStr(nac), mains, mainw, nnc, npr, nincp, nml, nls, ngb, nsi, nhts, nyl, ldlcount, LoginOperator, "", "")
        ' retval11 is cleared and refilled on each call, so the returned collection carries the
        ' new stack index and the updated array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' The connection opened at the start is closed only on this path; the early exits above
        ' return without reaching it.
        G_con1.Close()
        Return retval11
    End Function
End Class
