' Builds a dated transaction listing for a chosen date range and hands it to SK_DailyStatusReport
' to display on myform. It first settles the range in the shared cdt1 and cdt2 fields, falling
' back to the company's financial year or a date dialog. It then fills the shared SK_FrmCusparty
' form through Sk_LoadCusparty so the user can pick document types, and reads that form's grid.
' Those choices, plus number prefixes from the Parameter table, become one UNION query. The run is
' pushed onto the caller's display stack and returned through the shared retval11 collection;
' every early exit returns Nothing.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    Function SK_DailyStatusReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With this active, a failing statement does not raise; execution moves to the next line,
        ' so a failed open or query shows up only as missing or empty report data.
        On Error Resume Next
        Dim rn As ADODB.Recordset
        Dim CFOpen As clsPmsErrorLog
        CFOpen = New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' The grid and captions are cleared before any dialog or query, so a run that exits early
        ' leaves an empty form rather than the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim Fdate As String
        Dim tdate As String
        rn = New ADODB.Recordset
        Dim frm As Object
        frm = myform

        ' cdt1 and cdt2 are fields shared with the rest of the class; from here on they, not the
        ' parameters, carry the range.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, the financial year fills in unset dates and the date
        ' dialog is always shown; otherwise the dialog appears only when a date is unset.
        If UseReportDateUniv = False Then
            Dim tn2 As New ADODB.Recordset
            Dim sqlstr As String
            Dim yearfrom As Date
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            ' Cursor type 3 is a static cursor; the fields below are read from whichever company
            ' row is current after opening, normally the first.
            tn2.Open(sqlstr, cn, 3)
            ' FINANCIAL DATE ALWAYS pop up otherwise use cddt1.value cddt2.value
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                ' A date is treated as unset when it is not a date or equals the empty Date value,
                ' whose time-only text is 12:00:00 AM; both ends then come from the company's
                ' yearfrom and yearto.
                cdt1 = tn2.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = tn2.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfrom = tn2.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            tn2.Close()
            ' A dialog result of 5 abandons the report; leaving here before any assignment makes
            ' the function return Nothing.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then Exit Function

        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
            End If


        End If
        ' Month-first text is what the #...# date literals in the Access-style SQL below expect;
        ' day 5 of month 3 becomes 03/05 followed by the four-digit year.
        Fdate = VB.Format(cdt1, "MM/dd/yyyy")
        tdate = VB.Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        ' Final guard: if no usable range survived the fallbacks and dialog, no query is built and
        ' Nothing is returned.
        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        Dim CSsl As String
        Dim CSHD As String
        ' The text after the |SL| marker lists twelve type names, one for each Case in the Select
        ' below; a name added here needs a matching Case to produce rows.
        CSsl = "|SL|SALE,TRANSFEROUT,PURCHASE,TRANSFERIN,CREDIT,DEBIT,SAMPLE,MONEY,VOUCHER,JOURNAL,MULTI VOUCHER,PARTY SUMMARY"
        CSHD = "Select Type"
        ' After this returns, the code reads SK_FrmCusparty: cbCheckReject, plus MSHFlexGrid1,
        ' whose column 1 holds a tick value and column 2 a type name.
        Call Sk_ModCusparty.Sk_LoadCusparty(CSsl, 1, CSHD, 2000, "1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)
        ' A ticked reject box skips the whole report, so the function returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Then
        Else
            ' The loops start at row 1, treating row 0 as a header, so a single row means there is
            ' no type to choose.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
            Dim vfilt As Double
            Dim i As Object
            ' vfilt works as a flag: with no row ticked it stays 0 and every type row is included;
            ' with SALE ticked it becomes 5 and only ticked rows are used.
            vfilt = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    vfilt = 5
                    Exit For
                End If
            Next
            Dim rssale As ADODB.Recordset
            rssale = Nothing
            rssale = New ADODB.Recordset
            Dim strSaleFields As String
            Dim strStockTrfOut As String
            Dim strPurchaseField As String
            Dim strStockTrfIn As String
            ' Each report word becomes a quoted SQL literal with a dash appended, later joined to
            ' the document number with +.
            rssale.Open("Select * From Parameter", cn, 3)
            If Not IsDBNull(rssale.Fields("SaleReportWord").Value) Then
                ' Worked example: a word INV gives 'INV-', and a word O'B gives 'O''B-', because
                ' doubling the quote keeps the literal closed. Sale number 1023 then shows as
                ' INV-1023.
                strSaleFields = "'" & Replace(rssale.Fields("SaleReportWord").Value, "'", "''") & "-'"
            Else
                ' A null word yields the empty literal, so numbers appear without a prefix.
                strSaleFields = "''"
            End If
            If Not IsDBNull(rssale.Fields("ToutReportWord").Value) Then
                strStockTrfOut = "'" & Replace(rssale.Fields("ToutReportWord").Value, "'", "''") & "-'"
            Else
                strStockTrfOut = "''"
            End If
            If Not IsDBNull(rssale.Fields("PurchaseReportWord").Value) Then
                strPurchaseField = "'" & Replace(rssale.Fields("PurchaseReportWord").Value, "'", "''") & "-'"
            Else
                strPurchaseField = "''"
            End If
            If Not IsDBNull(rssale.Fields("TinReportWord").Value) Then
                strStockTrfIn = "'" & Replace(rssale.Fields("TinReportWord").Value, "'", "''") & "-'"
            Else
                strStockTrfIn = "''"
            End If
            If Not IsNothing(rssale) Then
                If rssale.State = 1 Then rssale.Close()
                rssale = Nothing
            End If

            ' Sales Register

            Dim FinalQuerySale As String
            Dim FinalQuery As String
            ' This seed SELECT comes first in the union, so its column names (Type1, Type, Sno,
            ' Sdate, Party, Dramount, CrAmount, remarks, Tpno) label every combined row. Each
            ' later SELECT must supply nine columns in the same order.
            FinalQuery = "Select 'A' As Type1,'SALE' As Type ," & "Sale.Invno As Sno," & _
                    "Sale.Invdate As Sdate, Party.Pname As Party," & _
                    "Sale.Gross As Dramount,'0' As CrAmount,Sale.remarks As remarks,Val(Sale.Invno) As Tpno From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0' And Sale.Invdate Between #" & Fdate & "# And #" & tdate & "#"


            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Unticked rows are skipped only when at least one row is ticked; see vfilt above.
                If vfilt = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    ' CSHD is reused here for the type name, so after the loop it holds the type
                    ' of the last included row. That value is what gets stored and passed on.
                    CSHD = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2)
                    Select Case CSHD
                        Case "SALE"
                            ' Sales amounts go to the debit column and credit is a literal '0'.
                            ' Tpno is the length of the document number text.
                            FinalQuerySale = "Select 'A' As Type1,'SALE' As Type ," & strSaleFields & " + Sale.Invno As Sno," & _
                        "Sale.Invdate As Sdate, Party.Pname As Party," & _
                        "Sale.Gross As Dramount,'0' As CrAmount,Sale.remarks As remarks,Len(Sale.Invno) As Tpno From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & Fdate & "# And #" & tdate & "#"
                        Case "TRANSFEROUT"
                            FinalQuerySale = "Select 'B' As Type1,'TRANSFEROUT' As Type ," & strStockTrfOut & " + Transferout.Invno As Sno," & _
                       "Transferout.Invdate As Sdate, Party.Pname As Party," & _
                       "Transferout.Gross As Dramount,'0' As CrAmount,Transferout.remarks As remarks,Len(Transferout.Invno) As Tpno From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & Fdate & "# And #" & tdate & "#"
                        Case "PURCHASE"
                            ' Purchase and transfer-in totals go to the credit column, the mirror
                            ' of sale and transfer-out.
                            FinalQuerySale = "Select 'C' As Type1,'PURCHASE' As Type," & strPurchaseField & " + Purchase.Sno AS Sno," & _
                     "Purchase.Sdate As Sdate, Party.Pname As Party," & _
                     "'0' As Dramount,Purchase.Gross As Cramount,Purchase.remarks As remarks,Len(Purchase.Sno) As Tpno From PURCHASE INNER JOIN Party On Purchase.Pcode = Party.Pcode Where Purchase.Sdate Between #" & Fdate & "# And #" & tdate & "#"
                        Case "TRANSFERIN"
                            FinalQuerySale = "Select 'D' As Type1,'TRANSFERIN' As Type," & strStockTrfIn & " + Transferin.Sno AS Sno," & _
                     "Transferin.Sdate As Sdate, Party.Pname As Party," & _
                     "'0' As Dramount,Transferin.Gross As Cramount,Transferin.remarks As remarks,Len(Transferin.Sno) As Tpno From Transferin INNER JOIN Party On Transferin.Pcode = Party.Pcode Where Transferin.Sdate Between #" & Fdate & "# And #" & tdate & "#"
                        Case "CREDIT"
                            ' Credit, debit, sample, money, voucher and journal numbers get fixed
                            ' prefixes (CDT-, DBT-, SPL-, MRT-, VHR-, JRL-) instead of Parameter
                            ' words. Multi voucher numbers get none.
                            FinalQuerySale = "Select 'E' As Type1,'CREDIT' As Type,'CDT-' + Credit.Creditno As Sno," & _
                     "Credit.Creditdate As Sdate, Party.Pname As Party, '0' As Dramount,Credit.Gross As Cramount,Credit.remarks As remarks,Len(Credit.Creditno) As Tpno From Credit INNER JOIN Party On Credit.Pcode = Party.Pcode Where Credit.Creditdate Between #" & Fdate & "# And #" & tdate & "#"
                        Case "DEBIT"
                            FinalQuerySale = "Select 'F' As Type1,'DEBIT' As Type,'DBT-' + Debit.Creditno As Sno," & _
                    "Debit.Creditdate As Sdate, Party.Pname As Party,Debit.Gross As Dramount,'0' As Cramount,Debit.remarks As remarks,Len(Debit.Creditno) As Tpno From Debit INNER JOIN Party On Debit.Pcode = Party.Pcode Where Debit.Creditdate Between #" & Fdate & "# And #" & tdate & "#"
                        Case "SAMPLE"
                            ' The Invdate alias does not matter in a union: the value still fills
                            ' the Sdate position named by the first SELECT.
                            FinalQuerySale = "Select 'G' As Type1,'SAMPLE' As Type,'SPL-' + Sample.Invno As Sno," & _
                    "Sample.Invdate As Invdate, Party.Pname As Party,Sample.Gross As Dramount,'0' As Cramount,Sample.remarks As remarks,Len(Sample.Invno) As Tpno From Sample INNER JOIN Party On Sample.Pcode = Party.Pcode Where Sample.Invdate Between #" & Fdate & "# And #" & tdate & "#"

                        Case "MONEY"
                            ' Header and detail are joined, so there is one row per Moneydetail
                            ' line, dated by the detail, with the header's narration as remarks.
                            ' Brackets quote the table name Money.
                            FinalQuerySale = "Select 'H' As Type1,'MONEY' As Type,'MRT-' + Moneydetail.Mno  As Sno," & _
                 "Moneydetail.Mdate As Sdate, Party.Pname As Party,Moneydetail.Dramount As Dramount,Moneydetail.Cramount As Cramount,[Money].Narration As remarks,Len([Money].mno) As Tpno From [Money] INNER JOIN (Moneydetail INNER Join Party On Moneydetail.Pcode = Party.Pcode) On [Money].Mno = Moneydetail.Mno Where Moneydetail.mdate Between #" & Fdate & "# And #" & tdate & "#"

                        Case "VOUCHER"
                            FinalQuerySale = "Select 'I' As Type1,'VOUCHER' As Type,'VHR-' + Voucherdetail.Mno  As Sno," & _
               "Voucherdetail.Mdate As Sdate, Party.Pname As Party,Voucherdetail.Dramount As Dramount,Voucherdetail.Cramount As Cramount, Voucher.Narration As remarks,Len(Voucher.Mno) As Tpno From Voucher INNER JOIN (Voucherdetail INNER Join Party On Voucherdetail.Pcode = Party.Pcode) On Voucher.Mno = Voucherdetail.mno Where Voucherdetail.mdate Between #" & Fdate & "# And #" & tdate & "#"

                        Case "JOURNAL"
                            FinalQuerySale = "Select 'J' As Type1,'JOURNAL' As Type,'JRL-' + Journaldetail.Mno  As Sno," & _
               "Journaldetail.Mdate As Sdate, Party.Pname As Party,Journaldetail.Dramount As Dramount,Journaldetail.Cramount As Cramount ,Journal.Narration As remarks,Len(Journal.Mno) As Tpno From Journal INNER JOIN (Journaldetail INNER Join Party On Journaldetail.Pcode = Party.Pcode) On Journal.Mno = Journaldetail.Mno Where Journaldetail.mdate Between #" & Fdate & "# And #" & tdate & "#"

                        Case "MULTI VOUCHER"
                            FinalQuerySale = "Select 'K' As Type1,'MULTI VOUCHER' As Type,MJournaldetail.Mno  As Sno," & _
                  "MJournaldetail.Mdate As Sdate, Party.Pname As Party,MJournaldetail.Dramount As Dramount,MJournaldetail.Cramount As Cramount ,MJournal.Narration As remarks,Len(MJournal.Mno) As Tpno From MJournal INNER JOIN (MJournaldetail INNER Join Party On MJournaldetail.Pcode = Party.Pcode) On MJournal.Mno = MJournaldetail.Mno Where MJournaldetail.mdate Between #" & Fdate & "# And #" & tdate & "#"


                        Case "PARTY SUMMARY"
                            Dim SqlStrSaleP As String
                            Dim SqlStrToutwardP As String
                            Dim SqlStrPurchaseP As String
                            Dim SqlStrTransferInP As String
                            Dim SqlStrCreditP As String
                            Dim SqlStrDebitP As String
                            Dim SqlStrSampleP As String
                            Dim SqlStrMoneyP As String
                            Dim SqlStrVoucherP As String
                            ' Party summary totals Gross, or Dramount and Cramount, per party per
                            ' date for each source, with empty Sno and remarks. Variable names do
                            ' not follow their tables: SqlStrCreditP reads Sample, SqlStrDebitP
                            ' Moneydetail, SqlStrSampleP Voucherdetail, SqlStrMoneyP Journaldetail
                            ' and SqlStrVoucherP MJournaldetail.
                            SqlStrSaleP = "Select 'L' As Type1,'PARTY SUMMARY' As Type ," & "'' As Sno," & _
                       "Sale.Invdate As Sdate, Party.Pname As Party," & _
                       "Sum(Sale.Gross) As Dramount,'0' As CrAmount,'' As remarks,'0' As Tpno From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & Fdate & "# And #" & tdate & "# Group By Party.Pname,Sale.Invdate"
                            SqlStrToutwardP = "Select 'L' As Type1,'PARTY SUMMARY' As Type ," & "'' As Sno," & _
                  "Transferout.Invdate As Sdate, Party.Pname As Party," & _
                  "Sum(Transferout.Gross) As Dramount,'0' As CrAmount,'' As remarks,'0' As Tpno From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & Fdate & "# And #" & tdate & "# Group By Party.Pname,Transferout.Invdate"
                            SqlStrPurchaseP = "Select 'L' As Type1,'PARTY SUMMARY' As Type ," & "'' As Sno," & _
                     "Purchase.Sdate As Sdate, Party.Pname As Party," & _
                     "'0' As Dramount,Sum(Purchase.Gross) As CrAmount,'' As remarks,'0' As Tpno From Purchase INNER JOIN Party On Purchase.Pcode = Party.Pcode Where Purchase.Sdate Between #" & Fdate & "# And #" & tdate & "# Group By Party.Pname,Purchase.Sdate"
                            SqlStrTransferInP = "Select 'L' As Type1,'PARTY SUMMARY' As Type ," & "'' As Sno," & _
                     "Transferin.Sdate As Sdate, Party.Pname As Party," & _
                     "'0' As Dramount,Sum(Transferin.Gross) As CrAmount,'' As remarks,'0' As Tpno From Transferin INNER JOIN Party On Transferin.Pcode = Party.Pcode Where Transferin.Sdate Between #" & Fdate & "# And #" & tdate & "# Group By Party.Pname,Transferin.Sdate"
                            SqlStrCreditP = "Select 'L' As Type1,'PARTY SUMMARY' As Type ," & "'' As Sno," & _
                     "Sample.Invdate As Sdate, Party.Pname As Party," & _
                    "Sum(Sample.Gross) As Dramount,'0' As CrAmount,'' As remarks,'0' As Tpno From Sample INNER JOIN Party On Sample.Pcode = Party.Pcode Where Sample.Invdate Between #" & Fdate & "# And #" & tdate & "# Group By Party.Pname,Sample.Invdate"
                            SqlStrDebitP = "Select 'L' As Type1,'PARTY SUMMARY' As Type ," & "'' As Sno," & _
                    "Moneydetail.Mdate As Sdate, Party.Pname As Party," & _
                    "Sum(Moneydetail.Dramount) As Dramount,Sum(Moneydetail.Cramount) As CrAmount,'' As remarks,'0' As Tpno From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mdate Between #" & Fdate & "# And #" & tdate & "# Group By Party.Pname,Moneydetail.Mdate"
                            SqlStrSampleP = "Select 'L' As Type1,'PARTY SUMMARY' As Type ," & "'' As Sno," & _
                   "Voucherdetail.Mdate As Sdate, Party.Pname As Party," & _
                   "Sum(Voucherdetail.Dramount) As Dramount,Sum(Voucherdetail.Cramount) As CrAmount,'' As remarks,'0' As Tpno From Voucherdetail INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode Where Voucherdetail.mdate Between #" & Fdate & "# And #" & tdate & "# Group By Party.Pname,Voucherdetail.Mdate"
                            SqlStrMoneyP = "Select 'L' As Type1,'PARTY SUMMARY' As Type ," & "'' As Sno," & _
                        "Journaldetail.Mdate As Sdate, Party.Pname As Party," & _
                       "Sum(Journaldetail.Dramount) As Dramount,Sum(Journaldetail.Cramount) As CrAmount,'' As remarks,'0' As Tpno From Journaldetail INNER JOIN Party On Journaldetail.Pcode = Party.Pcode Where Journaldetail.mdate Between #" & Fdate & "# And #" & tdate & "# Group By Party.Pname,Journaldetail.Mdate"
                            SqlStrVoucherP = "Select 'L' As Type1,'PARTY SUMMARY' As Type ," & "'' As Sno," & _
                         "MJournaldetail.Mdate As Sdate, Party.Pname As Party," & _
                        "Sum(MJournaldetail.Dramount) As Dramount,Sum(MJournaldetail.Cramount) As CrAmount,'' As remarks,'0' As Tpno From MJournaldetail INNER JOIN Party On MJournaldetail.Pcode = Party.Pcode Where MJournaldetail.mdate Between #" & Fdate & "# And #" & tdate & "# Group By Party.Pname,MJournaldetail.Mdate"
                            ' UNION, not UNION ALL, drops identical rows. If a party's Sale total
                            ' and Sample total are both 500 on the same day, the two summary rows
                            ' match in every column and only one remains.
                            FinalQuerySale = SqlStrSaleP & " UNION " & SqlStrToutwardP & " UNION " & SqlStrPurchaseP & " UNION " & SqlStrTransferInP & " UNION " & SqlStrCreditP & " UNION " & SqlStrDebitP & " UNION " & SqlStrSampleP & " UNION " & SqlStrMoneyP & " UNION " & SqlStrVoucherP _
                                & ""
                    End Select

                    If LTrim(RTrim(FinalQuery)) = "" Then
                        FinalQuery = FinalQuerySale
                    Else
                        ' Each included type is appended to the running query, so three ticked
                        ' types produce the seed plus three UNION parts.
                        FinalQuery = FinalQuery & " UNION " & FinalQuerySale & ""
                    End If

                End If
            Next

            ' The selection form is closed only after the loop, because the loop reads its grid.
            SK_FrmCusparty.Close()

            ' The display stack grows by one entry; DispRecord's row at the new depth describes
            ' this run.
            DispStack = DispStack + 1
            ' Slot 0 holds a pipe-separated label; slots 1 to 13 hold the first thirteen arguments
            ' of the call below, in the same order, with the dates and vfilt stored as strings.
            ' LoginOperator is not stored.
            DispRecord(DispStack, 0) = "Daily Check LIST|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = Fdate
            DispRecord(DispStack, 6) = tdate
            DispRecord(DispStack, 7) = FinalQuery
            DispRecord(DispStack, 8) = strSaleFields
            DispRecord(DispStack, 9) = strStockTrfOut
            DispRecord(DispStack, 10) = strPurchaseField
            DispRecord(DispStack, 11) = strStockTrfIn
            DispRecord(DispStack, 12) = CSHD
            DispRecord(DispStack, 13) = CStr(vfilt)

            ' SK_DailyStatusReport receives the finished query and the prefix literals to fill the
            ' form cleared at the start.
            Call SK_DailyStatusReport(myform, constring, cdt1, cdt2, Fdate, tdate, FinalQuery, strSaleFields, strStockTrfOut, strPurchaseField, strStockTrfIn, CSHD, vfilt, LoginOperator)
            frm = Nothing

            ' retval11 is emptied first so entries from an earlier run do not remain. Key "1"
            ' carries the new stack depth and key "2" the record table back to the caller.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)


            ' The connection is closed only on this completed path.
            cn.Close()
            SK_DailyStatusReport_Main = retval11

        End If

    End Function
End Class
