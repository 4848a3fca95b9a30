' Fills a form's flex grid with a register of documents (sales, transfers, purchases, notes,
' receipts, vouchers, journals, orders and stock adjustments) dated between cdt1 and cdt2,
' filtered on their printcopy value. The FromTbl list picks which document tables take part; each
' picked table adds one SELECT to a UNION string, which an outer query renames, formats and sorts.
' The recordset from that query is bound to MSHFlexGrid1, a bold total row is appended, and the
' form's caption and Label3 are set. The run is then written to the user log, the form is shown,
' and the ADODB connection opened at the start is closed.
Imports ADODB

Partial Public Class EvneVex
    Public Sub as_invoiceprintingreport_WithoutGrouping_200911(myform As Object, ByVal constring As String, ByVal rptType As Integer, ByVal FromTbl As String)

        ' Every runtime error from here on is skipped silently. The only error check is the one
        ' around the recordset open further down, which clears Err first so that its test sees
        ' only that call.
        On Error Resume Next
        Dim clsLog As New clsPmsErrorLog

        ' The connection is used for the report query only. The helper lookups below receive
        ' constring and do their own data access.
        Dim cnSaleReport As New ADODB.Connection
        cnSaleReport.Open(constring)

        With myform
            ' Clearing fixed rows and columns before setting Rows to 0 lets the grid be emptied
            ' completely, whatever a previous run left in it.
            .MSHFlexGrid1.FixedRows = 0
            .MSHFlexGrid1.Rows = 0
            .MSHFlexGrid1.FixedCols = 0

            '----------- column 0 -----------
            .MSHFlexGrid1.set_Cols(5)
            ' Rows goes from 0 to 2, so Rows - 2 is row 0 and the header captions below land
            ' there. Row 1 is left blank until the recordset replaces the contents.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 0, "NO")
            ' These header widths are set again after the data is bound: column 0 becomes 2200 and
            ' column 2 becomes 3000.
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColAlignmentHeader(0, 1) '1-Left Center
            .MSHFlexGrid1.set_ColAlignment(0, 1) '1-Left Center
            '----------------------------------

            '----------- column 1 -----------
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 1, "DATE")
            .MSHFlexGrid1.set_ColWidth(1, 2500)
            .MSHFlexGrid1.set_ColAlignmentHeader(1, 1) '1-Left Center
            .MSHFlexGrid1.set_ColAlignment(1, 1) '1-Left Center
            '----------------------------------
            '----------- column 2 -----------
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 2, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(2, 2500)
            .MSHFlexGrid1.set_ColAlignmentHeader(2, 1) '1-Left Center
            .MSHFlexGrid1.set_ColAlignment(2, 1) '1-Left Center
            '----------------------------------

            '----------- column 3 -----------
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 3, "GROSS")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignmentHeader(3, 7) '7-Right Center
            .MSHFlexGrid1.set_ColAlignment(3, 7)  '7-Right Center
            '----------------------------------
            '----------- column 4 -----------
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 4, "PRINTED")
            .MSHFlexGrid1.set_ColWidth(4, 1000)
            .MSHFlexGrid1.set_ColAlignmentHeader(4, 7)  '7-Right Center
            .MSHFlexGrid1.set_ColAlignment(4, 7) '7-Right Center

            '----------------------------------
            .MSHFlexGrid1.FixedRows = 1
        End With

        Dim strfromtbl() As String
        Dim i As Integer
        Dim printtype As String
        '-------------------------------------------------
        strfromtbl = Split(FromTbl, ",")
        '--------------------------------------------------------
        If rptType = 0 Then ''Printed
            printtype = " and a.printcopy>0 "
        ElseIf rptType = 1 Then '**Not Printed
            printtype = " and (a.printcopy=0 or a.printcopy is null) "
        ElseIf rptType = 2 Then '**ALL
            printtype = ""
        End If

        '-----------------------------------------------
        Dim rscriteria As New Recordset

        ' The comma-separated "label:code" pairs are passed whole to AS_GetTypeOfTheTable_200911
        ' together with each table label. The labels match the branch names tested in the loop
        ' below.
        Dim vbillscript As String = "SALE:SALE,TOUT:TOUT,PACKING SLIP:SP,PURCHASE:PURCHASE,TIN:TIN,SAMPLE:SAMPLE,CREDIT NOTE:CDT,DEBIT NOTE:DBT,MONEY RECEIPT:MONEY RECEIPT,VOUCHER:VOUCHER,JOURNAL:JOURNAL,MULTI VOUCHER:MULTI VOUCHER,PURCHASE CHALLAN:CHLN,REPLACEMENT IN:RPLIN,REPLACEMENT OUT:RPLOUT,QUOTATION:QUOT,PURCHASE ORDER:PORD,SALE ORDER:SORD,BREAKAGE:BREAKAGE,SHORTAGE:SHORTAGE,SURPLUS:SURPLUS,HOLD:HOLD,RELEASE:RELEASE"
        Dim varBill As String() = Split(vbillscript, ",")
        Dim gstring As String = ""
        ' The order of entries in FromTbl only decides which branch opens the UNION string. The
        ' row order on screen is fixed later by the constant nos column in each branch.
        For i = LBound(strfromtbl) To UBound(strfromtbl)
            Dim bType As String = ""
            ' The lookup result is wrapped as an SQL string literal ending in a dash, and each
            ' branch adds the document number to it with + to build the sl column. If the lookup
            ' returned X for a sale numbered 12, sl would read X-12.
            bType = "'" & AS_GetTypeOfTheTable_200911(constring, strfromtbl(i), vbillscript) & "-'"
            bType = Trim(bType)
            Dim vQty As String = ""
            ' Each branch selects the table label as a Type column. The outer query does not pick
            ' Type, so it never reaches the grid.
            vQty = "'" & strfromtbl(i) & "' as Type,"

            If UCase(strfromtbl(i)) = "SALE" Then

                Dim Billlen As Integer = 0
                ' The length returned here is the number of leading characters to skip in a sale
                ' number before reading its numeric part.
                Billlen = AS_GetBillSeriesLength_210911(constring, "SALE")

                ' Every branch follows the same pattern. The first contributing table starts
                ' gstring, and each later one is appended with " union ". UNION drops rows that
                ' are identical in every column, and the result's column names come from whichever
                ' SELECT comes first.
                If gstring = "" Then
                    ' ano is the numeric part of the sale number, used as the last sort key. With
                    ' a length of 3 and invno ABC45, mid starts at character 4, giving "45", and
                    ' val turns that into 45. The date filter is on a.invdate and is inclusive at
                    ' both ends. Dates are written as #MM/dd/yyyy# literals, which Access reads
                    ' month first.
                    gstring = "Select 1 as Nos, " & vQty & bType & "+trim(a.invno) as sl,val(mid(a.invno," & Billlen + 1 & ",len(a.invno))) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union Select 1 as nos, " & vQty & bType & "+trim(a.invno) as sl,val(mid(a.invno," & Billlen + 1 & ",len(a.invno))) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "TOUT" Then

                If gstring = "" Then
                    ' The nos constant is the first sort key of the outer query. All rows of a
                    ' document kind therefore stay together, in nos order rather than in FromTbl
                    ' order; for example, money receipts (9) come after debit notes (8) but before
                    ' purchase challans (13). Transfer-out and later kinds use val of the whole
                    ' number as ano.
                    gstring = "SELECT 2 as nos," & vQty & bType & "+ trim(a.invno) as sl, val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 2 as nos," & vQty & bType & "+ trim(a.invno) as sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "PACKING SLIP" Then

                If gstring = "" Then
                    ' Packing slips use the same invno/invdate layout as transfer-out, with group
                    ' number 3.
                    gstring = "SELECT 3 as nos," & vQty & bType & "+ trim(a.invno) AS sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 3 as nos, " & vQty & bType & "+ trim(a.invno) AS sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "PURCHASE" Then

                If gstring = "" Then
                    ' A purchase shows both of its numbers, sno then invno joined by '::', and
                    ' both of its dates joined the same way. The filter, the sort date and ano all
                    ' come from sno/sdate, not from the supplier invoice fields.
                    gstring = "SELECT 4 as nos," & vQty & bType & "+trim(a.sno) + '::' + trim(a.invno) AS sl, val(a.sno) as ano,format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 4 as nos," & vQty & bType & "+trim(a.sno) + '::' + trim(a.invno) AS sl, val(a.sno) as ano,format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "TIN" Then

                If gstring = "" Then
                    ' Transfer-in rows are filtered on a.sdate but sorted on a.invdate (xdate).
                    ' Within group 5, the order can therefore differ from the filtered date.
                    gstring = "SELECT 5 as nos," & vQty & bType & "+trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 5 as nos," & vQty & bType & "+trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "SAMPLE" Then

                If gstring = "" Then
                    ' Sample documents use the plain invno/invdate layout, with group number 6.
                    gstring = "SELECT 6 as nos," & vQty & bType & "+trim(a.invno) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 6 as nos," & vQty & bType & "+trim(a.invno) as sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "CREDIT NOTE" Then

                If gstring = "" Then
                    ' Credit notes are numbered and dated by creditno/creditdate instead of
                    ' invno/invdate. These columns fill the same sl, ano, sdate and xdate
                    ' positions.
                    gstring = "SELECT 7 as nos," & vQty & bType & "+trim(a.creditno) as sl, val(a.creditno) as ano,format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    ' Because the UNION takes its column names from the first SELECT, the alias on
                    ' this appended branch does not change the outer query's sdate reference.
                    gstring = gstring & " union SELECT 7 as nos," & vQty & bType & "+trim(a.creditno) as sl, val(a.creditno) as ano,format(a.creditdate,'dd/mm/yy') as creditdate ,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "DEBIT NOTE" Then

                If gstring = "" Then
                    ' Debit notes are read from the debit table but use the same
                    ' creditno/creditdate columns as credit notes, with group number 8.
                    gstring = "SELECT 8 as nos," & vQty & bType & "+trim(a.creditno) as sl, val(a.creditno) as ano,format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 8 as nos," & vQty & bType & "+trim(a.creditno) as sl,val(a.creditno) as ano, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "PURCHASE CHALLAN" Then

                If gstring = "" Then
                    ' Purchase challans follow the transfer-in layout: the filter is on sdate, the
                    ' sort is on invdate, and sl combines sno and invno.
                    gstring = "SELECT 13 as nos," & vQty & bType & "+trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 13 as nos," & vQty & bType & "+trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "REPLACEMENT IN" Then

                If gstring = "" Then
                    ' Replacement-in rows reuse the credit-note column names
                    ' (creditno/creditdate), with group 14.
                    gstring = "SELECT 14 as nos," & vQty & bType & "+trim(str(a.creditno)) as sl,val(a.creditno) as ano, format(a.creditdate,'dd/mm/yy') as sdate, a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 14 as nos," & vQty & bType & "+trim(str(a.creditno)) as sl,val(a.creditno) as ano, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "REPLACEMENT OUT" Then

                If gstring = "" Then
                    ' Replacement-out rows use invno/invdate, with group 15.
                    gstring = "SELECT 15 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 15 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "QUOTATION" Then

                If gstring = "" Then
                    ' Quotations use the plain invno/invdate layout, with group 16.
                    gstring = "SELECT 16 as nos," & vQty & bType & "+trim(a.invno) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 16 as nos," & vQty & bType & "+trim(a.invno) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "PURCHASE ORDER" Then

                If gstring = "" Then
                    ' The order tables keep their date in a column called date. It is bracketed
                    ' because date is a reserved word in Access SQL. Orders are numbered by sno.
                    gstring = "SELECT 17 as nos," & vQty & bType & "+trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 17 as nos," & vQty & bType & "+trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "SALE ORDER" Then

                If gstring = "" Then
                    ' Sale orders mirror purchase orders but read the orderin table, with group
                    ' 18.
                    gstring = "SELECT 18 as nos," & vQty & bType & "+trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 18 as nos," & vQty & bType & "+trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "BREAKAGE" Then

                If gstring = "" Then
                    ' Breakage, shortage and surplus rows select an empty string as pname, so the
                    ' party join adds nothing to what is shown. These rows still keep their own
                    ' gross and print count.
                    gstring = "SELECT 19 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 19 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "SHORTAGE" Then

                If gstring = "" Then
                    ' Shortage uses the same layout as breakage, with group 20.
                    gstring = "SELECT 20 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 20 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "SURPLUS" Then

                If gstring = "" Then
                    ' Surplus uses the same layout as breakage, with group 21.
                    gstring = "SELECT 21 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,'' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 21 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "HOLD" Then

                If gstring = "" Then
                    ' Hold documents show the party name, unlike the three stock-adjustment kinds
                    ' above, with group 22.
                    gstring = "SELECT 22 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 22 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If

            ElseIf UCase(strfromtbl(i)) = "RELEASE" Then

                If gstring = "" Then
                    ' Release documents use the same layout as hold, with group 23.
                    gstring = "SELECT 23 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                Else
                    gstring = gstring & " union SELECT 23 as nos," & vQty & bType & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype
                End If
                '-----------------------------------
            ElseIf UCase(strfromtbl(i)) = "MONEY RECEIPT" Then
                '-----------------------------------
                If gstring = "" Then
                    ' Money receipts start from the money header and right-join the detail lines
                    ' and parties. Only detail lines with acctype 'Cr' are kept, and each line's
                    ' cramount is shown as gross. DISTINCT collapses identical lines, but a
                    ' receipt with two credit lines of different party or amount still gives two
                    ' rows. printtype follows the closing # directly, which works because it
                    ' begins with a space.
                    gstring = "SELECT DISTINCT 9 as nos," & vQty & bType & "+trim(a.mno) AS sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy " & " FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) " & "WHERE (c.acctype = 'Cr') and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & printtype
                Else
                    gstring = gstring & " union SELECT DISTINCT 9 as nos," & vQty & bType & "+trim(a.mno) AS sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy " & " FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) " & "WHERE (c.acctype = 'Cr') and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & printtype
                End If
            ElseIf UCase(strfromtbl(i)) = "VOUCHER" Then
                '-----------------------------------
                If gstring = "" Then
                    ' Vouchers mirror money receipts, but keep the 'Dr' detail lines and show
                    ' dramount as gross.
                    gstring = "SELECT DISTINCT 10 as nos," & vQty & bType & "+trim(a.mno) as sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy " & "FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno) " & "WHERE (c.acctype = 'Dr') and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & printtype
                Else
                    gstring = gstring & " union SELECT DISTINCT 10 as nos," & vQty & bType & "+trim(a.mno) as sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy " & "FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno) " & "WHERE (c.acctype = 'Dr') and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & printtype
                End If
            ElseIf UCase(strfromtbl(i)) = "JOURNAL" Then

                If gstring = "" Then
                    ' Journal rows are grouped by date, party and print count, restricted to debit
                    ' lines of parties whose accounttype is 1 or 2. first() takes one voucher
                    ' number and one debit amount per group. Several journals for the same party
                    ' on the same date with the same print count therefore appear as one row. The
                    ' printtype filter sits in WHERE, before the grouping.
                    gstring = "SELECT 11 as nos," & vQty & bType & "+trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode " & _
                    "where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype & " group by a.mdate , b.pname, a.PrintCopy"
                Else
                    gstring = gstring & " union SELECT 11 as nos," & vQty & bType & "+trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode " & _
                    "where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype & " group by a.mdate , b.pname, a.PrintCopy"
                End If
            ElseIf UCase(strfromtbl(i)) = "MULTI VOUCHER" Then
                '-----------------------------------
                If gstring = "" Then
                    ' Multi vouchers use the same grouped query as journals, but read the mjournal
                    ' tables, with group 12.
                    gstring = "SELECT 12 as nos," & vQty & bType & "+trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode " & _
                    "where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype & " group by a.mdate , b.pname, a.PrintCopy"
                Else
                    gstring = gstring & " union SELECT 12 as nos," & vQty & bType & "+trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode " & _
                    "where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printtype & " group by a.mdate , b.pname, a.PrintCopy"
                End If

            End If

        Next

        ' When no FromTbl entry matched a known label, there is no query to run. The connection is
        ' closed and the grid keeps only its header setup.
        If gstring = "" Then
            If (cnSaleReport.State = 1) Then cnSaleReport.Close()
            Exit Sub
        End If

        Dim strsql As String = ""
        ' The outer query renames the columns to the grid captions, since the bound recordset
        ' supplies the headers. It formats gross as text with two decimals (1234.5 becomes
        ' 1234.50) and shows a null print count as 0. Rows are sorted by document group, then
        ' date, then the numeric document number.
        strsql = "Select sl as [NO],sdate as [DATE],pname as [PARTY NAME],format(gross,'#0.00') AS [GROSS],IIF(printcopy IS NULL,0,printcopy) AS [PRINTED] from (" & gstring & ") order by nos,xdate,ano"
        '---------------------added 210911
        If rscriteria.State = 1 Then rscriteria.Close()
        rscriteria.DataSource = Nothing
        If rscriteria.State = 1 Then rscriteria.Close()
        ' Err is cleared so that the check after Open reflects only the Open call. Because of On
        ' Error Resume Next, a bad query would otherwise run on silently.
        Err.Clear()
        rscriteria.Open(strsql, cnSaleReport, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' A failed query, for example a table in FromTbl that the database lacks, shows the
        ' provider's message and ends the run with the connection closed.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If (cnSaleReport.State = 1) Then cnSaleReport.Close()
            Exit Sub
        End If

        '----------------------------------------
        Dim zcntr As Integer
        ' Right after opening, ADO's AbsolutePosition is 1 when the recordset has rows. For an
        ' empty result it holds a negative position constant, so the test below separates an empty
        ' result from a non-empty one.
        zcntr = rscriteria.AbsolutePosition
        ''--------------------
        Dim cntrhh As Long
        '------------------------
        cntrhh = zcntr '
        Dim ptitle As String = "Debit Note Register " & cdt1 & " To " & cdt2

        Dim pvar As String
        Dim pno As Integer
        ' With rows present, a progress window is opened and then closed again two lines later.
        ' With no rows, pmsProcessStatus is asked about pno while pno still holds its default of
        ' 0, and a true answer ends the run at that point.
        If Val(cntrhh) = 1 Then
            pno = pmsSetProcess("Please Wait !!! Preparing Report.....", ptitle)
        Else
            If pmsProcessStatus(pno, "") Then
                Exit Sub
            End If
        End If
        pvar = "Gathering Information....."
        pmsCloseProcess(pno)
        '-----
        With myform
            ' Binding replaces the grid's rows and headers with the query result. The recordset is
            ' closed immediately after, so every later step reads and writes only grid properties.
            .MSHFlexGrid1.Recordset = rscriteria

            rscriteria.Close()

            ' Alignments and the wider widths for columns 0 and 2 are set again on the bound grid.
            ' Columns 3 and 4 stay right-aligned for the amount and print count.
            .MSHFlexGrid1.set_ColAlignment(0, 1) '1-Left Center
            '----------------------------------
            .MSHFlexGrid1.set_ColWidth(0, 2200)
            '----------- column 0 -----------

            '----------- column 1 -----------
            .MSHFlexGrid1.set_ColAlignment(1, 1) '1-Left Center
            '----------------------------------
            '----------- column 2 -----------
            .MSHFlexGrid1.set_ColAlignment(2, 1) '1-Left Center
            .MSHFlexGrid1.set_ColWidth(2, 3000)
            '----------------------------------
            '----------- column 3 -----------
            .MSHFlexGrid1.set_ColAlignment(3, 7)  '7-Right Center
            '----------------------------------
            '----------- column 4 -----------
            .MSHFlexGrid1.set_ColAlignment(4, 7) '7-Right Center
            '----------------------------------

            If .MSHFlexGrid1.Rows > 2 Then
                ' The total line needs at least two data rows, since the header row counts toward
                ' Rows. With 5 data rows, Rows goes from 6 to 9. Row 7 gets "Total: 5" (9 - 4),
                ' and rows 6 and 8 stay blank as spacing. A single-row result gets no total.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 0, "Total: " & .MSHFlexGrid1.Rows - 4)
                ' CellFontBold and CellBackColor apply to the current cell, so Col and Row must
                ' first point at the total caption.
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 2
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.CellBackColor = Color.Yellow
            End If
            '
            If .MSHFlexGrid1.Rows = 1 Then
                ' An empty result leaves only the header row. Adding a blank row keeps the Row = 1
                ' selection below valid.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            End If
            ' The selection is moved to the first data row, away from the total cell selected
            ' above.
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
        End With
        If rptType = 0 Then
            ' Label3 keeps its font family and size but is made bold. Its text names the print
            ' filter and the date range in dd/MM/yy form. Any rptType other than 0, 1 or 2 leaves
            ' the label as it was.
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Invoice Print Report (Printed) From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        ElseIf rptType = 1 Then
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Invoice Print Report (Not Printed) From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        ElseIf rptType = 2 Then
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Invoice Print Report (All) From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        End If

        myform.Text = "Invoice Print Report"
        ' The log entry records the form caption and at most the first 200 characters of the label
        ' text, so a long title is cut rather than rejected.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform.Show()

        ' The connection stays open until the form is shown and the log is written, then it is
        ' closed.
        If (cnSaleReport.State = 1) Then cnSaleReport.Close()
    End Sub
End Class
