' For each selected company, lists the customer parties in the chosen districts that have no sale
' of that company's products between the two dates, grouped by district on the form's
' MSHFlexGrid1. An outer recordset walks the companies. For each company, an anti-join query finds
' the untransacted customers, and an optional third query per customer fetches its last invoice
' and sales total from before the period. The row index q and the per-district counter eb carry
' state across these nested loops, and the grid's Rows count is grown before each row is written.
' Errors are ignored throughout except right after the company query opens. A progress window,
' shown only when LetterFormat is 0, is polled once per company.
Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' P_TPROD1 is spliced into IN() as a list of company pcodes, and P_TPROD2 as a list of
    ''' district numbers. p_Dt1 and p_Dt2 go between # delimiters. LAST_INVOICE 1 adds three invoice
    ''' columns, and a non-zero LetterFormat hides the form and skips the progress window.
    ''' </summary>
    Sub NK_UN_TRANSACTED_PARTY(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal LAST_INVOICE As Object, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' TO GET THE UNTRANSACTED PARTIES '
        On Error Resume Next
        Dim myerrorlog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        Dim q, cnt, j, starti As Integer
        Dim J_Party, temp_S, sema, strsql, Dis, Dis1 As String
        Dim N_party, N_Dis As String
        Dim ab As Long
        Dim eb As Integer = 0
        Dim wb As Integer = 0
        Dim ProcessId As Integer
        Dim Counts As Integer
        Dim rs, rs1, rs2, rs3 As New ADODB.Recordset

        'Setting The Controls.
        myform.MSHFlexGrid1.Rows = 3
        ' Row 0 is the fixed header. Row 1 stays empty because data writing starts at q = 2.
        myform.MSHFlexGrid1.fixedRows = 1
        ' The column count must match the headers written below: 10 base columns, plus INVNO,
        ' INVDATE and BALANCE when LAST_INVOICE is 1.
        If LAST_INVOICE = 1 Then myform.MSHFlexGrid1.set_Cols(13) Else myform.MSHFlexGrid1.set_Cols(10)
        myform.Text = "UNTRANSACTED PARTY"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "UNTRANSACTED PARTY FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On " & Format(Date.Today, "dd/MM/yy")

        'Display UNTRANSACTED1 on the screen.
        If LetterFormat = 0 Then myform.Show() Else myform.Hide()

        'Inserting The Column Name & setting its propaty.
        q = 0
        ' q serves as the running column index for the headers, ending at 10 or 13. It is later
        ' reset to 2 and reused as the row index.
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "COMPANY / HQtr / PARTY")
        myform.MSHFlexGrid1.set_ColWidth(q, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)

        q = q + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "ADDRESS")
        myform.MSHFlexGrid1.set_ColWidth(q, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)

        q = q + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "CITY")
        myform.MSHFlexGrid1.set_ColWidth(q, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)

        q = q + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "PHONE")
        myform.MSHFlexGrid1.set_ColWidth(q, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)

        q = q + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "CONTACT PERSON")
        myform.MSHFlexGrid1.set_ColWidth(q, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)

        q = q + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "TIN VAT")
        myform.MSHFlexGrid1.set_ColWidth(q, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)

        q = q + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "TIN CST")
        myform.MSHFlexGrid1.set_ColWidth(q, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)

        q = q + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "SALES MAN")
        myform.MSHFlexGrid1.set_ColWidth(q, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)

        q = q + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "PCODE")
        myform.MSHFlexGrid1.set_ColWidth(q, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)

        q = q + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, q, "REFBY")
        myform.MSHFlexGrid1.set_ColWidth(q, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(q, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)
        q = q + 1

        If LAST_INVOICE = 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, q, "INVNO")
            myform.MSHFlexGrid1.set_ColWidth(q, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(q, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)
            q = q + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, q, "INVDATE")
            myform.MSHFlexGrid1.set_ColWidth(q, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(q, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)
            q = q + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, q, "BALANCE")
            myform.MSHFlexGrid1.set_ColWidth(q, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(q, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(q, 1)
            q = q + 1
        End If

        '!!!!!!!!!!!!!!!!!!!! INSERTING IN THE GRID STARTS HERE !!!!!!!!!!!!!!!!!!!!!!!!!!

        'Checking whether any sales person (MSR) exists.
        strsql = "SELECT msr.msrno from msr"
        ' This sets Counts to 1 when the MSR table has any row. Counts then decides where each
        ' customer's salesperson name is read from in the per-company query.
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(strsql, conn, CursorTypeEnum.adOpenStatic)
        If rs1.RecordCount > 0 Then Counts = 1 Else Counts = 0
        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then
                rs1.Close()
            End If
            rs1 = Nothing
        End If

        'Preparing the SQL for product 1 For this we can remove or add the company with company field of product.
        strsql = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=2 AND PARTY.PCODE IN(" & P_TPROD1 & ") ORDER BY pname "
        ' The companies are PARTY rows with accounttype 2 whose pcode is in P_TPROD1, sorted by
        ' name. Each one heads its own block of results.
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(strsql, conn, CursorTypeEnum.adOpenStatic)
        ' This is the only explicit error check. If the company query fails to open, the message
        ' is shown and the connection is closed before leaving.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If conn.State = 1 Then conn.Close()
            Exit Sub
        End If

        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
            q = 2
            ab = rs1.RecordCount

            Dim Str As String = "Untransacted Party From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' The progress window is opened only for on-screen output; its ProcessId is used both
            ' for polling and for closing it at the end.
            If LetterFormat = 0 Then ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", Str)

            While Not rs1.EOF
                If LetterFormat = 0 Then
                    ' A true result from pmsProcessStatus ends the report at once. The recordsets,
                    ' progress window and connection are closed, and the user log is not written.
                    If pmsProcessStatus(ProcessId, "") Then
                        rs1.Close()
                        If rs2.State = 1 Then rs2.Close()
                        pmsCloseProcess(ProcessId)
                        conn.Close()
                        Exit Sub
                    End If
                End If
                ' The company name becomes a bold yellow heading row. Rows is grown before q
                ' advances so that the next write has a row to land in.
                myform.MSHFlexGrid1.set_TextMatrix(q, 0, rs1.Fields("PNAME").Value)

                myform.MSHFlexGrid1.Row = q
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                q = q + 1
                ' rs2 is reused for every company, so it must be closed before it is opened again.
                If rs2.State = 1 Then rs2.Close()
                ' The company's pcode becomes the product.company filter, so the query below
                ' compares product.company with company party codes.
                temp_S = rs1.Fields("PCODE").Value
                If Counts = 1 Then
                    ' The inner query RES collects parties in the chosen districts that have at
                    ' least one sale line of this company's products dated in the range. The outer
                    ' RIGHT JOIN back to PARTY, filtered on res.pcode IS NULL, keeps only
                    ' accounttype 1 parties in those districts that are absent from RES. The
                    ' salesperson name comes from MSR.MSRname via party.msrno. Ordering by
                    ' district then name is what the district grouping below depends on.
                    strsql = "select  party.pname,party.pcode,party.address1,party.address2,party.phone1,party.phone2,party.contactperson,party.city,party.prefby,party.bstno,party.cstno,district.districtname,MSR.MSRname as salesperson from (((select distinct party.pname,party.pcode, party.prefby,party.address1,party.address2,party.phone1,party.phone2,party.contactperson,party.city,party.prefby,party.bstno,party.cstno,district.districtname,PARTY1.Pname as salesperson from ((((party left join district on district.districtno=party.partydistrict) left join PARTY AS PARTY1 on PARTY1.PCODE=party.msrno)left join sale on party.pcode=sale.pcode) LEFT JOIN saledetail ON saledetail.invno=sale.inVNO) LEFT JOIN product ON product.pno1=saledetail.pno1 where   product.company IN(" & temp_S & ") AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PARTY.PARTYDISTRICT IN (" & P_TPROD2 & ")) " & _
                          " RES right join party on RES.pcode = party.pcode) left join district on district.districtno=party.partydistrict) left join MSR on MSR.MSRNO=party.msrno where res.pcode is null and  PARTY.PARTYDISTRICT IN (" & P_TPROD2 & ") and party.accounttype=1 ORDER BY DISTRICT.DISTRICTNAME, PARTY.PNAME"
                Else
                    ' Without MSR rows, the salesperson name is taken from the PARTY row whose
                    ' PCODE equals party.msrno; otherwise this query matches the one above.
                    strsql = "select  party.pname,party.pcode,party.address1,party.address2,party.phone1,party.phone2,party.contactperson,party.city,party.prefby,party.bstno,party.cstno,district.districtname,PARTY1.Pname as salesperson" & _
                    " from (((select distinct party.pname,party.pcode, party.prefby,party.address1,party.address2,party.phone1,party.phone2,party.contactperson,party.city,party.prefby,party.bstno,party.cstno,district.districtname,PARTY1.Pname as salesperson from ((((party left join district on district.districtno=party.partydistrict) left join PARTY AS PARTY1 on PARTY1.PCODE=party.msrno)left join sale on party.pcode=sale.pcode) LEFT JOIN saledetail ON saledetail.invno=sale.inVNO) LEFT JOIN product ON product.pno1=saledetail.pno1 where   product.company IN(" & temp_S & ") AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PARTY.PARTYDISTRICT IN (" & P_TPROD2 & ") ORDER BY DISTRICT.DISTRICTNAME, PARTY.PNAME) " & _
                    " RES right join party on RES.pcode = party.pcode) left join district on district.districtno=party.partydistrict) left join PARTY AS PARTY1 on PARTY1.PCODE=party.msrno where res.pcode is null and  PARTY.PARTYDISTRICT IN (" & P_TPROD2 & ") and party.accounttype=1 ORDER BY  DISTRICT.DISTRICTNAME, PARTY.PNAME"
                End If
                rs2.Open(strsql, conn, CursorTypeEnum.adOpenStatic)

                'INSERTING party name UNDER THE (Group Title).
                If rs2.RecordCount > 0 Then
                    ' Dis1 is reset for each company, so the first customer always opens a
                    ' district heading.
                    rs2.MoveFirst()
                    Dis1 = Nothing

                    ' Rows is grown by one per customer in advance; each district heading and each
                    ' total row adds one more as it is written.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + Val(rs2.RecordCount)
                    While Not rs2.EOF
                        wb = 0
                        Dis = rs2.Fields("districtname").Value
                        ' A change of district closes the previous group. For example, with 3
                        ' customers in district A and 1 in district B, the rows are: A heading, 3
                        ' names, "TOTAL : 3", B heading, 1 name, and no total for B.
                        If Dis <> Dis1 Then
                            ' A district total is written only when the district has more than one
                            ' customer.
                            If eb > 1 Then
                                myform.MSHFlexGrid1.Row = q
                                myform.MSHFlexGrid1.col = 0
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(q, 0, "TOTAL : " & Val(eb))
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                q = q + 1
                            End If
                            eb = 0
                            myform.MSHFlexGrid1.set_TextMatrix(q, 0, rs2.Fields("districtname").Value)
                            myform.MSHFlexGrid1.Row = q
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            q = q + 1
                        End If
                        Dis1 = rs2.Fields("districtname").Value

                        ' wb is reset to 0 for each customer and walks the columns in header
                        ' order. address1 and address2, like phone1 and phone2, are joined with no
                        ' separator.
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("PNAME").Value)
                        wb = wb + 1
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("address1").Value & rs2.Fields("address2").Value)
                        wb = wb + 1
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("CITY").Value)
                        wb = wb + 1
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("PHONE1").Value & rs2.Fields("PHONE2").Value)
                        wb = wb + 1
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("CONTACTPERSON").Value)
                        wb = wb + 1
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("BSTNO").Value)
                        wb = wb + 1
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("CSTNO").Value)
                        wb = wb + 1
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("salesperson").Value)
                        wb = wb + 1
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("PCODE").Value)
                        wb = wb + 1
                        myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs2.Fields("prefby").Value)
                        wb = wb + 1
                        ' eb counts the customer rows in the current district for its total line.
                        eb = eb + 1
                        If LAST_INVOICE = 1 Then
                            ' This query covers sales strictly before p_Dt1 for this company's
                            ' products, with PCODE spliced unquoted as a number. Having no GROUP
                            ' BY, it returns one row even when the party has no earlier sale; a
                            ' Null INVNO then prints blank, since DBNull.ToString gives an empty
                            ' string. BALANCE receives SUM(saledetail.amount) of those earlier
                            ' sales.
                            strsql = "SELECT LAST (SALE.INVNO) AS INVNO, LAST(SALE.INVDATE) AS INVDATE, sum(saledetail.amount) as amt FROM (SALE left join saledetail on saledetail.invno=sale.invno)left join product on product.pno1=saledetail.pno1 WHERE SALE.PCODE =" & rs2.Fields("PCODE").Value & " and sale.invdate < # " & p_Dt1 & "# and product.company in (" & temp_S & ")  "
                            rs3 = Nothing
                            ' A fresh recordset is created for each customer and released after
                            ' use.
                            rs3 = New Recordset
                            rs3.Open(strsql, conn, CursorTypeEnum.adOpenStatic)
                            If rs3.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(q, wb, rs3.Fields("INVNO").Value.ToString)
                                wb = wb + 1
                                If Not IsDBNull(rs3.Fields("INVDATE").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(q, wb, Format(CDate(rs3.Fields("INVDATE").Value), "dd/MM/yy"))
                                    wb = wb + 1
                                End If
                                If Not IsDBNull(rs3.Fields("amt").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(q, wb, Format(rs3.Fields("amt").Value, "######0.00"))
                                    wb = wb + 1
                                End If
                            End If

                            If Not IsNothing(rs3) Then
                                If rs3.State = 1 Then
                                    rs3.Close()
                                End If
                                rs3 = Nothing
                            End If
                        End If
                        ' q advances exactly one row per customer, whether or not the invoice
                        ' columns were filled.
                        q = q + 1
                        rs2.MoveNext()
                    End While
                    ' After the last customer, the total for the final district is written if it
                    ' has more than one party. eb is then reset so the next company starts
                    ' counting from zero.
                    If eb > 1 Then
                        myform.MSHFlexGrid1.Row = q
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(q, 0, "TOTAL : " & Val(eb))
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        q = q + 1
                    End If
                    eb = 0
                End If
                rs2.Close()
                rs1.MoveNext()
            End While
        End If

        ' The company recordset is closed only after every company block has been written.
        rs1.Close()
        'Writing in user log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        'CLOSING PROCESS FORM.
        pmsCloseProcess(ProcessId)
        conn.Close()
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        rs = Nothing

        ' A full garbage collection runs after the references are dropped, so the released ADODB
        ' COM objects can be finalized now rather than at a later collection.
        GC.Collect()
    End Sub
End Class
