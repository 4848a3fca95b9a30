' Builds a document print-status report for the date range cdt1 to cdt2 and loads it into the
' MSHFlexGrid1 of the form passed in. For each comma-separated name in FromTbl, one SELECT over
' that document table joined to party is added to a single UNION query. Each SELECT is tagged with
' a fixed nos number and the table name, and rptType adds a printcopy filter. The combined rows
' are sorted by nos and then by date, and are written to the grid in one pass, with a heading row
' whenever the type changes, "Total: n" rows, and a grand total when more than one type appears.
' The row numbers of headings and totals are kept as comma-separated strings and styled after the
' pass; Label3, the caption and the user log are set last, and then the form is shown.
Imports System.Security.Cryptography
Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound and must expose MSHFlexGrid1 and Label3 along with Text and Show.
    ''' rptType 0 lists printed documents, 1 lists unprinted ones and 2 lists all of them. FromTbl
    ''' is a comma-separated list of display names such as "SALE,TOUT".
    ''' </summary>
    Public Sub as_invoiceprintingreport_WithGrouping_200911(ByVal myform As Object, ByVal constring As String, ByVal rptType As Integer, ByVal FromTbl As String)
        ' Every failing statement is skipped and execution continues with the next one. For that
        ' reason, the State checks on the connection and the recordset further down are what
        ' actually stop the method when opening fails.
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        ' The connection stays open until the form has been shown, and it is closed on each exit
        ' path that is reached.
        Dim con As New ADODB.Connection
        con.Open(constring, "", "", -1)
        ' groupCount counts the records in the current type group. recCount and totalGross cover
        ' the whole report, and typeCount is the number of distinct types written. totalRows and
        ' typeRows hold grid row indexes joined with commas.
        Dim groupCount As Long = 0
        Dim totalGross As Double = 0
        Dim recCount As Long = 0
        Dim typeCount As Integer = 0
        Dim totalRows As String = ""
        Dim typeRows As String = ""
        With myform
            With .MSHFlexGrid1
                ' Fixed rows and columns are cleared first so that the grid can be emptied to zero
                ' rows before the header is rebuilt.
                .FixedRows = 0
                .Rows = 0
                .FixedCols = 0
                .set_Cols(5)
                ' Two rows are added: row 0 holds the column captions and row 1 is left blank. The
                ' first type heading therefore lands on row 2.
                .Rows = .Rows + 2
                .set_TextMatrix(.Rows - 2, 0, "NO")
                .set_ColWidth(0, 2200)
                ' Alignment code 1 is left-centre, used for the text columns. Code 7, used below
                ' for GROSS and PRINTED, is right-centre.
                .set_ColAlignmentHeader(0, 1)
                .set_ColAlignment(0, 1)
                .set_TextMatrix(.Rows - 2, 1, "DATE")
                .set_ColWidth(1, 2500)
                .set_ColAlignmentHeader(1, 1)
                .set_ColAlignment(1, 1)
                .set_TextMatrix(.Rows - 2, 2, "PARTY NAME")
                .set_ColWidth(2, 3000)
                .set_ColAlignmentHeader(2, 1)
                .set_ColAlignment(2, 1)
                .set_TextMatrix(.Rows - 2, 3, "GROSS")
                .set_ColWidth(3, 1500)
                .set_ColAlignmentHeader(3, 7)
                .set_ColAlignment(3, 7)
                .set_TextMatrix(.Rows - 2, 4, "PRINTED")
                .set_ColWidth(4, 1000)
                .set_ColAlignmentHeader(4, 7)
                .set_ColAlignment(4, 7)
                ' The names are split on commas without trimming. A space after a comma therefore
                ' keeps that entry from matching any of the names in the branches below, and an
                ' unmatched name is silently skipped.
                Dim tables() As String = Split(FromTbl, ",")
                Dim i As Integer
                Dim printFilter As String
                ' printcopy above zero counts as printed, while zero or NULL counts as not
                ' printed. Any other rptType leaves printFilter unassigned, which concatenates as
                ' an empty string, so no filter is applied and no title is set.
                If rptType = 0 Then
                    printFilter = " and a.printcopy>0 "
                ElseIf rptType = 1 Then
                    printFilter = " and (a.printcopy=0 or a.printcopy is null) "
                ElseIf rptType = 2 Then
                    printFilter = ""
                End If
                Dim rs As New ADODB.Recordset
                ' This is a list of DISPLAY:CODE pairs, and the whole string is passed to
                ' AS_GetTypeOfTheTable_200911 for each table.
                Dim tableTypes As String = "SALE:SALE,TOUT:TOUT,PACKING SLIP:SP,PURCHASE:PURCHASE,TIN:TIN,SAMPLE:SAMPLE,CREDIT NOTE:CDT,DEBIT NOTE:DBT,MONEY RECEIPT:MONEY RECEIPT,VOUCHER:VOUCHER,JOURNAL:JOURNAL,MULTI VOUCHER:MULTI VOUCHER,PURCHASE CHALLAN:CHLN,REPLACEMENT IN:RPLIN,REPLACEMENT OUT:RPLOUT,QUOTATION:QUOT,PURCHASE ORDER:PORD,SALE ORDER:SORD,BREAKAGE:BREAKAGE,SHORTAGE:SHORTAGE,SURPLUS:SURPLUS,HOLD:HOLD,RELEASE:RELEASE"
                Dim typeList() As String = Split(tableTypes, ",")
                Dim sqlUnion As String = ""
                Dim strSql As String
                Dim j As Long
                Dim totalRowList() As String, typeRowList() As String
                Dim prefix As String, typeCol As String
                For i = LBound(tables) To UBound(tables)
                    prefix = ""
                    ' The value returned is wrapped as a quoted SQL literal ending in a hyphen. If
                    ' the call returned ABC, for example, prefix would be 'ABC-', and each member
                    ' computes sl as 'ABC-' + trim(number).
                    prefix = "'" & AS_GetTypeOfTheTable_200911(constring, tables(i), tableTypes) & "-'"
                    prefix = Trim(prefix)
                    typeCol = ""
                    ' The display name becomes a constant Type column. The grouping loop later
                    ' compares this column to detect where each group starts.
                    typeCol = "'" & tables(i) & "' as Type,"
                    ' Each branch either starts sqlUnion or appends " union " to it, so the first
                    ' matched name supplies the column names. The nos constant, not the order
                    ' within FromTbl, decides where the group appears in the report. SQL UNION
                    ' drops identical rows, so a name listed twice adds no duplicate rows.
                    If UCase(tables(i)) = "SALE" Then
                        If sqlUnion = "" Then
                            ' The date literals use the #MM/dd/yyyy# form, which Jet reads month
                            ' first whatever the locale, and BETWEEN includes both end dates.
                            ' Because the WHERE clause tests a.invdate, party rows without a
                            ' matching sale drop out.
                            sqlUnion = "Select 1 as Nos, " & typeCol & prefix & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union Select 1 as nos, " & typeCol & prefix & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "TOUT" Then
                        If sqlUnion = "" Then
                            ' Transfer-out rows keep the invoice number and date. The LEFT join
                            ' keeps documents whose pcode has no party, and pname is then NULL,
                            ' which the grid shows as blank.
                            sqlUnion = "SELECT 2 as nos," & typeCol & prefix & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 2 as nos," & typeCol & prefix & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "PACKING SLIP" Then
                        If sqlUnion = "" Then
                            sqlUnion = "SELECT 3 as nos," & typeCol & prefix & "+ trim(a.invno) AS sl, format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 3 as nos, " & typeCol & prefix & "+ trim(a.invno) AS sl, format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "PURCHASE" Then
                        If sqlUnion = "" Then
                            ' For a purchase, sl joins the serial and invoice numbers with "::"
                            ' and sdate shows both dates the same way. Both the range test and the
                            ' sort key xdate use a.sdate.
                            sqlUnion = "SELECT 4 as nos," & typeCol & prefix & "+trim(a.sno) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 4 as nos," & typeCol & prefix & "+trim(a.sno) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "TIN" Then
                        If sqlUnion = "" Then
                            ' Transfer-in rows are filtered on a.sdate but sorted on a.invdate.
                            ' Within this group, the order can therefore differ from the dates
                            ' used to select the rows. str() converts the numeric serial before
                            ' trim.
                            sqlUnion = "SELECT 5 as nos," & typeCol & prefix & "+trim(str(a.sno)) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 5 as nos," & typeCol & prefix & "+trim(str(a.sno)) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "SAMPLE" Then
                        If sqlUnion = "" Then
                            sqlUnion = "SELECT 6 as nos," & typeCol & prefix & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 6 as nos," & typeCol & prefix & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "CREDIT NOTE" Then
                        If sqlUnion = "" Then
                            ' Credit notes use creditno and creditdate in place of invoice
                            ' columns.
                            sqlUnion = "SELECT 7 as nos," & typeCol & prefix & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            ' This member names its formatted date creditdate. Because a UNION
                            ' takes its column names from the first SELECT, the outer query still
                            ' reads this column as sdate.
                            sqlUnion = sqlUnion & " union SELECT 7 as nos," & typeCol & prefix & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as creditdate ,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "DEBIT NOTE" Then
                        If sqlUnion = "" Then
                            ' Debit notes use the same creditno and creditdate columns as credit
                            ' notes but read the debit table, with nos 8.
                            sqlUnion = "SELECT 8 as nos," & typeCol & prefix & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 8 as nos," & typeCol & prefix & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "PURCHASE CHALLAN" Then
                        If sqlUnion = "" Then
                            ' A purchase challan is shaped like TIN: the serial and invoice are
                            ' joined by "::", the range test is on sdate, and the rows are ordered
                            ' by invdate.
                            sqlUnion = "SELECT 13 as nos," & typeCol & prefix & "+trim(str(a.sno)) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 13 as nos," & typeCol & prefix & "+trim(str(a.sno)) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "REPLACEMENT IN" Then
                        If sqlUnion = "" Then
                            ' creditno is passed through str() here, which suggests a numeric
                            ' column in replacein, unlike the credit table above.
                            sqlUnion = "SELECT 14 as nos," & typeCol & prefix & "+trim(str(a.creditno)) as sl, format(a.creditdate,'dd/mm/yy') as sdate, a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 14 as nos," & typeCol & prefix & "+trim(str(a.creditno)) as sl, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "REPLACEMENT OUT" Then
                        If sqlUnion = "" Then
                            sqlUnion = "SELECT 15 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 15 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "QUOTATION" Then
                        If sqlUnion = "" Then
                            sqlUnion = "SELECT 16 as nos," & typeCol & prefix & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 16 as nos," & typeCol & prefix & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "PURCHASE ORDER" Then
                        If sqlUnion = "" Then
                            ' [date] is bracketed because DATE is a reserved word in Jet SQL.
                            ' Purchase orders are numbered by sno and have no invoice number.
                            sqlUnion = "SELECT 17 as nos," & typeCol & prefix & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 17 as nos," & typeCol & prefix & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "SALE ORDER" Then
                        If sqlUnion = "" Then
                            ' Sale orders mirror purchase orders but read orderin, with nos 18.
                            sqlUnion = "SELECT 18 as nos," & typeCol & prefix & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 18 as nos," & typeCol & prefix & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "BREAKAGE" Then
                        If sqlUnion = "" Then
                            ' For breakage, shortage and surplus, pname is forced to an empty
                            ' string, so the party join supplies nothing to the output.
                            sqlUnion = "SELECT 19 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 19 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "SHORTAGE" Then
                        If sqlUnion = "" Then
                            sqlUnion = "SELECT 20 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 20 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "SURPLUS" Then
                        If sqlUnion = "" Then
                            sqlUnion = "SELECT 21 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,'' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 21 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "HOLD" Then
                        If sqlUnion = "" Then
                            ' Hold and release rows are shaped like replacement out: the invoice
                            ' number is passed through str(), and the invoice date is used both
                            ' for the range test and for sorting.
                            sqlUnion = "SELECT 22 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 22 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "RELEASE" Then
                        If sqlUnion = "" Then
                            sqlUnion = "SELECT 23 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT 23 as nos," & typeCol & prefix & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "MONEY RECEIPT" Then
                        If sqlUnion = "" Then
                            ' In a money receipt, gross is the credit amount of each 'Cr' detail
                            ' line. A receipt with several credit lines therefore yields several
                            ' rows, and DISTINCT removes only rows that are exact repeats. The
                            ' c.acctype test in the WHERE clause also drops receipts that have no
                            ' detail line.
                            sqlUnion = "SELECT DISTINCT 9 as nos," & typeCol & prefix & "+trim(a.mno) AS sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy  FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) WHERE (c.acctype = 'Cr') and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT DISTINCT 9 as nos," & typeCol & prefix & "+trim(a.mno) AS sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy  FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) WHERE (c.acctype = 'Cr') and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "VOUCHER" Then
                        If sqlUnion = "" Then
                            ' Vouchers mirror money receipts but take the debit amount of each
                            ' 'Dr' line.
                            sqlUnion = "SELECT DISTINCT 10 as nos," & typeCol & prefix & "+trim(a.mno) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno) WHERE (c.acctype = 'Dr') and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & printFilter
                        Else
                            sqlUnion = sqlUnion & " union SELECT DISTINCT 10 as nos," & typeCol & prefix & "+trim(a.mno) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno) WHERE (c.acctype = 'Dr') and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & printFilter
                        End If
                    ElseIf UCase(tables(i)) = "JOURNAL" Then
                        If sqlUnion = "" Then
                            ' Journal rows are grouped by date, party name and printcopy. first()
                            ' picks one entry number and one debit amount per group. Only 'Dr'
                            ' lines whose party has accounttype 1 or 2 are counted, and the filter
                            ' on b means that lines without a party are dropped.
                            sqlUnion = "SELECT 11 as nos," & typeCol & prefix & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter & " group by a.mdate , b.pname, a.PrintCopy"
                        Else
                            sqlUnion = sqlUnion & " union SELECT 11 as nos," & typeCol & prefix & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter & " group by a.mdate , b.pname, a.PrintCopy"
                        End If
                    ElseIf UCase(tables(i)) = "MULTI VOUCHER" Then
                        If sqlUnion = "" Then
                            ' Multi vouchers use the same grouped shape as journals, over the
                            ' mjournal tables, with nos 12.
                            sqlUnion = "SELECT 12 as nos," & typeCol & prefix & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter & " group by a.mdate , b.pname, a.PrintCopy"
                        Else
                            sqlUnion = sqlUnion & " union SELECT 12 as nos," & typeCol & prefix & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & printFilter & " group by a.mdate , b.pname, a.PrintCopy"
                        End If
                    End If
                Next
                ' If no name matched, no query is run and the form is not shown. The grid is left
                ' with only its two header rows.
                If sqlUnion = "" Then
                    If con.State = 1 Then
                        con.Close()
                    End If
                    Exit Sub
                End If
                strSql = ""
                ' Wrapping the union lets one ORDER BY sort all of its members. nos keeps each
                ' type together in a fixed order, and xdate sorts by the real date value rather
                ' than by the dd/mm/yy text.
                strSql = "Select nos,type,sl,sdate,xdate,pname,gross,printcopy from (" & sqlUnion & ") order by nos,xdate"
                If rs.State = 1 Then
                    rs.Close()
                End If
                ' A static cursor is used so that RecordCount returns the true row count, which
                ' the empty check and the grand total depend on.
                rs.Open(strSql, con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
                ' With errors suppressed, a failed Open leaves rs closed, and this check ends the
                ' method before any rows are written.
                If rs.State <> 1 Then
                    If con.State = 1 Then
                        con.Close()
                    End If
                    Exit Sub
                End If
                Dim lastType As String
                If rs.RecordCount > 0 Then
                    lastType = ""
                    While Not rs.EOF
                        ' lastType begins empty, so the first record always opens a group. Because
                        ' the rows are sorted by nos, each Type value forms one contiguous run.
                        If lastType = "" Or lastType <> rs.Fields("type").Value Then
                            ' Before a new heading is written, the previous group is closed with a
                            ' total row. The total row is only added when that group had two or
                            ' more records.
                            If lastType <> "" Then
                                If groupCount > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "Total: " & CStr(groupCount))
                                    If totalRows = "" Then
                                        totalRows = CStr(.Rows - 1)
                                    Else
                                        totalRows = totalRows & "," & CStr(.Rows - 1)
                                    End If
                                End If
                            End If
                            ' Worked example: two SALE records then one TOUT record. Row 2 becomes
                            ' "SALE", rows 3 and 4 hold the sales, row 5 reads "Total: 2", row 6
                            ' becomes "TOUT" and row 7 holds its record. This gives typeRows "2,6"
                            ' and totalRows "5".
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rs.Fields("type").Value)
                            If typeRows = "" Then
                                typeRows = CStr(.Rows - 1)
                            Else
                                typeRows = typeRows & "," & CStr(.Rows - 1)
                            End If
                            lastType = CStr(rs.Fields("type").Value)
                            groupCount = 0
                            typeCount = typeCount + 1
                        End If
                        recCount = recCount + 1
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, rs.Fields("sl").Value)
                        .set_TextMatrix(.Rows - 1, 1, rs.Fields("sdate").Value)
                        ' A NULL party name, which comes from the outer joins, is shown as blank.
                        ' A NULL printcopy is shown as 0 so that the column is never empty.
                        .set_TextMatrix(.Rows - 1, 2, IIf(IsDBNull(rs.Fields("pname").Value), "", rs.Fields("pname").Value))
                        ' Gross is shown with two decimals, so 1250.5 is written as 1250.50.
                        .set_TextMatrix(.Rows - 1, 3, Format(rs.Fields("gross").Value, "#0.00"))
                        .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(rs.Fields("printcopy").Value), 0, rs.Fields("printcopy").Value))
                        groupCount = groupCount + 1
                        totalGross = totalGross + rs.Fields("gross").Value
                        rs.MoveNext()
                    End While
                    ' The last group has no following heading to close it, so its total is written
                    ' here under the same rule of two or more records.
                    If groupCount > 1 Then
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, "Total: " & CStr(groupCount))
                        If totalRows = "" Then
                            totalRows = CStr(.Rows - 1)
                        Else
                            totalRows = totalRows & "," & CStr(.Rows - 1)
                        End If
                    End If
                    ' A grand total is written only when more than one type appeared. Three rows
                    ' are added, and the middle one holds the count, so it sits between blank
                    ' rows. In the example, the count would be 3 on row 9.
                    If typeCount > 1 Then
                        .Rows = .Rows + 3
                        .set_TextMatrix(.Rows - 2, 0, "Grand Total: " & CStr(rs.RecordCount))
                        .Row = .Rows - 2
                        .Col = 0
                        .CellFontBold = True
                        .CellBackColor = Color.Yellow
                    End If
                End If
                rs.Close()
                j = 0
                ' Split on an empty string yields one empty element, so the total rows are styled
                ' only when at least one group reached two records.
                totalRowList = Split(totalRows, ",")
                typeRowList = Split(typeRows, ",")
                j = 0
                If totalRows <> "" Then
                    For j = LBound(totalRowList) To UBound(totalRowList)
                        ' The stored row number is text and is converted to the row index when
                        ' assigned.
                        .Row = totalRowList(j)
                        .Col = 0
                        .CellFontItalic = True
                        .CellFontBold = True
                    Next
                End If
                j = 0
                ' Headings get the same bold yellow style as the grand total, applied here once
                ' all the rows exist.
                For j = LBound(typeRowList) To UBound(typeRowList)
                    .Row = typeRowList(j)
                    .Col = 0
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                Next
                ' Row 0 becomes the fixed caption row again now that the grid is filled.
                .FixedRows = 1
                .FixedCols = 0
                ' The selection moves to row 2, the first heading, when there is data. Otherwise
                ' it moves to the blank row 1.
                If .Rows > 2 Then
                    .Row = 2
                Else
                    .Row = 1
                End If
                .Col = 0
            End With
            ' The title uses the same rptType values as the print filter and shows the range in
            ' day-first order, unlike the month-first SQL literals.
            If rptType = 0 Then
                ' A new Font is built with the same name and size but bold style.
                .Label3.Font = New Font(.Label3.Font.name.ToString(), CSng(.Label3.Font.size), FontStyle.Bold)
                .Label3.Text = "Invoice Print Report (Printed) From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
            ElseIf rptType = 1 Then
                .Label3.Font = New Font(.Label3.Font.name.ToString(), CSng(.Label3.Font.size), FontStyle.Bold)
                .Label3.Text = "Invoice Print Report (Not Printed) From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
            ElseIf rptType = 2 Then
                .Label3.Font = New Font(.Label3.Font.name.ToString(), CSng(.Label3.Font.size), FontStyle.Bold)
                .Label3.Text = "Invoice Print Report (All) From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
            End If
            .Text = "Invoice Print Report"
            ' At most the first 200 characters of the title are passed to WriteUserlog, together
            ' with the caption, the connection string and LoginOperator.
            SK_ModGlobal.WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            .Show()
            ' The connection is closed only after the form is shown, because every grid value has
            ' already been copied out of the recordset.
            If con.State = 1 Then
                con.Close()
            End If
        End With
    End Sub


End Class
