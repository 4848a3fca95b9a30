' Collects the options for a fast-moving goods report through a chain of dialogs, then runs the
' report and records its parameters. It settles the date range from the arguments, the company
' year or a date dialog, and asks for the invoice source (sale, transfer out or both). A second
' dialog asks for the ranking, a product or company grouping, and the customers and parties, each
' list filled by SQL limited to that source and date range. The chosen values are written into the
' next DispRecord row and passed to NK_MOST_FASTMOVINGREPORT. Leaving any dialog with the reject
' box set, or with an empty list, ends the function early without a report.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex

    Function NK_MOST_FASTMOVINGREPORT_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed query or grid read does
        ' not stop the function and can leave a variable at its default.
        On Error Resume Next

        Dim i As Integer
        Dim Q1, q11, Q2, Q3, Q4, Q5, Q6, q7, Q8, Q9, Q10 As String, rs1 As ADODB.Recordset, df1 As Date
        Dim sqlstring1 As String
        Dim invtype1 As String, invtype2 As String
        Dim partycode As String, prodwisetype As String
        Dim invtype As Integer, Table_ord As String
        Dim ind1 As Integer, Table_invtype As String
        Dim safn As Integer, rrer As Integer
        Dim cuscode As String, ele As Object

        Dim errlog1 As New clsPmsErrorLog
        Dim myconn1 As New ADODB.Connection
        ' One connection serves every lookup and is passed to both dialogs, so each early exit
        ' below closes it first.
        myconn1.Open(constring)
        ' The target grid and captions are cleared before any dialog appears, so a cancelled run
        ' still leaves an empty report form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        ' cdt1 and cdt2 are not declared here; they hold the working range shared with the date
        ' dialog and the report call.
        cdt1 = cddt1 : cdt2 = cddt2


        ' Without the universal report date, the company year range is the fallback and the date
        ' dialog is always shown; with it, the dialog appears only when the range passed in is
        ' missing.
        If UseReportDateUniv = False Then
            rs1 = New ADODB.Recordset
            partycode = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(partycode, myconn1, CursorTypeEnum.adOpenStatic)
            ' A Date left at its default value compares equal to the time-only string, so an unset
            ' bound counts as missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                df1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' A dialog result of 5 ends the run before any invoice type is asked for.
            If SK_CallDateDialog(constring, 0) = 5 Then
                myconn1.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then
                    myconn1.Close()
                    Exit Function
                End If
            End If
        End If

        ' The bounds are formatted month first and placed between # signs in the queries below.
        invtype1 = Format(cdt1, "MM/dd/yyyy")
        invtype2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2
        ' The leading "|SL|" string supplies the choices for the first dialog, whose ticks come
        ' back in column 1 of MSHFlexGrid1.
        partycode = "|SL|SALE, TRANSFEROUT"
        sqlstring1 = "SELECT TYPE"
        Table_invtype = "1"
        Table_ord = "3000"
        Sk_LoadCusparty(partycode, 1, sqlstring1, Table_ord, Table_invtype, 1, myconn1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            myconn1.Close()
            Exit Function
        End If
        ' And binds tighter than Or, so ticking both rows or neither gives 3, which merges sale
        ' and transfer out; ticking only row 2 gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            invtype = 3        'sale transfer  
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            invtype = 1        'sale  
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            invtype = 2        'transferOut
        End If
        ' The four grids are cleared so leftover ticks from the first dialog are not read as
        ' answers to the second.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        partycode = "|SL|MOST TRANSATED, MAX SALE QTY, MAX SALE AMT"
        prodwisetype = "|SL|PRODUCT WISE, COMPANY WISE"
        If invtype = 1 Then
            ' Customers are accounttype 1 parties on the invoice header; invoices whose PCODE has
            ' no party row still produce a row through the LEFT JOIN.
            Q1 = "SELECT DISTINCT party.pname,party.pcode FROM SALE LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE WHERE party.accounttype=1 and sale.invdate between # " & invtype1 & "# and # " & invtype2 & "#  ORDER BY PARTY.PNAME"
            ' Parties are accounttype 2 codes found as the company of a product on a detail line
            ' of an invoice in range.
            q11 = "SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN saledetail ON saledetail.pno1=product.pno1) INNER JOIN sale ON SALE.invno=saledetail.invno) WHERE party.accounttype=2 and sale.invdate between # " & invtype1 & "# and # " & invtype2 & "# ORDER BY party.pname"
        ElseIf invtype = 2 Then
            Q1 = "SELECT DISTINCT party.pname,party.pcode FROM TRANSFEROUT LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE party.accounttype=1 and TRANSFEROUT.invdate between # " & invtype1 & "# and # " & invtype2 & "#  ORDER BY PARTY.PNAME"
            q11 = "SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN TRANSFEROUTdetail ON TRANSFEROUTdetail.pno1=product.pno1) INNER JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE party.accounttype=2 and TRANSFEROUT.invdate between # " & invtype1 & "# and # " & invtype2 & "# ORDER BY party.pname"
        Else
            ' For type 3 the sale and transfer out queries are joined by UNION, which also removes
            ' names found in both.
            Q1 = "SELECT DISTINCT party.pname,party.pcode FROM SALE LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE WHERE party.accounttype=1 and sale.invdate between # " & invtype1 & "# and # " & invtype2 & "# "
            Q1 = Q1 & " UNION SELECT DISTINCT party.pname,party.pcode FROM TRANSFEROUT LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE party.accounttype=1 and TRANSFEROUT.invdate between # " & invtype1 & "# and # " & invtype2 & "#  ORDER BY PARTY.PNAME"
            q11 = "SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN saledetail ON saledetail.pno1=product.pno1) INNER JOIN sale ON SALE.invno=saledetail.invno) WHERE party.accounttype=2 and sale.invdate between # " & invtype1 & "# and # " & invtype2 & "# "
            q11 = q11 & " UNION SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN TRANSFEROUTdetail ON TRANSFEROUTdetail.pno1=product.pno1) INNER JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE party.accounttype=2 and TRANSFEROUT.invdate between # " & invtype1 & "# and # " & invtype2 & "# ORDER BY party.pname"
        End If

        sqlstring1 = "SELECT TYPE" : Q2 = "SELECT ORDER"
        Q3 = "CUSTOMER NAME, PCODE" : Q4 = "PARTY NAME, PCODE"
        Table_invtype = "1" : Q5 = "1" : Q6 = "1,1" : q7 = "1,1"
        Table_ord = "3000" : Q8 = "3000" : Q9 = "3500,1000" : Q10 = "3500,1000"
        ' The three query slots fill grids 2 to 4 (grouping, customers, parties) of the second
        ' dialog, and grid 1 again holds the ranking order.
        Sk_LoadCusparty(partycode, 1, sqlstring1, Table_ord, Table_invtype, 2, myconn1, 0, "", "", prodwisetype, 1, Q2, Q8, Q5, 2, myconn1, Q1, 0, Q3, Q9, Q6, 1, myconn1, q11, 0, Q4, Q10, q7, 1, myconn1, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / Customer / Party Wise", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            myconn1.Close()
            Exit Function
        End If

        ' safn is 1, 2 or 3 for the first ticked ranking row in order; with none ticked it stays
        ' 0.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            safn = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            safn = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            safn = 3
        End If

        ' rrer is 1 for product wise and 2 for company wise, or 0 if neither is ticked.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            rrer = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            rrer = 2
        End If
        cuscode = "" : ind1 = 0
        ' A grid holding only its header row means no customers had invoices in the range, so
        ' there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            myconn1.Close()
            Exit Function
        End If

        ' Column 3 holds the code; ticked rows 2 and 4 with codes A and B give "A,B".
        For ele = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ele, 1) = 1 Then
                If cuscode = "" Then
                    cuscode = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ele, 3)
                Else
                    cuscode = cuscode & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ele, 3)
                End If

                i = i + 1
                ind1 = ind1 + 1
            End If

        Next ele

        ' With nothing ticked, every listed customer is included rather than none.
        If ind1 = 0 Then
            For ele = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If cuscode = "" Then
                    cuscode = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ele, 3)
                Else
                    cuscode = cuscode & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ele, 3)
                End If

                i = i + 1
            Next ele
        End If

        partycode = ""
        ind1 = 0
        ' The party list follows the same rules: an empty grid ends the run, and with no ticks
        ' every party is taken.
        If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
            myconn1.Close()
            Exit Function
        End If

        For ele = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(ele, 1) = 1 Then
                If partycode = "" Then
                    partycode = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(ele, 3)
                Else
                    partycode = partycode & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(ele, 3)
                End If

                i = i + 1
                ind1 = ind1 + 1
            End If

        Next ele

        If ind1 = 0 Then
            For ele = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If partycode = "" Then
                    partycode = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(ele, 3)
                Else
                    partycode = partycode & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(ele, 3)
                End If

                i = i + 1
            Next ele
        End If

        ' The dialog is closed only here; each earlier exit returns with it still open.
        SK_FrmCusparty.Close()
        myconn1.Close()
        'setting passing value in dispstack records    
        If cuscode = "" Or partycode = "" Then Exit Function
        ' Each report run takes the next slot on the display stack; row DispStack gets the title
        ' tag, the form, the connection string and the chosen values.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MOST FAST MOVING REPORT|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = invtype1
        DispRecord(DispStack, 4) = invtype2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(safn)
        DispRecord(DispStack, 8) = CStr(rrer)
        DispRecord(DispStack, 9) = CStr(invtype)
        DispRecord(DispStack, 10) = cuscode
        DispRecord(DispStack, 11) = partycode

        ' The report receives the same values stored in the stack row, plus the operator and the
        ' print options that are not stored there.
        NK_MOST_FASTMOVINGREPORT(myform, constring, invtype1, invtype2, cdt1, cdt2, safn, rrer, invtype, cuscode, partycode, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' The updated stack position and the record array travel back to the caller through
        ' retval11, which is the return value.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        NK_MOST_FASTMOVINGREPORT_Main = retval11
    End Function
End Class
