' Builds one of five consistency reports, chosen by P_RTYPE, over pairs of document header and
' detail tables, and shows it in MSHFlexGrid1 on the passed-in form, whose caption and Label3 name
' the report. One ADO connection opened from constring serves every query, and mobjrecordset is
' recreated and closed for each one. Types 1, 2 and 3 bind the query result straight to the grid.
' Types 4 and 5 walk a static recordset and fold several result rows into one grid row per tax
' name or per product and batch. Every path then adds a trailing grid row, calls WriteUserlog and
' pmsCloseProcess, and closes the connection.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class EvneVex
    ''' <summary>
    ''' myform is typed As Object, so every member used on it (Show, Hide, Label3, MSHFlexGrid1,
    ''' Text) is resolved at run time. That needs Option Strict Off, and a form lacking any of these
    ''' members only fails when the call is reached. P_RTYPE values 1 to 5 each have a branch; any
    ''' other value goes straight to the shared closing steps with the grid untouched. cdt1 and cdt2
    ''' only feed the type 5 progress text. letterformat 0 shows the form and the progress call, and
    ''' any other value hides the form.
    ''' </summary>
    Sub Sk_MainWithDetailCompare(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, a failing statement is skipped and the next one runs. A query
        ' that fails to open therefore does not stop the routine: the grid gets no bound data, but
        ' the header text written afterwards still appears. No failure is reported back to the
        ' caller.
        On Error Resume Next

        ' In type 2, stacc holds the header table name and otype the literal placed in the Type
        ' column of the result; both are reassigned for each document kind.
        Dim stacc As String
        Dim otype As String

        ' s receives RecordCount in types 4 and 5 and decides whether the loop that fills the grid
        ' by hand runs at all.
        Dim s As Integer
        ' mypno and mybatchno hold the current row's Pno1 and Batchno in type 5; their
        ' concatenation, SPno, is the key that tells one product-and-batch group from the next.
        Dim mypno As Integer
        Dim mybatchno As String
        Dim SPno As String
        ' errstname holds the index of the grid row being filled in types 4 and 5. It is taken
        ' from the row count just before the grid is grown by one, so it always points at the
        ' newly added last row.
        Dim errstname As String
        ' oquery holds the final UNION statement of types 2 to 5. iquery is the key column name
        ' shared by a header table and its detail table in type 2.
        Dim oquery As String
        Dim iquery As String

        ' strsqlj names the detail table of the document kind currently being assembled in type 2.
        Dim strsqlj As String

        ' In type 2, osql counts detail rows that share the current header key, and isql counts
        ' header rows that share the current detail key. csql becomes the detail-side query. All
        ' three are overwritten for every document kind.
        Dim osql As String
        Dim isql As String
        Dim csql As String

        ' In type 2, each of these holds the finished two-part UNION for one document kind. They
        ' are joined into oquery only after all of them are built, so each must be saved before
        ' the shared scratch variables are reused.
        Dim purchase As String
        Dim transferin As String
        Dim transferout As String
        Dim credit As String
        Dim debit As String
        Dim moneyr As String
        Dim voucher As String
        Dim journal As String
        Dim pack As String
        Dim shortage As String
        Dim surplus As String
        Dim breakage As String
        Dim hold As String
        Dim Release As String
        Dim replaceIn As String
        Dim replaceOut As String
        Dim challan As String
        Dim sample As String

        ' procid receives the value returned by pmsSetProcess in type 5 when the form is shown,
        ' and is passed to pmsCloseProcess at the end. In every other case it keeps its default of
        ' 0.
        Dim procid As Integer

        ' osqln and isqln are the table-qualified key columns, such as Sale.INVNO and
        ' Saledetail.INVNO, that the type 2 subqueries compare.
        Dim osqln As String
        Dim isqln As String

        ' ocharges is scratch text reused across branches: it is the header-side query of each
        ' kind in type 2 and the correlated detail count in type 3. opst keeps the finished Sale
        ' query of type 2.
        Dim ocharges As String
        Dim opst As String

        Dim grdt As New clsPmsErrorLog

        ' mobjrecordset is replaced by a new Recordset before each query, then closed and set to
        ' Nothing once its rows are bound or copied. As a result, at most one result is open on
        ' the connection at a time.
        Dim mobjrecordset As ADODB.Recordset
        ' tcnt holds the current text of the grid cell that lists document labels. It tells the
        ' code whether to write the first label or to append one after a comma.
        Dim tcnt As String
        ' sshna is the current row's document label in type 4. sshna1 is the last label handled
        ' for the current group, used in types 4 and 5 so that a label equal to the one just
        ' handled is not added twice in a row.
        Dim sshna As String
        Dim sshna1 As String
        ' In types 4 and 5, errstring holds the current row's tax name or document label; in type
        ' 5 it briefly holds the progress message first. errstring1 holds the previous row's group
        ' key, and a change in that key starts a new grid row.
        Dim errstring As String
        Dim errstring1 As String
        Dim mobjconn As ADODB.Connection

        ' bfor holds the pack-return part of the type 5 query.
        Dim bfor As String

        ' The connection is opened once, before the form is touched. Every branch's query runs on
        ' it, and it is closed only after the With block ends.
        mobjconn = New ADODB.Connection
        mobjconn.Open(constring)

        ' These strings hold the per-kind SELECT parts of types 3, 4 and 5. Each branch assigns
        ' them afresh, so the same variable means a different document kind in different reports,
        ' and no value carries over from one report to another.
        Dim prsts As String
        Dim ssts As String
        Dim asts As String
        Dim bsts As String
        Dim csts As String
        Dim dsts As String
        Dim ests As String
        Dim fsts As String
        Dim gsts As String
        Dim hsts As String
        Dim ists As String
        Dim jsts As String
        Dim ksts As String
        Dim lsts As String
        Dim msts As String
        Dim osts As String
        Dim qsts As String
        Dim tsts As String
        Dim usts As String
        Dim vsts As String
        Dim wsts As String
        Dim xsts As String
        Dim ysts As String

        mobjrecordset = New ADODB.Recordset
        ' letterformat 0 shows the form for interactive use; any other value hides it. The grid is
        ' still filled the same way in both cases.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rebuilding the Font from the label's own name and size with FontStyle.Bold makes the
        ' heading bold without changing its face or size. Each later branch repeats this before
        ' setting its own heading.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        ' This heading belongs to type 1. The other branches overwrite Label3.Text with their own
        ' titles, and they set the caption to the same text again.
        myform.Label3.Text = "BATCH WISE PURCHASE RATE DIFFERENCE"
        myform.Text = "Special Other Data Difference"

        With myform
            ' Type 1 lists purchase detail lines whose purchaserate differs from the purchaserate
            ' held in Stock for the same pno1 and batchno, ordered by purchase invoice date.
            If P_RTYPE = 1 Then
                ' Two rows with one of them fixed give the grid a header row and one empty body
                ' row. That lets the headers be written even when the query returns nothing.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(5)
                .MSHFlexGrid1.FixedRows = 1
                mobjrecordset = Nothing


                mobjrecordset = New ADODB.Recordset
                ' The WHERE test compares a Stock column. A purchase line with no Stock row for
                ' its pno1 and batchno gives a Null comparison and is dropped, so the Stock LEFT
                ' JOIN behaves like an inner join here. Lines without a Product row still appear,
                ' with a blank name. For example, rates 12.5 and 12.50 compare equal and are left
                ' out, while 12.5 against 13 is listed as 12.50 and 13.00 through the two-decimal
                ' Format pattern.
                mobjrecordset.Open("SELECT purchase.INVNO, Format(purchase.invdate,'dd/MM/yy'), product.pname, purchasedetail.batchno, Format(purchasedetail.purchaserate,'########0.00'), Format(stock.purchaserate,'########0.00') FROM ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) LEFT JOIN stock ON (purchasedetail.pno1 =stock.pno1) AND (purchasedetail.batchno = stock.batchno) WHERE purchasedetail.purchaserate <> stock.purchaserate Order By purchase.invdate", mobjconn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
                ' The recordset is bound only when it has at least one row. An empty result leaves
                ' the grid at its preset two rows, and the column titles below are still written.
                If (Not (mobjrecordset.EOF) = True) Then .MSHFlexGrid1.Recordset = mobjrecordset
                If Not IsNothing(mobjrecordset) Then
                    ' Close is called only when State is adStateOpen, so a recordset whose Open
                    ' failed is not closed a second time.
                    If (mobjrecordset.State = ObjectStateEnum.adStateOpen) Then mobjrecordset.Close()
                    mobjrecordset = Nothing
                End If

                ' Titles are written after the binding step so that they sit in row 0 of whatever
                ' the binding produced. Columns 0 to 5 follow the six selected fields in order:
                ' INVNO, date, pname, batchno, then the detail rate and the Stock rate.
                .MSHFlexGrid1.set_TextMatrix(0, 0, "INV NO")
                ' Column widths are in twips, the flex grid's unit, so 1200 is about 0.83 inch.
                .MSHFlexGrid1.set_ColWidth(0, 1200)
                ' Alignment 1 is left-centre in the flex grid's alignment settings. It is set both
                ' for the body cells and for the fixed header cell of the column.
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 1, "INV DATE")
                .MSHFlexGrid1.set_ColWidth(1, 1100)
                .MSHFlexGrid1.set_ColAlignment(1, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 2, "PRODUCT NAME")
                .MSHFlexGrid1.set_ColWidth(2, 3000)
                .MSHFlexGrid1.set_ColAlignment(2, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 3, "BATCH NO")
                .MSHFlexGrid1.set_ColWidth(3, 1500)
                .MSHFlexGrid1.set_ColAlignment(3, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 4, "PUR RATE(P)")
                .MSHFlexGrid1.set_ColWidth(4, 1500)
                ' Alignment 7 is right-centre, so the two formatted rate columns line up on their
                ' decimal places.
                .MSHFlexGrid1.set_ColAlignment(4, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

                .MSHFlexGrid1.set_TextMatrix(0, 5, "PUR RATE(S)")
                .MSHFlexGrid1.set_ColWidth(5, 1500)
                .MSHFlexGrid1.set_ColAlignment(5, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            ElseIf P_RTYPE = 2 Then
                ' Type 2 checks 19 document kinds for header rows that have no detail rows and
                ' detail rows that have no header. A value under MAIN is a header key with no
                ' detail, and a value under DETAIL is a detail key with no header.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(3)
                .MSHFlexGrid1.FixedRows = 1

                ' Each document kind repeats the same five assignments: otype is the label, stacc
                ' the header table, strsqlj the detail table and iquery the shared key. Sale and
                ' most kinds link by INVNO; Purchase, Transferin and Challan link by Sno; Credit,
                ' Debit and Replacein link by Creditno; Money, Voucher and Journal link by Mno.
                otype = "SALE"
                stacc = "Sale"
                strsqlj = "Saledetail"
                iquery = "INVNO"

                ' For Sale these become Sale.INVNO and Saledetail.INVNO, the two sides compared in
                ' the subqueries below.
                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                ' osql is a correlated subquery: for each Sale row it counts the Saledetail rows
                ' whose INVNO equals that row's INVNO. isql is its mirror and counts Sale rows for
                ' each Saledetail row.
                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ' ocharges selects the header side: the label, the header key as MNo and an empty
                ' DNo, so both halves of the UNION have the same three columns.
                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ' The IIf turns a Null subquery result into 0 before the comparison, so the test
                ' reads as "no matching detail rows". For example, Sale INVNO 105 with no
                ' Saledetail rows yields the row SALE, 105, empty.
                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                ' csql selects the detail side, with an empty MNo and the detail key as DNo. It
                ' keeps detail rows whose header count is 0, so a Saledetail line with INVNO 200
                ' and no Sale row yields SALE, empty, 200.
                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                ' UNION, unlike UNION ALL, removes duplicate rows. An orphan detail INVNO with
                ' several lines therefore appears only once.
                opst = ocharges & " UNION " & csql & ""

                ' The same pattern is now rebuilt for Transferout. osql, isql, ocharges and csql
                ' are overwritten, which is why the Sale result was saved in opst first.
                otype = "TRANSFEROUT"
                stacc = "Transferout"
                strsqlj = "Transferoutdetail"
                iquery = "INVNO"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                transferout = ocharges & " UNION " & csql & ""

                ' Purchase links by Sno rather than INVNO. The query shape and output columns are
                ' otherwise identical.
                otype = "PURCHASE"
                stacc = "Purchase"
                strsqlj = "Purchasedetail"
                iquery = "Sno"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                purchase = ocharges & " UNION " & csql & ""

                otype = "TRANSFERIN"
                stacc = "Transferin"
                strsqlj = "Transferindetail"
                iquery = "Sno"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                transferin = ocharges & " UNION " & csql & ""

                ' Credit links header and detail on Creditno, and Debit below uses the same column
                ' name for its own pair of tables.
                otype = "CREDIT"
                stacc = "Credit"
                strsqlj = "Creditdetail"
                iquery = "Creditno"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"
                credit = ocharges & " UNION " & csql & ""

                otype = "DEBIT"
                stacc = "Debit"
                strsqlj = "Debitdetail"
                iquery = "Creditno"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                debit = ocharges & " UNION " & csql & ""

                ' Money is written in brackets both as the table and inside the qualified column,
                ' [Money].Mno, so the SQL parser takes it as a table name.
                otype = "MONEY"
                stacc = "[Money]"
                strsqlj = "Moneydetail"
                iquery = "Mno"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                moneyr = ocharges & " UNION " & csql & ""

                ' Voucher and Journal follow the Money pattern and link by Mno.
                otype = "VOUCHER"
                stacc = "Voucher"
                strsqlj = "Voucherdetail"
                iquery = "Mno"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                voucher = ocharges & " UNION " & csql & ""

                otype = "JOURNAL"
                stacc = "Journal"
                strsqlj = "Journaldetail"
                iquery = "Mno"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                journal = ocharges & " UNION " & csql & ""

                ' Sample links by INVNO, like Sale and Transferout.
                otype = "SAMPLE"
                stacc = "Sample"
                strsqlj = "Sampledetail"
                iquery = "INVNO"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                sample = ocharges & " UNION " & csql & ""

                ' Pack, Shortage, Surplus, Breakage, Hold, Release and Replaceout below all link
                ' by INVNO and differ only in table names and label.
                otype = "PACK"
                stacc = "Pack"
                strsqlj = "Packdetail"
                iquery = "INVNO"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""


                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                pack = ocharges & " UNION " & csql & ""

                otype = "SHORTAGE"
                stacc = "Shortage"
                strsqlj = "Shortagedetail"
                iquery = "INVNO"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                shortage = ocharges & " UNION " & csql & ""

                otype = "SURPLUS"
                stacc = "Surplus"
                strsqlj = "Surplusdetail"
                iquery = "INVNO"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                surplus = ocharges & " UNION " & csql & ""

                otype = "BREAKAGE"
                stacc = "Breakage"
                strsqlj = "Breakagedetail"
                iquery = "INVNO"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                breakage = ocharges & " UNION " & csql & ""

                otype = "HOLD"
                stacc = "Hold"
                strsqlj = "Holddetail"
                iquery = "INVNO"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                hold = ocharges & " UNION " & csql & ""

                otype = "RELEASE"
                stacc = "Release"
                strsqlj = "Releasedetail"
                iquery = "INVNO"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                Release = ocharges & " UNION " & csql & ""

                ' The label REPLACE OUT is only a literal placed in the Type column; the tables it
                ' checks are Replaceout and Replaceoutdetail.
                otype = "REPLACE OUT"
                stacc = "Replaceout"
                strsqlj = "Replaceoutdetail"
                iquery = "INVNO"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                replaceOut = ocharges & " UNION " & csql & ""

                ' Challan links by Sno, like Purchase and Transferin.
                otype = "CHALLAN"
                stacc = "Challan"
                strsqlj = "Challandetail"
                iquery = "Sno"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                challan = ocharges & " UNION " & csql & ""

                ' Replacein links by Creditno, like Credit and Debit.
                otype = "REPLACE IN"
                stacc = "Replacein"
                strsqlj = "Replaceindetail"
                iquery = "Creditno"

                osqln = stacc & "." & iquery
                isqln = strsqlj & "." & iquery

                osql = "Select Count(" & isqln & ") From " & strsqlj & _
                " Where " & isqln & " = " & osqln & ""

                isql = "Select Count(" & osqln & ") From " & stacc & _
                " Where " & osqln & " = " & isqln & ""

                ocharges = "Select '" & otype & "' As Type,"
                ocharges = ocharges & osqln & " As MNo ,"
                ocharges = ocharges & "'' As DNo From " & stacc

                ocharges = ocharges & " Where (iif((" & osql & ")Is Not Null,(" & osql & "),0)) = (0)"

                csql = "Select '" & otype & "' As Type,"
                csql = csql & "'' As MNo ,"
                csql = csql & isqln & " As DNo From " & strsqlj

                csql = csql & " Where (iif((" & isql & ")Is Not Null,(" & isql & "),0)) = (0)"

                replaceIn = ocharges & " UNION " & csql & ""

                ' The 19 kind queries are joined with UNION. Each part carries its own distinct
                ' Type label, so rows from different kinds never collapse into one. There is no
                ' ORDER BY, so the row order is whatever the database returns.
                oquery = opst & " UNION " & transferout & " UNION " & purchase & " UNION " & transferin & " UNION " & credit & " UNION " & debit & " UNION " & moneyr & " UNION " & voucher & " UNION " & journal & " UNION " & sample & " UNION " & pack & " UNION " & shortage & " UNION " & surplus & " UNION " & breakage & " UNION " & hold & " UNION " & Release & " UNION " & replaceOut & " UNION " & challan & " UNION " & replaceIn & ""

                mobjrecordset = Nothing
                mobjrecordset = New ADODB.Recordset
                ' A dynamic cursor is enough here because the result is only bound to the grid and
                ' never counted.
                mobjrecordset.Open(oquery, mobjconn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
                ' As in type 1, the result is bound only when it is not empty, and the titles
                ' below are written either way.
                If (Not (mobjrecordset.EOF) = True) Then .MSHFlexGrid1.Recordset = mobjrecordset
                If Not IsNothing(mobjrecordset) Then
                    If (mobjrecordset.State = ObjectStateEnum.adStateOpen) Then mobjrecordset.Close()
                    mobjrecordset = Nothing
                End If


                ' The three titles follow the selected aliases Type, MNo and DNo.
                .MSHFlexGrid1.set_TextMatrix(0, 0, "TYPE")
                .MSHFlexGrid1.set_ColWidth(0, 2000)
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 1, "MAIN")
                .MSHFlexGrid1.set_ColWidth(1, 2000)
                .MSHFlexGrid1.set_ColAlignment(1, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 2, "DETAIL")
                .MSHFlexGrid1.set_ColWidth(2, 2000)
                .MSHFlexGrid1.set_ColAlignment(2, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

                ' Only the heading changes for this report; the caption gets the same text as
                ' before.
                .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
                .Label3.Text = "MISSED NO IN MAIN OR DETAIL"
                .Text = "Special Other Data Difference"

            ElseIf P_RTYPE = 3 Then

                ' Type 3 compares the item count stored on each header (noitem, or noofitem for
                ' Credit, Debit, Money, Voucher, Journal and Replacein) with the number of detail
                ' rows actually present. Every header where the two differ is listed.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(4)
                .MSHFlexGrid1.FixedRows = 1

                ' ocharges is reused as the correlated count of detail rows for the current
                ' header. It appears twice: once as the Dn column and once in the WHERE test.
                ocharges = "Select Count(Saledetail.Invno) From Saledetail Where Saledetail.Invno = Sale.Invno"
                ' Each key gets a short prefix, so rows from different tables can share one
                ' column; for example, invoice 12 becomes SALE-12.
                prsts = "Select 'SALE-' + Sale.Invno As Invno"
                prsts = prsts & ",Sale.Invdate As Invdate"
                prsts = prsts & ",Sale.noitem As Mn"
                prsts = prsts & ",(" & ocharges & ") As Dn"
                ' Type is a text code used only for sorting. As strings, '1' to '9' sort first,
                ' then '91' to '99', then '991', so ordering by Type keeps the kinds in the order
                ' they are built here.
                prsts = prsts & ",'1' As Type"
                ' For example, Sale 12 with noitem 3 and two Saledetail rows gives SALE-12, its
                ' date, 3 and 2. With noitem 2 the same invoice is not listed. A Null noitem never
                ' satisfies the inequality, so such headers are not listed either.
                prsts = prsts & " From Sale Where Sale.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Transferoutdetail.Invno) From Transferoutdetail Where Transferoutdetail.Invno = Transferout.Invno"
                ssts = "Select 'TOUT-' + Transferout.Invno As Invno"
                ssts = ssts & ",Transferout.Invdate As Invdate"
                ssts = ssts & ",Transferout.noitem As Mn"
                ssts = ssts & ",(" & ocharges & ") As Dn"
                ssts = ssts & ",'2' As Type"
                ssts = ssts & " From Transferout Where Transferout.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Purchasedetail.Sno) From Purchasedetail Where Purchasedetail.Sno = Purchase.Sno"
                ' Purchase, Transferin and Challan take Sdate as the date and Sno as the key.
                ' Every date column is aliased Invdate so the final ORDER BY can name a single
                ' column for all parts.
                asts = "Select 'PUR-' + Purchase.Sno As Invno"
                asts = asts & ",Purchase.Sdate As Invdate"
                asts = asts & ",Purchase.noitem As Mn"
                asts = asts & ",(" & ocharges & ") As Dn"
                asts = asts & ",'3' As Type"
                asts = asts & " From Purchase Where Purchase.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Transferindetail.Sno) From Transferindetail Where Transferindetail.Sno = Transferin.Sno"
                bsts = "Select 'TIN-' + Transferin.Sno As Invno"
                bsts = bsts & ",Transferin.Sdate As Invdate"
                bsts = bsts & ",Transferin.noitem As Mn"
                bsts = bsts & ",(" & ocharges & ") As Dn"
                bsts = bsts & ",'4' As Type"
                bsts = bsts & " From Transferin Where Transferin.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ' Credit and Debit count lines by Creditno, read the expected count from noofitem
                ' and use Creditdate as the date.
                ocharges = "Select Count(Creditdetail.Creditno) From Creditdetail Where Creditdetail.Creditno = Credit.Creditno"
                csts = "Select 'CDT-' + Credit.Creditno As Invno"
                csts = csts & ",Credit.Creditdate As Invdate"
                csts = csts & ",Credit.noofitem As Mn"
                csts = csts & ",(" & ocharges & ") As Dn"
                csts = csts & ",'5' As Type"
                csts = csts & " From Credit Where Credit.noofitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Debitdetail.Creditno) From Debitdetail Where Debitdetail.Creditno = Debit.Creditno"
                dsts = "Select 'DBT-' + Debit.Creditno As Invno"
                dsts = dsts & ",Debit.Creditdate As Invdate"
                dsts = dsts & ",Debit.noofitem As Mn"
                dsts = dsts & ",(" & ocharges & ") As Dn"
                dsts = dsts & ",'6' As Type"
                dsts = dsts & " From Debit Where Debit.noofitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ' Money, Voucher and Journal count lines by Mno and read the Mdate column.
                ocharges = "Select Count(Moneydetail.Mno) From Moneydetail Where Moneydetail.Mno = [Money].Mno"
                ests = "Select 'MRN-' + [Money].Mno As Invno"
                ests = ests & ",[Money].Mdate As Invdate"
                ests = ests & ",[Money].noofitem As Mn"
                ests = ests & ",(" & ocharges & ") As Dn"
                ests = ests & ",'7' As Type"
                ests = ests & " From [Money] Where [Money].noofitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Voucherdetail.Mno) From Voucherdetail Where Voucherdetail.Mno = [Voucher].Mno"
                fsts = "Select 'VCH-' + [Voucher].Mno As Invno"
                fsts = fsts & ",Voucher.Mdate As Invdate"
                fsts = fsts & ",[Voucher].noofitem As Mn"
                fsts = fsts & ",(" & ocharges & ") As Dn"
                fsts = fsts & ",'8' As Type"
                fsts = fsts & " From [Voucher] Where [Voucher].noofitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Journaldetail.Mno) From Journaldetail Where Journaldetail.Mno = [Journal].Mno"
                gsts = "Select 'JRN-' + [Journal].Mno As Invno"
                gsts = gsts & ",Journal.Mdate As Invdate"
                gsts = gsts & ",[Journal].noofitem As Mn"
                gsts = gsts & ",(" & ocharges & ") As Dn"
                gsts = gsts & ",'9' As Type"
                gsts = gsts & " From [Journal] Where [Journal].noofitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Packdetail.Invno) From Packdetail Where Packdetail.Invno = Pack.Invno"
                ' Pack and the kinds after it carry codes 91 to 99 and 991 so they sort after the
                ' single-digit codes.
                hsts = "Select 'PACK-' + Pack.Invno As Invno"
                hsts = hsts & ",Pack.Invdate As Invdate"
                hsts = hsts & ",Pack.noitem As Mn"
                hsts = hsts & ",(" & ocharges & ") As Dn"
                hsts = hsts & ",'91' As Type"
                hsts = hsts & " From Pack Where Pack.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Challandetail.Sno) From Challandetail Where Challandetail.Sno = Challan.Sno"
                ists = "Select 'CHLN-' + Challan.Sno As Invno"
                ists = ists & ",Challan.Sdate As Invdate"
                ists = ists & ",Challan.noitem As Mn"
                ists = ists & ",(" & ocharges & ") As Dn"
                ists = ists & ",'92' As Type"
                ists = ists & " From Challan Where Challan.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Replaceindetail.Creditno) From Replaceindetail Where Replaceindetail.Creditno = Replacein.Creditno"
                jsts = "Select 'RIN-' + Replacein.Creditno As Invno"
                jsts = jsts & ",Replacein.Creditdate As Invdate"
                jsts = jsts & ",Replacein.noofitem As Mn"
                jsts = jsts & ",(" & ocharges & ") As Dn"
                jsts = jsts & ",'93' As Type"
                jsts = jsts & " From Replacein Where Replacein.noofitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Replaceoutdetail.Invno) From Replaceoutdetail Where Replaceoutdetail.Invno = Replaceout.Invno"
                ksts = "Select 'ROUT-' + Replaceout.Invno As Invno"
                ksts = ksts & ",Replaceout.Invdate As Invdate"
                ksts = ksts & ",Replaceout.noitem As Mn"
                ksts = ksts & ",(" & ocharges & ") As Dn"
                ksts = ksts & ",'94' As Type"
                ksts = ksts & " From Replaceout Where Replaceout.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Shortagedetail.Invno) From Shortagedetail Where Shortagedetail.Invno = Shortage.Invno"
                lsts = "Select 'SHTG-' + Shortage.Invno As Invno"
                lsts = lsts & ",Shortage.Invdate As Invdate"
                lsts = lsts & ",Shortage.noitem As Mn"
                lsts = lsts & ",(" & ocharges & ") As Dn"
                lsts = lsts & ",'95' As Type"
                lsts = lsts & " From Shortage Where Shortage.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Surplusdetail.Invno) From Surplusdetail Where Surplusdetail.Invno = Surplus.Invno"
                msts = "Select 'SUR-' + Surplus.Invno As Invno"
                msts = msts & ",Surplus.Invdate As Invdate"
                msts = msts & ",Surplus.noitem As Mn"
                msts = msts & ",(" & ocharges & ") As Dn"
                msts = msts & ",'96' As Type"
                msts = msts & " From Surplus Where Surplus.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Breakagedetail.Invno) From Breakagedetail Where Breakagedetail.Invno = Breakage.Invno"
                osts = "Select 'BRK-' + Breakage.Invno As Invno"
                osts = osts & ",Breakage.Invdate As Invdate"
                osts = osts & ",Breakage.noitem As Mn"
                osts = osts & ",(" & ocharges & ") As Dn"
                osts = osts & ",'97' As Type"
                osts = osts & " From Breakage Where Breakage.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Holddetail.Invno) From Holddetail Where Holddetail.Invno = Hold.Invno"
                qsts = "Select 'HOLD-' + Hold.Invno As Invno"
                qsts = qsts & ",Hold.Invdate As Invdate"
                qsts = qsts & ",Hold.noitem As Mn"
                qsts = qsts & ",(" & ocharges & ") As Dn"
                qsts = qsts & ",'98' As Type"
                qsts = qsts & " From Hold Where Hold.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Releasedetail.Invno) From Releasedetail Where Releasedetail.Invno = Release.Invno"
                tsts = "Select 'RLS-' + Release.Invno As Invno"
                tsts = tsts & ",Release.Invdate As Invdate"
                tsts = tsts & ",Release.noitem As Mn"
                tsts = tsts & ",(" & ocharges & ") As Dn"
                tsts = tsts & ",'99' As Type"
                tsts = tsts & " From Release Where Release.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"

                ocharges = "Select Count(Sampledetail.Invno) From Sampledetail Where Sampledetail.Invno = Sample.Invno"
                usts = "Select 'SMP-' + Sample.Invno As Invno"
                usts = usts & ",Sample.Invdate As Invdate"
                usts = usts & ",Sample.noitem As Mn"
                usts = usts & ",(" & ocharges & ") As Dn"
                usts = usts & ",'991' As Type"
                usts = usts & " From Sample Where Sample.noitem <> (iif((" & ocharges & ") Is Not Null,(" & ocharges & "),0))"


                ' The single ORDER BY applies to the whole union: rows are grouped by kind code,
                ' then by date, then by the prefixed key. That key is text, so within one date
                ' SALE-100 sorts before SALE-9.
                oquery = prsts & " UNION " & ssts & " UNION " & asts & " UNION " & bsts & " UNION " & csts & " UNION " & dsts & " UNION " & ests & " UNION " & fsts & " UNION " & gsts & " UNION " & hsts & " UNION " & ists & " UNION " & jsts & " UNION " & ksts & " UNION " & lsts & " UNION " & msts & " UNION " & osts & " UNION " & qsts & " UNION " & tsts & " UNION " & usts & " Order By Type,Invdate,Invno"

                mobjrecordset = Nothing
                mobjrecordset = New ADODB.Recordset
                ' The result is bound directly, as in types 1 and 2, and only when it has rows.
                mobjrecordset.Open(oquery, mobjconn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
                If (Not (mobjrecordset.EOF) = True) Then .MSHFlexGrid1.Recordset = mobjrecordset
                If Not IsNothing(mobjrecordset) Then
                    If (mobjrecordset.State = ObjectStateEnum.adStateOpen) Then mobjrecordset.Close()
                    mobjrecordset = Nothing
                End If

                ' The four titles cover Invno, Invdate, Mn and Dn, the first four selected fields.
                .MSHFlexGrid1.set_TextMatrix(0, 0, "ENTRY NO")
                .MSHFlexGrid1.set_ColWidth(0, 2000)
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
                .MSHFlexGrid1.set_ColWidth(1, 1100)
                .MSHFlexGrid1.set_ColAlignment(1, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 2, "MAIN(NO-ITEM)")
                .MSHFlexGrid1.set_ColWidth(2, 2000)
                .MSHFlexGrid1.set_ColAlignment(2, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 3, "DETAIL(NO-ITEM)")
                .MSHFlexGrid1.set_ColWidth(3, 2000)
                .MSHFlexGrid1.set_ColAlignment(3, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

                ' Type is the fifth selected field and serves only as a sort key. Resetting the
                ' grid to four columns after binding limits the display to the four titled
                ' columns.
                .MSHFlexGrid1.set_Cols(4)
                .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
                .Label3.Text = "INVNO WISE DIFFERENCE OF NO-ITEM (MAIN-DETAIL)"
                .Text = "Special Other Data Difference"

            ElseIf P_RTYPE = 5 Then

                ' Type 5 lists product-and-batch pairs that appear in opening stock or in any of
                ' 21 transaction or return detail tables but have no Stock row with the same pno1
                ' and batchno. For each pair it names every document that uses it.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(4)
                .MSHFlexGrid1.FixedRows = 1

                ' Opening entries carry the fixed label OPENING. The IIf-guarded count of matching
                ' Stock rows being 0 is the "missing from Stock" test that every part repeats.
                ' GROUP BY collapses repeated opening lines into one row per pair.
                ysts = "SELECT 'OPENING'  As Type,Product.Pname As Product,Prodstockopening.pno1 As Pno1,Prodstockopening.Batchno As Batchno" & _
                       " FROM prodstockopening INNER JOIN Product On Prodstockopening.Pno1 = Product.Pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock" & _
                       " Where Stock.Pno1 =Prodstockopening.Pno1 And Stock.batchno = Prodstockopening.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock" & _
                       " Where Stock.Pno1 =Prodstockopening.Pno1 And Stock.batchno = Prodstockopening.Batchno),0) = (0)" & _
                       " Group By Prodstockopening.pno1,Prodstockopening.Batchno,Product.Pname"

                ' Each transaction part also groups by its document key, so a document gives one
                ' row per missing pair even if it has several lines for it. Purchase, Transferin
                ' and Challan join Product with LEFT JOIN, which keeps lines whose product is
                ' missing, with a Null name.
                prsts = "SELECT 'PUR-' + Purchase.Sno As Type,Product.Pname As Product,purchasedetail.pno1 As Pno1, purchasedetail.batchno As Batchno" & _
                        " FROM (purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) Left Join Product On Purchasedetail.Pno1 = Product.Pno1" & _
                        " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Purchasedetail.Pno1 And Stock.batchno" & _
                        " = Purchasedetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Purchasedetail.Pno1 And Stock.batchno = Purchasedetail.Batchno),0) = (0)" & _
                        " GROUP BY purchasedetail.pno1,purchasedetail.batchno,Product.Pname,Purchase.Sno"


                ssts = "SELECT 'TIN-' + Transferin.Sno As Type,Product.Pname As Product,Transferindetail.pno1 As Pno1, Transferindetail.batchno As Batchno" & _
                       " FROM (Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) Left Join Product On Transferindetail.Pno1 = Product.Pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Transferindetail.Pno1 And Stock.batchno" & _
                       " =Transferindetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Transferindetail.Pno1 And Stock.batchno =Transferindetail.Batchno),0) = (0)" & _
                       " GROUP BY Transferindetail.pno1,Transferindetail.batchno,Product.Pname,Transferin.Sno"

                csts = "SELECT 'CHLN-' + Challan.Sno As Type,Product.Pname As Product,challandetail.pno1 As Pno1, challandetail.batchno As Batchno" & _
                       " FROM (challan INNER JOIN challandetail ON challan.sno = challandetail.sno) Left Join Product On Challandetail.Pno1 = Product.Pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Challandetail.Pno1 And Stock.batchno" & _
                       " = Challandetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Challandetail.Pno1 And Stock.batchno = Challandetail.Batchno),0) = (0)" & _
                       " GROUP BY challandetail.pno1, challandetail.batchno,Product.Pname,Challan.Sno"

                ' Sale and the parts after it join Product with INNER JOIN, so their lines are
                ' dropped when pno1 has no Product row.
                dsts = "SELECT 'SALE-' + Sale.Invno As Type,Product.Pname As Product,saledetail.pno1 As Pno1, saledetail.batchno As Batchno" & _
                       " FROM (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Saledetail.Pno1 And Stock.batchno" & _
                       " = Saledetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Saledetail.Pno1 And Stock.batchno = Saledetail.Batchno),0) = (0)" & _
                       " GROUP BY saledetail.pno1,saledetail.batchno,Product.Pname,Sale.Invno"

                ests = "SELECT 'TOUT-' + Transferout.Invno As Type,Product.Pname As Product,Transferoutdetail.pno1 As Pno1," & _
                       "Transferoutdetail.batchno As Batchno FROM (Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) " & _
                       "INNER JOIN product ON Transferoutdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 =Transferoutdetail.Pno1 And Stock.batchno" & _
                       " = Transferoutdetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                       " =Transferoutdetail.Pno1 And Stock.batchno = Transferoutdetail.Batchno),0) = (0)" & _
                       " GROUP BY Transferoutdetail.pno1,Transferoutdetail.batchno,Product.Pname,Transferout.Invno"

                hsts = "SELECT 'PACK-' + PAck.Invno As Type,Product.Pname As Product,Packdetail.pno1 As Pno1, Packdetail.batchno As Batchno" & _
                       " FROM (Pack INNER JOIN Packdetail ON Pack.invno = Packdetail.invno) INNER JOIN product ON Packdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Packdetail.Pno1 And Stock.batchno" & _
                       " = Packdetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Packdetail.Pno1 And Stock.batchno = Packdetail.Batchno),0) = (0)" & _
                       " GROUP BY Packdetail.pno1, Packdetail.batchno,Product.Pname,Pack.Invno"

                ksts = "SELECT 'SAMP-' + Sample.Invno As Type,Product.Pname As Product,Sampledetail.pno1 As Pno1, Sampledetail.batchno As Batchno" & _
                       " FROM (Sample INNER JOIN Sampledetail ON Sample.invno = Sampledetail.invno) INNER JOIN product ON Sampledetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Sampledetail.Pno1 And Stock.batchno" & _
                       " = Sampledetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Sampledetail.Pno1" & _
                       " And Stock.batchno = Sampledetail.Batchno),0) = (0)" & _
                       " GROUP BY Sampledetail.pno1, Sampledetail.batchno,Product.Pname,Sample.Invno"

                lsts = "SELECT 'CDT-' + Credit.Creditno As Type,Product.Pname As Product,creditdetail.pno1 As Pno1, creditdetail.batchno As Batchno" & _
                       " FROM (credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN product ON creditdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Creditdetail.Pno1 And Stock.batchno" & _
                       " = Creditdetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                       " = Creditdetail.Pno1 And Stock.batchno = Creditdetail.Batchno),0) = (0)" & _
                       " GROUP BY creditdetail.pno1, creditdetail.batchno,Product.Pname,Credit.Creditno"

                msts = "SELECT 'DBT-' + Debit.Creditno As Type,Product.Pname As Product,Debitdetail.pno1 As Pno1, Debitdetail.batchno As Batchno" & _
                       " FROM (Debit INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.creditno) INNER JOIN product ON Debitdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Debitdetail.Pno1 And Stock.batchno" & _
                       " = Debitdetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Debitdetail.Pno1 And Stock.batchno = Debitdetail.Batchno),0) = (0)" & _
                       " GROUP BY Debitdetail.pno1,Debitdetail.batchno,Product.Pname,Debit.Creditno"

                ' From Replacein on, the key goes through Str and is then trimmed. Str puts a
                ' leading space before a positive number, which the trims remove, so Replacein 7
                ' gives RPLIN7. RPLIN, RPLOUT, HOLD and RLS have no hyphen after the prefix,
                ' unlike the other labels.
                tsts = "SELECT 'RPLIN' + Ltrim(Rtrim(Str(replacein.Creditno))) As Type,Product.Pname As Product,replaceindetail.pno1 As Pno1,replaceindetail.batchno As Batchno FROM (replacein" & _
                       " INNER JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) INNER JOIN product ON replaceindetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 =" & _
                       " Replaceindetail.Pno1 And Stock.batchno = Replaceindetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = " & _
                       "Replaceindetail.Pno1 And Stock.batchno = Replaceindetail.Batchno),0) = (0)" & _
                       " GROUP BY replaceindetail.pno1, replaceindetail.batchno,Product.Pname,Replacein.Creditno"


                usts = "SELECT 'RPLOUT' + Ltrim(Rtrim(Str(replaceOut.Invno))) As Type,Product.Pname As Product,replaceoutdetail.pno1 As Pno1, replaceoutdetail.batchno As Batchno FROM (replaceout" & _
                       " INNER JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 =" & _
                       " Replaceoutdetail.Pno1 And Stock.batchno = Replaceoutdetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 =" & _
                       " Replaceoutdetail.Pno1 And Stock.batchno = Replaceoutdetail.Batchno),0) = (0)" & _
                       " GROUP BY replaceoutdetail.pno1, replaceoutdetail.batchno,Product.Pname,Replaceout.Invno"

                vsts = "SELECT 'SHRT-' + Ltrim(Rtrim(Str(Shortage.Invno)))  As Type,Product.Pname As Product,Shortagedetail.pno1 As Pno1, Shortagedetail.batchno As Batchno FROM (Shortage" & _
                       " INNER JOIN Shortagedetail ON Shortage.invno = Shortagedetail.invno) INNER JOIN product ON Shortagedetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Shortagedetail.Pno1 And Stock.batchno" & _
                       " =Shortagedetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Shortagedetail.Pno1 And Stock.batchno =Shortagedetail.Batchno),0) = (0)" & _
                       " GROUP BY Shortagedetail.pno1, Shortagedetail.batchno,Product.Pname,Shortage.Invno"

                wsts = "SELECT 'SUR-' + Ltrim(Rtrim(Str(Surplus.Invno))) As Type,Product.Pname As Product,Surplusdetail.pno1 As Pno1, Surplusdetail.batchno As Batchno" & _
                       " FROM (Surplus INNER JOIN Surplusdetail ON Surplus.invno = Surplusdetail.invno) INNER JOIN product ON Surplusdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Surplusdetail.Pno1 And Stock.batchno" & _
                       " =Surplusdetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Surplusdetail.Pno1 And Stock.batchno =Surplusdetail.Batchno),0) = (0)" & _
                       " GROUP BY Surplusdetail.pno1, Surplusdetail.batchno,Product.Pname,Surplus.Invno"

                xsts = "SELECT 'BRK-' + Ltrim(Rtrim(Str(Breakage.Invno))) As Type,Product.Pname As Product,Breakagedetail.pno1 As Pno1, Breakagedetail.batchno As Batchno" & _
                       " FROM (Breakage INNER JOIN Breakagedetail ON Breakage.invno = Breakagedetail.invno) INNER JOIN product ON Breakagedetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Breakagedetail.Pno1 And Stock.batchno" & _
                       " =Breakagedetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Breakagedetail.Pno1 And Stock.batchno =Breakagedetail.Batchno),0) = (0)" & _
                       " GROUP BY Breakagedetail.pno1, Breakagedetail.batchno,Product.Pname,Breakage.Invno"

                osts = "SELECT 'HOLD' + Ltrim(Rtrim(Str(Hold.Invno))) As Type,Product.Pname As Product,Holddetail.pno1 As Pno1, Holddetail.batchno As Batchno" & _
                       " FROM (Hold INNER JOIN Holddetail ON Hold.invno = Holddetail.invno) INNER JOIN product ON Holddetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Holddetail.Pno1 And Stock.batchno" & _
                       " = Holddetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Holddetail.Pno1 And Stock.batchno = Holddetail.Batchno),0) = (0)" & _
                       " GROUP BY Holddetail.pno1,Holddetail.batchno,Product.Pname,Hold.Invno"

                fsts = "SELECT 'RLS' + Ltrim(Rtrim(Str(Release.Invno))) As Type,Product.Pname As Product,Releasedetail.pno1 As Pno1, Releasedetail.batchno As Batchno" & _
                       " FROM (Release INNER JOIN Releasedetail ON Release.invno = Releasedetail.invno) INNER JOIN product ON Releasedetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Releasedetail.Pno1 And Stock.batchno" & _
                       " = Releasedetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1 = Releasedetail.Pno1 And Stock.batchno =Releasedetail.Batchno),0) = (0)" & _
                       " GROUP BY Releasedetail.pno1, Releasedetail.batchno,Product.Pname,Release.Invno"

                ' Return tables link to their original header through a creditno column:
                ' salesreturndetail.creditno matches sale.invno. The transfer, purchase and pack
                ' return parts below follow the same scheme, and each label reuses the header key,
                ' as in SRET-9.
                qsts = "SELECT 'SRET-' + Sale.Invno As Type,Product.Pname As Product,salesreturndetail.pno1 As Pno1, salesreturndetail.batchno As Batchno" & _
                       " FROM (sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) INNER JOIN product ON salesreturndetail.pno1 =product.pno1" & _
                       " Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                       " = Salesreturndetail.Pno1 And Stock.batchno =Salesreturndetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                       " = Salesreturndetail.Pno1 And Stock.batchno =Salesreturndetail.Batchno),0) = (0)" & _
                       " GROUP BY salesreturndetail.pno1, salesreturndetail.batchno,Product.Pname,Sale.Invno"

                gsts = "SELECT 'TOUTRET-' + Transferout.Invno As Type,Product.Pname As Product,toutreturndetail.pno1 As Pno1, toutreturndetail.batchno As Batchno" & _
                       " FROM (transferout INNER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno)" & _
                       " INNER JOIN product ON toutreturndetail.pno1 = product.pno1 Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                       " = Toutreturndetail.Pno1 And Stock.batchno = Toutreturndetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock" & _
                       " Where Stock.Pno1 = Toutreturndetail.Pno1 And Stock.batchno = Toutreturndetail.Batchno),0) = (0)" & _
                       " GROUP BY toutreturndetail.pno1, toutreturndetail.batchno,Product.Pname,Transferout.Invno"

                bsts = "SELECT 'TINRET-' + Transferin.Sno As Type,Product.Pname As Product,TinReturnDetail.pno1 As Pno1, TinReturnDetail.batchno As Batchno" & _
                       " FROM (transferin INNER JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno)" & _
                       " INNER JOIN product ON TinReturnDetail.pno1= product.pno1 Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                       " = Tinreturndetail.Pno1 And Stock.batchno =Tinreturndetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                       " = Tinreturndetail.Pno1 And Stock.batchno =Tinreturndetail.Batchno),0) = (0)" & _
                       " GROUP BY TinReturnDetail.pno1, TinReturnDetail.batchno,Product.Pname,TransferIn.Sno"

                ists = "SELECT 'PURRET-' + Purchase.Sno As Type,Product.Pname As Product,PurReturnDetail.pno1 As Pno1, PurReturnDetail.batchno As Batchno" & _
                       " FROM (purchase INNER JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno)" & _
                       " INNER JOIN product ON PurReturnDetail.pno1 =product.pno1 Where iif((Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                       " = Purreturndetail.Pno1 And Stock.batchno =Purreturndetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                       " = Purreturndetail.Pno1 And Stock.batchno =Purreturndetail.Batchno),0) = (0)" & _
                       " GROUP BY PurReturnDetail.pno1, PurReturnDetail.batchno,Product.Pname,Purchase.Sno"

                bfor = "SELECT 'PACKRET-' + Pack.Invno As Type,Product.Pname As Product,PackReturnDetail.pno1 As Pno1, PackReturnDetail.batchno As Batchno" & _
                         " FROM (pack INNER JOIN PackReturnDetail ON pack.invno = PackReturnDetail.creditno)" & _
                         " INNER JOIN product ON PackReturnDetail.pno1 =product.pno1 Where iif((Select Count(Stock.Pno1) From Stock Where" & _
                         " Stock.Pno1 = Packreturndetail.Pno1 And Stock.batchno =Packreturndetail.Batchno)Is Not Null,(Select Count(Stock.Pno1) From Stock Where Stock.Pno1" & _
                         " = Packreturndetail.Pno1 And Stock.batchno =Packreturndetail.Batchno),0) = (0)" & _
                         " GROUP BY PackReturnDetail.pno1, PackReturnDetail.batchno,Product.Pname,Pack.Invno"

                ' The 22 parts are joined and sorted by Product, Batchno and Type, so all rows for
                ' one product and batch arrive together. The grouping loop below depends on that
                ' order. UNION also drops identical rows.
                oquery = ysts & " UNION  " & prsts & " UNION " & ssts & " UNION " & csts & " UNION " & dsts & " UNION " & ests & " UNION " & hsts & " UNION " & ksts & " UNION " & lsts & " UNION " & msts & " UNION " & tsts & " UNION " & usts & " UNION " & vsts & " UNION " & wsts & " UNION " & xsts & " UNION " & osts & " UNION " & fsts & " UNION " & qsts & " UNION " & gsts & " UNION " & bsts & " UNION " & ists & " UNION " & bfor & " Order By Product,Batchno,Type"

                ' Clear empties the cell text but keeps the grid's two rows, and the titles are
                ' written back right after.
                .MSHFlexGrid1.Clear()

                ' Column 0 receives the Pno1 field. Column 3 is made wide because it collects a
                ' comma-separated list of document labels.
                .MSHFlexGrid1.set_TextMatrix(0, 0, "PNO")
                .MSHFlexGrid1.set_ColWidth(0, 1000)
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 1, "PRODUCT NAME")
                .MSHFlexGrid1.set_ColWidth(1, 2500)
                .MSHFlexGrid1.set_ColAlignment(1, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 2, "BATCH NO")
                .MSHFlexGrid1.set_ColWidth(2, 2000)
                .MSHFlexGrid1.set_ColAlignment(2, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 3, "TRANSACTION WITH")
                .MSHFlexGrid1.set_ColWidth(3, 5000)
                .MSHFlexGrid1.set_ColAlignment(3, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)


                ' Here errstring is the progress text passed to pmsSetProcess, with both dates
                ' formatted as dd/MM/yy. The loop below overwrites it with document labels.
                errstring = "MISSED USED TAXPLAN DETAIL FROM " & Format(cdt1, "dd/MM/yy") & " TO " & Format(cdt2, "dd/MM/yy")
                ' The progress call is made only when the form is shown. Its return value is kept
                ' for the pmsCloseProcess call at the end.
                If letterformat = 0 Then
                    procid = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", errstring)
                End If
                mobjrecordset = Nothing

                mobjrecordset = New ADODB.Recordset
                ' A static cursor is used, unlike in types 1 to 3, so RecordCount returns the real
                ' row count. A dynamic cursor may report -1, which would skip the loop below.
                mobjrecordset.Open(oquery, mobjconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                s = mobjrecordset.RecordCount
                ' Result rows are folded into grid rows. Each new product and batch opens a grid
                ' row, and each distinct document label for that pair is appended to column 3.
                If s > 0 Then
                    Do Until mobjrecordset.EOF
                        ' Rows with an empty Batchno are skipped completely and leave the current
                        ' group and its remembered key unchanged.
                        If (Not (mobjrecordset.Fields("Batchno").Value = "")) Then
                            ' A Null Pno1 is replaced before it goes into the group key, so the
                            ' concatenation below has a value to work with.
                            If Not IsDBNull(mobjrecordset.Fields("Pno1").Value) Then
                                mypno = mobjrecordset.Fields("Pno1").Value
                            Else
                                mypno = ""
                            End If

                            If Not (mobjrecordset.Fields("Batchno").Value = "") Then
                                mybatchno = mobjrecordset.Fields("Batchno").Value
                            Else
                                mybatchno = ""
                            End If

                            ' SPno joins product number and batch; for example, pno1 45 with batch
                            ' B7 gives 45B7.
                            SPno = mypno & mybatchno

                            ' Because rows are sorted by Product and then Batchno, a changed key
                            ' means a new pair. The grid grows by one row, and pno1, product name
                            ' and batch are written to it. The grid started with two rows, so the
                            ' first pair lands on row 2. sshna1 is cleared so the new pair's first
                            ' label is always written.
                            If (SPno <> errstring1) Then
                                errstname = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = errstname + 1
                                .MSHFlexGrid1.set_TextMatrix(errstname, 0, mobjrecordset.Fields("Pno1").Value)
                                .MSHFlexGrid1.set_TextMatrix(errstname, 1, mobjrecordset.Fields("Product").Value)
                                .MSHFlexGrid1.set_TextMatrix(errstname, 2, mobjrecordset.Fields("Batchno").Value)

                                errstring = ""
                                sshna1 = ""

                            End If

                            ' The key and the label are remembered for comparison with the next
                            ' row.
                            errstring1 = mypno & mybatchno
                            errstring = mobjrecordset.Fields("Type").Value

                            ' A label equal to the previous one for the same pair is not added
                            ' again. For example, rows 45/B7 PUR-5, 45/B7 SALE-9 and 45/B8 SALE-9
                            ' give two grid rows, whose column 3 reads "PUR-5, SALE-9" and
                            ' "SALE-9".
                            If errstring <> sshna1 Then

                                ' An empty cell takes the label as it is. Otherwise the label is
                                ' appended after a comma and a space.
                                tcnt = .MSHFlexGrid1.get_TextMatrix(errstname, 3)
                                If tcnt = "" Then
                                    .MSHFlexGrid1.set_TextMatrix(errstname, 3, mobjrecordset.Fields("Type").Value)
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(errstname, 3, .MSHFlexGrid1.get_TextMatrix(errstname, 3) & ", " & mobjrecordset.Fields("Type").Value)
                                End If
                            End If

                            ' sshna1 is updated even when nothing was appended, so it always holds
                            ' the last label seen for the pair.
                            sshna1 = mobjrecordset.Fields("Type").Value

                        End If
                        ' MoveNext runs for every row, including skipped ones, so the loop always
                        ' advances toward EOF.
                        mobjrecordset.MoveNext()

                    Loop
                End If
                If Not IsNothing(mobjrecordset) Then
                    If (mobjrecordset.State = ObjectStateEnum.adStateOpen) Then mobjrecordset.Close()
                    mobjrecordset = Nothing
                End If
                ' Setting one fixed row again keeps the title row fixed after rows were added.
                ' WordWrap lets long label lists in column 3 wrap within their cell.
                If (.MSHFlexGrid1.Rows > 1) Then .MSHFlexGrid1.FixedRows = 1
                .MSHFlexGrid1.WordWrap = True
                .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
                .Label3.Text = "MISSED USED BATCH NO IN STOCK"
                .Text = "Special Other Data Difference"

            ElseIf P_RTYPE = 4 Then

                ' Type 4 lists tax names used on transaction and return detail lines that have no
                ' Taxplan row with the same Taxname once both sides are trimmed. For each name it
                ' lists the documents that use it.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(2)
                .MSHFlexGrid1.FixedRows = 1

                ' Both Taxplan.Taxname and the detail value are trimmed with Ltrim and Rtrim, so a
                ' value with stray outer spaces still matches. First(purchase.sdate) supplies a
                ' date per group because sdate is not in the GROUP BY. Each part yields one row
                ' per tax name and document.
                prsts = "SELECT 'PUR-' + Purchase.Sno As Type, " & _
                "purchasedetail.Taxper As Taxper, First(purchase.sdate) AS sdate FROM purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Purchasedetail.Taxper)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Purchasedetail.Taxper))),0) = (0)" & _
                       " GROUP BY purchasedetail.Taxper,Purchase.Sno"

                ssts = "SELECT 'TIN-' + Transferin.Sno As Type, " & _
                "Transferindetail.Taxper As Taxper, First(Transferin.sdate) AS sdate " & _
                "FROM Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Transferindetail.Taxper)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Transferindetail.Taxper))),0) = (0)" & _
                       " GROUP BY Transferindetail.Taxper,Transferin.Sno"

                csts = "SELECT 'CHLN-' + Challan.Sno As Type, " & _
                "challandetail.Taxper As Taxper, First(challan.sdate) AS sdate" & _
                " FROM challan INNER JOIN challandetail ON challan.sno = challandetail.sno" & _
                        " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(Challandetail.Taxper)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(Challandetail.Taxper))),0) = (0)" & _
                       " GROUP BY challandetail.Taxper,Challan.Sno"

                ' Sale and the parts after it also INNER JOIN Product without selecting from it,
                ' so only lines whose pno1 exists in Product are checked. Purchase, Transferin and
                ' Challan have no such join.
                dsts = "SELECT 'SALE-' + Sale.Invno As Type, " & _
                "saledetail.Taxper As Taxper, First(sale.invdate) AS sdate" & _
                " FROM (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account)From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Saledetail.Taxper)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Saledetail.Taxper))),0) = (0)" & _
                       " GROUP BY saledetail.Taxper,Sale.Invno"

                ests = "SELECT 'TOUT-' + Transferout.Invno As Type, " & _
                "Transferoutdetail.Taxper As Taxper, First(Transferout.invdate) AS sdate" & _
                " FROM (Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno)" & _
                " INNER JOIN product ON Transferoutdetail.pno1 =product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(Transferoutdetail.Taxper)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(Transferoutdetail.Taxper))),0) = (0)" & _
                       " GROUP BY Transferoutdetail.Taxper,Transferout.Invno"

                hsts = "SELECT 'PACK-' + Pack.Invno As Type, " & _
                "Packdetail.Taxper As Taxper, First(Pack.invdate) AS sdate" & _
                " FROM (Pack INNER JOIN Packdetail ON Pack.invno = Packdetail.invno) INNER JOIN product ON Packdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account)From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Packdetail.Taxper)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Packdetail.Taxper))),0) = (0)" & _
                       " GROUP BY Packdetail.Taxper,Pack.Invno"

                ksts = "SELECT 'SAMP-' + Sample.Invno As Type, " & _
                "Sampledetail.Taxper As Taxper, First(Sample.invdate) AS sdate" & _
                " FROM (Sample INNER JOIN Sampledetail ON Sample.invno = Sampledetail.invno) INNER JOIN product ON Sampledetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Sampledetail.Taxper)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Sampledetail.Taxper))),0) = (0)" & _
                       " GROUP BY Sampledetail.Taxper,Sample.Invno"

                ' Credit, Debit, Replacein and the return tables store the tax in Taxtype. It is
                ' aliased Taxper so that every part has the same columns for the UNION and for the
                ' loop below.
                lsts = "SELECT 'CDT-' + Credit.Creditno As Type, " & _
                "creditdetail.Taxtype As Taxper, First(credit.creditdate) AS sdate" & _
                " FROM (credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN product ON creditdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Creditdetail.Taxtype)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Creditdetail.Taxtype))),0) = (0)" & _
                       " GROUP BY creditdetail.Taxtype,Credit.Creditno"

                msts = "SELECT 'DBT-' + Debit.Creditno As Type, " & _
                "Debitdetail.Taxtype As Taxper, First(Debit.creditdate) AS sdate" & _
                " FROM (Debit INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.creditno) INNER JOIN product ON Debitdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Debitdetail.Taxtype)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Debitdetail.Taxtype))),0) = (0)" & _
                       " GROUP BY Debitdetail.Taxtype,Debit.Creditno"

                tsts = "SELECT 'RPLIN-' + Ltrim(Rtrim(Str(Replacein.Creditno))) As Type, " & _
                "replaceindetail.Taxtype As Taxper, First(replacein.creditdate) AS sdate" & _
                " FROM (replacein INNER JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) INNER JOIN product ON replaceindetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(replaceindetail.Taxtype)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(replaceindetail.Taxtype))),0) = (0)" & _
                       " GROUP BY replaceindetail.Taxtype,Replacein.Creditno"

                ' Replaceoutdetail is read through its Taxper column, unlike Replaceindetail,
                ' which uses Taxtype.
                usts = "SELECT 'RPLOUT-' + Ltrim(Rtrim(Str(ReplaceOut.Invno))) As Type, " & _
                "replaceoutdetail.Taxper As Taxper, First(replaceout.invdate) AS sdate" & _
                " FROM (replaceout INNER JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(replaceoutdetail.Taxper)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(replaceoutdetail.Taxper))),0) = (0)" & _
                       " GROUP BY replaceoutdetail.Taxper,Replaceout.Invno"

                ' Return tables link to their original header through creditno, in the same way as
                ' in type 5.
                vsts = "SELECT 'SRET-' + Sale.Invno As Type, " & _
                "salesreturndetail.Taxtype As Taxper, First(sale.invdate) AS sdate" & _
                " FROM (sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) INNER JOIN product ON salesreturndetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Salesreturndetail.Taxtype)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Salesreturndetail.Taxtype))),0) = (0)" & _
                       " GROUP BY salesreturndetail.Taxtype,Sale.Invno"

                wsts = "SELECT 'TOUTRET-' + Transferout.Invno As Type, " & _
                "toutreturndetail.Taxtype As Taxper, First(transferout.invdate) AS sdate" & _
                " FROM (transferout INNER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno)" & _
                " INNER JOIN product ON toutreturndetail.pno1 =product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(Toutreturndetail.Taxtype)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(Toutreturndetail.Taxtype))),0) = (0)" & _
                       " GROUP BY toutreturndetail.Taxtype,Transferout.Invno"

                xsts = "SELECT 'TINRET-' + Transferin.Sno As Type, " & _
                "TinReturnDetail.Taxtype As Taxper, First(transferin.sdate) AS sdate" & _
                " FROM (transferin INNER JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno)" & _
                " INNER JOIN product ON TinReturnDetail.pno1 =product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(Tinreturndetail.Taxtype)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) =Ltrim(Rtrim(Tinreturndetail.Taxtype))),0) = (0)" & _
                       " GROUP BY TinReturnDetail.Taxtype,Transferin.Sno"

                ysts = "SELECT 'PURRET-' + Purchase.Sno As Type, " & _
                "PurReturnDetail.Taxtype As Taxper, First(purchase.sdate) AS sdate" & _
                " FROM (purchase INNER JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno)" & _
                " INNER JOIN product ON PurReturnDetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Purreturndetail.Taxtype)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Purreturndetail.Taxtype))),0) = (0)" & _
                       " GROUP BY PurReturnDetail.Taxtype,Purchase.Sno"

                fsts = "SELECT 'PACKRET-' + Pack.Invno As Type, " & _
                "PackReturnDetail.Taxtype As Taxper, First(pack.invdate) AS sdate" & _
                " FROM (pack INNER JOIN PackReturnDetail ON pack.invno = PackReturnDetail.creditno)" & _
                " INNER JOIN product ON PackReturnDetail.pno1 = product.pno1" & _
                       " Where iif((Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Packreturndetail.Taxtype)))Is Not Null,(Select Count(Taxplan.Account) From Taxplan Where Ltrim(Rtrim(Taxplan.Taxname)) = Ltrim(Rtrim(Packreturndetail.Taxtype))),0) = (0)" & _
                       " GROUP BY PackReturnDetail.Taxtype,Pack.Invno"

                ' The 16 parts are joined and sorted by Taxper and then Type. All documents using
                ' one tax name therefore arrive together in label order, which the loop relies on.
                oquery = prsts & " UNION " & ssts & " UNION " & csts & " UNION " & dsts & " UNION " & ests & " UNION " & hsts & " UNION " & ksts & " UNION " & lsts & " UNION " & msts & " UNION " & tsts & " UNION " & usts & " UNION " & vsts & " UNION " & wsts & " UNION " & xsts & " UNION " & ysts & " UNION " & fsts & " Order By Taxper,Type"


                ' Clear empties the text but keeps the two preset rows, and the two titles are
                ' written back straight after.
                .MSHFlexGrid1.Clear()

                .MSHFlexGrid1.set_TextMatrix(0, 0, "TAX NAME")
                .MSHFlexGrid1.set_ColWidth(0, 2000)
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 1, "TRANSACTION WITH")
                .MSHFlexGrid1.set_ColWidth(1, 6000)
                .MSHFlexGrid1.set_ColAlignment(1, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

                mobjrecordset = Nothing
                mobjrecordset = New ADODB.Recordset
                ' A static cursor again makes RecordCount reliable for the s > 0 check.
                mobjrecordset.Open(oquery, mobjconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                s = mobjrecordset.RecordCount
                If s > 0 Then
                    Do Until mobjrecordset.EOF
                        ' Rows whose Taxper is empty are skipped and leave the current grid row
                        ' unchanged.
                        If (Not (mobjrecordset.Fields("Taxper").Value = "")) Then

                            If (Not (mobjrecordset.Fields("Taxper").Value = "")) Then
                                errstring = mobjrecordset.Fields("Taxper").Value
                            Else
                                errstring = ""
                            End If


                            ' A tax name different from the previous row's opens a new grid row
                            ' with the name in column 0. sshna and sshna1 are cleared so the
                            ' name's first label is always written.
                            If errstring <> errstring1 Then
                                errstname = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = errstname + 1
                                .MSHFlexGrid1.set_TextMatrix(errstname, 0, mobjrecordset.Fields("Taxper").Value)

                                sshna = ""
                                sshna1 = ""
                            End If

                            errstring1 = errstring
                            ' If Type is empty, sshna keeps its earlier value. The comparison
                            ' below then sees no change, and nothing is appended.
                            If (Not (mobjrecordset.Fields("Type").Value = "")) Then
                                sshna = mobjrecordset.Fields("Type").Value
                            End If

                            ' For example, rows VAT5/SALE-3, VAT5/SALE-7 and X/PUR-2 give two grid
                            ' rows: VAT5 with "SALE-3, SALE-7", and X with "PUR-2".
                            If sshna <> sshna1 Then
                                tcnt = .MSHFlexGrid1.get_TextMatrix(errstname, 1)
                                If tcnt = "" Then
                                    .MSHFlexGrid1.set_TextMatrix(errstname, 1, sshna)
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(errstname, 1, .MSHFlexGrid1.get_TextMatrix(errstname, 1) & ", " & sshna)
                                End If

                            End If

                            ' sshna1 changes only on a non-empty Type, matching how sshna is set
                            ' above.
                            If (Not (mobjrecordset.Fields("Type").Value = "")) Then
                                sshna1 = mobjrecordset.Fields("Type").Value
                            End If
                        End If
                        mobjrecordset.MoveNext()

                    Loop
                End If
                If Not IsNothing(mobjrecordset) Then
                    If (mobjrecordset.State = ObjectStateEnum.adStateOpen) Then mobjrecordset.Close()
                    mobjrecordset = Nothing
                End If

                If (.MSHFlexGrid1.Rows > 1) Then .MSHFlexGrid1.FixedRows = 1
                .MSHFlexGrid1.WordWrap = True


                .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
                .Label3.Text = "MISSED USED TAXPLAN DETAIL"
                .Text = "Special Other Data Difference"

            End If

            ' Every branch ends with one extra empty row appended. The current cell is then placed
            ' on row 1, column 0, the first body row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

            ' WriteUserlog receives the form caption, at most the first 200 characters of the
            ' heading set by the branch, the connection string and the operator.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)

            ' pmsCloseProcess is called in every case: with the value from pmsSetProcess when type
            ' 5 ran with the form shown, and with 0 otherwise.
            pmsCloseProcess(procid)
        End With

        ' Each branch has already closed its own recordset, so only the connection is left to
        ' close here.
        mobjconn.Close()
        mobjrecordset = Nothing

        ' A full garbage collection is forced so the objects dropped above can be reclaimed now
        ' rather than at some later collection.
        System.GC.Collect()

    End Sub

End Class
