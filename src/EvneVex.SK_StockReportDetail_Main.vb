' Two report routines share one ADO connection string. NK_PartySummaryOpening totals a party
' group's balance before a date: it sums one UNION ALL query over sales, transfers, journals,
' credits, money receipts and opening balances, then adds or subtracts each row by its TYPE1 tag.
' SK_StockReportDetail_Main prepares the company-wise stock report. It settles the date range,
' shows the SK_FrmCusparty selection dialog through Sk_LoadCusparty and turns the choices into
' parameters. It then records those parameters as a new entry in the caller's DispRecord stack and
' calls SK_StockReportDetail with them. It returns retval11, or Nothing when a dialog is abandoned
' or offers nothing to pick.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' pcode is pasted straight into every IN (...) list, so it must already be SQL list text, such
    ''' as quoted codes joined by commas. Only rows dated strictly before cdt1 are counted.
    ''' Opening-balance rows have no date filter.
    ''' </summary>
    Function NK_PartySummaryOpening(ByVal pcode As Object, ByVal cdt1 As Date, ByVal qtype As Integer, ByVal constring As String) As Object

        ' Any failing step is skipped, so a bad query returns whatever gross11 holds at that
        ' point, usually 0.
        On Error Resume Next
        Dim objerrlog As New clsPmsErrorLog
        Dim mconn As New Connection
        mconn.Open(constring)
        Dim cmdinjournaldetail, cmdinjournal, cmdoutjournaldetail, cmdoutjournal, strOpCredit, strOPDebit, cmdtransferout, datestr, cmdsale, cmdcredit, strcredit, cmdmoneydetail As String
        Dim rs11 As New Recordset
        datestr = Format(cdt1, "MM/dd/yyyy")
        ' Each branch query tags its rows with a TYPE1 value. Tags 1 to 4 are added to the balance
        ' and tags 5 to 8 are subtracted. Opening distribution rows share tag 1 with sales,
        ' opening transfer-out rows share tag 2, and opening credit rows share tag 5.
        strOPDebit = "SELECT 1 AS TYPE1,SUM(openingbalance.dramount) as gross FROM openingbalance WHERE TYPE='Distribution' AND PCODE IN (" & pcode & ") "
        strOpCredit = "SELECT 2 AS TYPE1,SUM(openingbalance.dramount) as gross FROM openingbalance WHERE TYPE='Transferout' AND PCODE IN (" & pcode & ")"
        strcredit = "SELECT 5 AS TYPE1,SUM(openingbalance.cramount) as gross FROM openingbalance WHERE TYPE='Credit' AND PCODE IN (" & pcode & ")"

        ' Dates are written as MM/dd/yyyy between # signs, the Jet/Access date literal form.
        cmdsale = "SELECT 1 AS TYPE1,SUM(sale.gross)AS GROSS FROM sale " & " WHERE INVDATE <  # " & datestr & "#  AND SALE.PCODE IN (" & pcode & ")"
        cmdtransferout = "SELECT 2 AS TYPE1,SUM(TRANSFEROUT.gross) AS GROSS FROM TRANSFEROUT " & " WHERE INVDATE <  # " & datestr & "#  AND TRANSFEROUT.PCODE IN (" & pcode & ")"
        cmdinjournaldetail = "SELECT 3 AS TYPE1,SUM(journaldetail.Dramount) AS GROSS FROM journaldetail WHERE journaldetail.pcode IN(" & pcode & ")" & " AND journaldetail.mdate  <  # " & datestr & "# "
        cmdoutjournaldetail = "SELECT 4 AS TYPE1,SUM(Mjournaldetail.Dramount) AS GROSS FROM Mjournaldetail WHERE Mjournaldetail.pcode IN(" & pcode & ")" & " AND Mjournaldetail.mdate <  # " & datestr & "# "
        cmdcredit = "SELECT 5 AS TYPE1,SUM(credit.gross) AS OPAMT FROM credit" & " WHERE credit.creditdate <  # " & datestr & "#  AND CREDIT.PCODE IN (" & pcode & ")"
        cmdmoneydetail = "SELECT 6 AS TYPE1,SUM(moneydetail.cramount) AS GROSS FROM moneydetail WHERE moneydetail.pcode IN((" & pcode & "))" & " AND moneydetail.mdate <  # " & datestr & "# "
        cmdinjournal = "SELECT 7 AS TYPE1,SUM(journaldetail.cramount) AS GROSS FROM journaldetail WHERE journaldetail.pcode IN(" & pcode & ")" & " AND journaldetail.mdate  <  # " & datestr & "# "
        cmdoutjournal = "SELECT 8 AS TYPE1,SUM(Mjournaldetail.Cramount) AS GROSS FROM Mjournaldetail WHERE Mjournaldetail.pcode IN(" & pcode & ")" & " AND Mjournaldetail.mdate <  # " & datestr & "# "
        ' qtype 3 unions every source. qtype 1 leaves out the transfer-out sources, and qtype 2
        ' leaves out the sale and opening distribution sources. Any other value runs the sale
        ' query alone.
        If qtype = 3 Then

            cmdsale = cmdsale & " union all " & cmdtransferout & " union all " & cmdinjournaldetail & " union all " & cmdoutjournaldetail & " union all " & _
                 cmdcredit & " union all " & cmdmoneydetail & " union all " & cmdinjournal & " union all " & cmdoutjournal & " union all " & strOPDebit & " union all " & strOpCredit & " union all " & strcredit
        ElseIf qtype = 1 Then
            cmdsale = cmdsale & " union all " & cmdinjournaldetail & " union all " & cmdoutjournaldetail & " union all " & _
                 cmdcredit & " union all " & cmdmoneydetail & " union all " & cmdinjournal & " union all " & cmdoutjournal & " union all " & strOPDebit & " union all " & strcredit
        ElseIf qtype = 2 Then
            cmdsale = cmdtransferout & " union all " & cmdinjournaldetail & " union all " & cmdoutjournaldetail & " union all " & _
                cmdcredit & " union all " & cmdmoneydetail & " union all " & cmdinjournal & " union all " & cmdoutjournal & " union all " & strOpCredit & " union all " & strcredit
        End If
        rs11 = Nothing
        Dim gross11 As Double
        rs11 = New Recordset
        ' ORDER BY applies to the whole union. The static cursor is what makes RecordCount usable
        ' on the next line.
        rs11.Open(cmdsale & " ORDER BY TYPE1", mconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        gross11 = 0
        If rs11.RecordCount > 0 Then
            rs11.MoveFirst()
            Do While Not rs11.EOF
                ' SUM over no rows gives NULL, and such rows are skipped rather than counted as
                ' zero. Example: sales 1000, credit 200 and money received 300 give 1000 - 200 -
                ' 300 = 500.
                If Not IsDBNull(rs11.Fields("gross").Value) Then
                    ' TYPE1 is compared against strings, so the numeric field value goes through
                    ' implicit conversion under Option Strict Off.
                    If rs11.Fields("type1").Value = "1" Or rs11.Fields("type1").Value = "2" Or rs11.Fields("type1").Value = "3" Or rs11.Fields("type1").Value = "4" Then
                        gross11 = gross11 + rs11.Fields("gross").Value
                    ElseIf rs11.Fields("type1").Value = "5" Or rs11.Fields("type1").Value = "6" Or rs11.Fields("type1").Value = "7" Or rs11.Fields("type1").Value = "8" Then
                        gross11 = gross11 - rs11.Fields("gross").Value
                    End If
                End If
                rs11.MoveNext()
            Loop
            If Not IsNothing(rs11) Then
                If rs11.State = 1 Then rs11.Close()
                rs11 = Nothing
            End If

        End If
        ' The return value is a Double boxed as Object.
        NK_PartySummaryOpening = gross11
        mconn.Close()

        rs11 = Nothing
        GC.Collect()
    End Function

    ''' <summary>
    ''' DispStack is ByVal, so its incremented value only reaches the caller through the returned
    ''' retval11. DispRecord is an array, and its new row is written into the caller's array itself.
    ''' </summary>
    Function SK_StockReportDetail_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim objerrlog As New clsPmsErrorLog
        Dim cnAdoDetail As New Connection
        cnAdoDetail.Open(constring)
        ' The target form's grid, label and caption are cleared before any data is loaded.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""
        myform.text = ""

        ' cdt1 and cdt2 are variables outside this function. The report reads its date range from
        ' them, not from the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim chkcr As Integer
        ' When UseReportDateUniv is False, the company year bounds stand in for unset dates before
        ' the date dialog is shown.
        Open_Company_Table(constring)
        If UseReportDateUniv = False Then
            Dim rs9 As Recordset = New Recordset
            Dim cmdm As String = "SELECT yearfrom, yearto,prefix From company"
            rs9.Open(cmdm, cnAdoDetail, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A never-set Date compares equal to "12:00:00 AM", so this test catches both
            ' non-dates and default dates.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs9.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs9.Fields("yearto").Value
                cdt1.AddDays(1)

                Dim ff As Date = rs9.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs9.Close()
            ' A dialog result of 5 ends the function with no report and a Nothing return, after
            ' closing the connection.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cnAdoDetail.Close()
                Exit Function
            End If
        Else
            ' With the universal report date in use, the dialog is shown only when a date is still
            ' unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cnAdoDetail.Close()
                    Exit Function
                End If
            End If
        End If
        Dim fromdate, todate As String

        ' These formatted strings are the form used inside the # date literals of every query
        ' below.
        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        'FROM TAG

        Dim Tag As String = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        Dim PrintOption As String = "SELECT"
        Dim RecordLimit As String = "3000"
        Dim TagRef As String = "1"

        'WHERE TAG

        Dim Table_Name As String = "Select Distinct Party.pname As Company From ((Purchase INNER JOIN Purchasedetail On Purchase.Sno = Purchasedetail.Sno) INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Purchase.Sdate Between #" & fromdate & "# And #" & todate & "#"
        Dim Table_Name3 As String = "Select Distinct Party.pname As Company From ((Transferin INNER JOIN Transferindetail On Transferin.Sno = Transferindetail.Sno) INNER JOIN Product On Transferindetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Transferin.Sdate Between #" & fromdate & "# And #" & todate & "# "
        Dim Table_Name2 As String = "Select Distinct Party.pname As Company From ((Sale INNER JOIN Saledetail On Sale.invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Sale.Invdate Between #" & fromdate & "# And #" & todate & "#"
        Dim Table_Name4 As String = "Select Distinct Party.pname As Company From ((Transferout INNER JOIN Transferoutdetail On Transferout.invno = Transferoutdetail.Invno) INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode Where Transferout.Invdate Between #" & fromdate & "# And #" & todate & "# "
        Dim OrderBy As String = Table_Name & " Union " & Table_Name3 & " Union " & Table_Name2 & " Union " & Table_Name4 & " Order By Company"


        'ORDER BY

        Dim OrderBy_Field As String = "COMPANY NAME"
        Dim OrderBy_RecordLimit As String = "3000"
        Dim OrderBy_TagRef As String = "1"
        Dim lheader As String = "Select Invoice Type Company Wise Report "

        ' This shows the selection dialog. Its controls are read below and it is closed
        ' afterwards.
        Call Sk_LoadCusparty(Tag, 1, PrintOption, RecordLimit, TagRef, 1, cnAdoDetail, 1, _
        "Increase/Decrease Closing Stock%", "Only Stock", OrderBy, 0, _
        OrderBy_Field, OrderBy_RecordLimit, OrderBy_TagRef, 1, cnAdoDetail, "", 0, "", "", "", 0, Nothing, "", _
        0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, lheader, "", "", False)
        ' A checked reject box means the user backed out, so no report is built.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

            cnAdoDetail.Close()
            Exit Function
        End If
        Dim i, DispPartyType, HostDispPartyId, Partytype As Integer
        Dim SeqQuery As String
        Dim Only_Product As Integer

        SeqQuery = ""
        Partytype = 0
        DispPartyType = 0
        Only_Product = 0

        ' A grid holding only its header row offers no invoice-type choice. Otherwise rows 1 and 2
        ' map to Partytype: both checked gives 3, row 1 only gives 1, row 2 only gives 2, and
        ' neither gives 3.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cnAdoDetail.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    Partytype = 3
                Else
                    Partytype = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    Partytype = 2
                Else
                    Partytype = 3
                End If
            End If
        End If

        chkcr = 0
        ' This builds a quoted SQL list of the checked company names from column 2, doubling
        ' embedded quotes. Example: O'Neil and Acme give 'O''Neil','Acme'.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If SeqQuery = "" Then
                    SeqQuery = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                Else
                    SeqQuery = SeqQuery & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                End If
                chkcr = 1
            End If
        Next
        ' When no company is checked, every listed company is included.
        If chkcr = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SeqQuery = "" Then
                    SeqQuery = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                Else
                    SeqQuery = SeqQuery & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                End If
            Next
        End If
        ' A negative Text1 value selects display party type 2 with its absolute value as the id.
        ' For example, -5 gives type 2 and id 5. Zero or a positive value gives type 1.
        If Val(SK_FrmCusparty.Text1.Text) < 0 Then
            DispPartyType = 2
            HostDispPartyId = Val(SK_FrmCusparty.Text1.Text) * -1
        Else
            DispPartyType = 1
            HostDispPartyId = Val(SK_FrmCusparty.Text1.Text)

        End If
        If SK_FrmCusparty.Check1.Checked = True Then
            Only_Product = 1

        End If
        Call SK_FrmCusparty.Close()
        retval11.Clear()

        DispStack = DispStack + 1

        ' Columns 1 to 12 hold the first twelve arguments passed to SK_StockReportDetail below, in
        ' the same order. Column 0 holds the title. LoginOperator is not stored.
        DispRecord(DispStack, 0) = "Comparative Analysis, All SOPC Report" & "|" & "PMS" & "|" & 3

        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring

        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)


        DispRecord(DispStack, 5) = CStr(Partytype)
        DispRecord(DispStack, 6) = CStr(Only_Product)

        DispRecord(DispStack, 7) = fromdate
        DispRecord(DispStack, 8) = todate
        DispRecord(DispStack, 9) = Table_Name
        DispRecord(DispStack, 10) = SeqQuery
        DispRecord(DispStack, 11) = CStr(DispPartyType)

        DispRecord(DispStack, 12) = CStr(HostDispPartyId)
        ' Table_Name, the purchase-only company query, is passed to the report, not the merged
        ' OrderBy query.
        Call SK_StockReportDetail(myform, constring, cdt1, cdt2, Partytype, Only_Product, fromdate, todate, Table_Name, SeqQuery, DispPartyType, HostDispPartyId, LoginOperator)

        retval11.Clear()
        ' The collection carries the new stack index under "1" and the updated record array under
        ' "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cnAdoDetail.Close()
        Return retval11

    End Function

End Class
