' Lists, for each selected company, the parties of account type 1 that had no sale or transfer-out
' of that company's products between p_Dt1 and p_Dt2, grouped by district in myform.MSHFlexGrid1.
' P_TPROD1 holds company codes and P_TPROD2 district numbers as comma-separated text that is
' spliced into IN clauses. qtype picks sales (1), transfer-outs (2) or both (any other value).
' Each company gets a yellow bold name row, then a yellow row per district, one row per party, and
' a count row for each district with more than one party. With LAST_INVOICE = 1, three more
' columns carry each party's earlier invoice figures.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
    Public Sub NK_UN_TRANSACTED_PARTY_g10052019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal LAST_INVOICE As Object, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim cship As Integer
        Dim crowno As Integer
        Dim dctr As String
        Dim sql As String
        Dim ChkMsr As Integer
        Dim InvoiceStr As String
        Dim dctrtp As String
        Dim ictrtp As Integer
        Dim ProcessId As Integer
        Dim JCONN As New ADODB.Connection
        JCONN.Open(constring)
        ' Row 0 is the fixed header and row 1 stays blank, because writing starts at row 2. Each
        ' header or total row written adds one grid row, so Rows stays ahead of crowno.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.fixedRows = 1
        ' There are ten fixed columns, from name through REFBY. INVNO, INVDATE and BALANCE are
        ' added when LAST_INVOICE is 1, matching the header block below.
        If LAST_INVOICE = 1 Then
            myform.MSHFlexGrid1.Cols = 13
        Else
            myform.MSHFlexGrid1.Cols = 10
        End If
        myform.Text = "UNTRANSACTED PARTY"
        myform.Label3.Text = "UNTRANSACTED PARTY FROM : " & Format(cdt1, "dd/MM/yy") & " To:" & Format(cdt2, "dd/MM/yyyy") & " As On:" & Format(Date.Today, "dd/MM/yy")
        Dim rssalegrp As New ADODB.Recordset

        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        cship = 0
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "COMPANY / HQtr / PARTY"
        myform.MSHFlexGrid1.ColWidth(cship) = 3000
        myform.MSHFlexGrid1.ColAlignment(cship) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(cship) = 1

        cship = cship + 1
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "ADDRESS"
        myform.MSHFlexGrid1.ColWidth(cship) = 2000
        myform.MSHFlexGrid1.ColAlignment(cship) = 1

        cship = cship + 1 'CITY
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "CITY"
        myform.MSHFlexGrid1.ColWidth(cship) = 1500
        myform.MSHFlexGrid1.ColAlignment(cship) = 1

        cship = cship + 1
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "PHONE"
        myform.MSHFlexGrid1.ColWidth(cship) = 1500
        myform.MSHFlexGrid1.ColAlignment(cship) = 1

        cship = cship + 1
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "CONTACT PERSON"
        myform.MSHFlexGrid1.ColWidth(cship) = 2000
        myform.MSHFlexGrid1.ColAlignment(cship) = 1

        cship = cship + 1
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "TIN VAT"
        myform.MSHFlexGrid1.ColWidth(cship) = 2000
        myform.MSHFlexGrid1.ColAlignment(cship) = 1

        cship = cship + 1
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "TIN CST"
        myform.MSHFlexGrid1.ColWidth(cship) = 2000
        myform.MSHFlexGrid1.ColAlignment(cship) = 1

        cship = cship + 1
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "SALES MAN"
        myform.MSHFlexGrid1.ColWidth(cship) = 2000
        myform.MSHFlexGrid1.ColAlignment(cship) = 1

        cship = cship + 1
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "PCODE"
        myform.MSHFlexGrid1.ColWidth(cship) = 1500
        myform.MSHFlexGrid1.ColAlignment(cship) = 1

        cship = cship + 1
        myform.MSHFlexGrid1.TextMatrix(0, cship) = "REFBY"
        myform.MSHFlexGrid1.ColWidth(cship) = 2000
        myform.MSHFlexGrid1.ColAlignment(cship) = 1

        cship = cship + 1
        If LAST_INVOICE = 1 Then
            myform.MSHFlexGrid1.TextMatrix(0, cship) = "INVNO"
            myform.MSHFlexGrid1.ColWidth(cship) = 1200
            myform.MSHFlexGrid1.ColAlignment(cship) = 1

            cship = cship + 1
            myform.MSHFlexGrid1.TextMatrix(0, cship) = "INVDATE"
            myform.MSHFlexGrid1.ColWidth(cship) = 1200
            myform.MSHFlexGrid1.ColAlignment(cship) = 1

            cship = cship + 1
            myform.MSHFlexGrid1.TextMatrix(0, cship) = "BALANCE"
            myform.MSHFlexGrid1.ColWidth(cship) = 1200
            myform.MSHFlexGrid1.ColAlignment(cship) = 1

            cship = cship + 1
        End If

        Dim rscomp As New ADODB.Recordset
        Dim rssale As New ADODB.Recordset
        Dim rsinv As New ADODB.Recordset
        ' Any row in msr sets ChkMsr. That later decides whether the salesman name comes from the
        ' MSR table or from another party row whose pcode equals party.msrno.
        sql = "SELECT msr.msrno from msr"
        rscomp.Open(sql, JCONN, CursorTypeEnum.adOpenStatic)
        If rscomp.RecordCount > 0 Then
            ChkMsr = 1
        Else
            ChkMsr = 0
        End If
        rscomp.Close()
        ' Account type 2 rows are the companies, and each one found drives one pass of the loop
        ' below.
        sql = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=2 AND PARTY.PCODE IN(" & P_TPROD1 & ") ORDER BY pname "
        rscomp.Open(sql, JCONN, CursorTypeEnum.adOpenStatic)
        If rscomp.RecordCount > 0 Then
            rscomp.MoveFirst()
            crowno = 2
            Dim rowcnt As Long
            rowcnt = rscomp.RecordCount
            Dim strmsg As String
            strmsg = "UNTRANSACTED PARTY FROM " & CStr(cdt1) & " To " & CStr(cdt2)
            ' The progress display runs only for on-screen output (LetterFormat 0). A True status
            ' from pmsProcessStatus ends the company loop early and keeps the rows already
            ' written.
            If LetterFormat = 0 Then
                ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", strmsg)
            End If
            Do Until rscomp.EOF
                If LetterFormat = 0 Then
                    If pmsProcessStatus(ProcessId, "") = True Then Exit Do
                End If
                ' The company row is written before its parties and takes a grid row of its own.
                myform.MSHFlexGrid1.TextMatrix(crowno, 0) = rscomp.Fields("PNAME").Value
                myform.MSHFlexGrid1.Row = crowno
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                crowno = crowno + 1
                ' rssale is reused for every company, so an open one is closed first.
                If rssale.State = 1 Then
                    rssale.Close()
                End If
                Dim pcodeStr As String
                pcodeStr = rscomp.Fields("PCODE").Value
                ' For qtype 1 and 2, InvoiceStr holds the query text itself, which later sits
                ' inside IN (...) as a subquery. NOT IN over the DISTINCT pcodes keeps parties
                ' with no invoice line for this company's products in the date range. The # marks
                ' make p_Dt1 and p_Dt2 Jet date literals.
                If qtype = 1 Then
                    InvoiceStr = "select party.pcode from party WHERE PARTY.ACCOUNTTYPE=1 AND PARTY.PCODE NOT IN ( select DISTINCT sale.pcode from ((sale LEFT JOIN saledetail ON saledetail.invno=sale.inVNO) LEFT JOIN product ON product.pno1=saledetail.pno1) WHERE product.company IN(" & pcodeStr & ") AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#) "
                ElseIf qtype = 2 Then
                    InvoiceStr = "select party.pcode from party WHERE PARTY.ACCOUNTTYPE=1 AND PARTY.PCODE NOT IN ( select DISTINCT TRANSFEROUT.pcode from ((TRANSFEROUT LEFT JOIN TRANSFEROUTdetail ON TRANSFEROUTdetail.invno=TRANSFEROUT.inVNO) LEFT JOIN product ON product.pno1=TRANSFEROUTdetail.pno1) WHERE product.company IN(" & pcodeStr & ") AND TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#) "
                Else
                    ' For both kinds the query runs here and its codes are joined with commas, so
                    ' parties 4, 9 and 12 give "4,9,12". A party must be missing from both the
                    ' sale list and the transfer-out list to be kept.
                    sql = "select party.pcode from party WHERE PARTY.ACCOUNTTYPE=1 AND PARTY.PCODE NOT IN ( select DISTINCT sale.pcode from ((sale LEFT JOIN saledetail ON saledetail.invno=sale.inVNO) LEFT JOIN product ON product.pno1=saledetail.pno1) WHERE product.company IN(" & pcodeStr & ") AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#) AND PARTY.PCODE NOT IN ( select DISTINCT TRANSFEROUT.pcode from ((TRANSFEROUT LEFT JOIN TRANSFEROUTdetail ON TRANSFEROUTdetail.invno=TRANSFEROUT.inVNO) LEFT JOIN product ON product.pno1=TRANSFEROUTdetail.pno1) WHERE product.company IN(" & pcodeStr & ") AND TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#) "
                    rssalegrp.Open(sql, JCONN, CursorTypeEnum.adOpenStatic)
                    If rssalegrp.RecordCount > 0 Then
                        rssalegrp.MoveFirst()
                        InvoiceStr = ""
                        Do While Not rssalegrp.EOF
                            If InvoiceStr = "" Then
                                InvoiceStr = rssalegrp.Fields("PCODE").Value
                            Else
                                InvoiceStr = InvoiceStr & "," & rssalegrp.Fields("PCODE").Value
                            End If
                            rssalegrp.MoveNext()
                        Loop
                    Else
                        ' With no untransacted party, the query text becomes the IN subquery
                        ' instead. It returns the same empty set, so no party rows appear for this
                        ' company.
                        InvoiceStr = sql
                    End If
                    rssalegrp.Close()
                End If
                ' Both variants return the same columns, with the salesman name aliased as
                ' salesperson. They sort by district name, then party name, which the district
                ' grouping below relies on.
                If ChkMsr = 1 Then
                    sql = "select party.pname,party.pcode, party.prefby,party.address1,party.address2,party.phone1,party.phone2,party.contactperson,party.city,party.prefby,party.bstno,party.cstno,district.districtname,MSR.MSRname as salesperson from (party left join district on district.districtno=party.partydistrict) left join MSR on MSR.MSRNO=party.msrno WHERE PARTY.PCODE IN (" & InvoiceStr & ") AND PARTY.PARTYDISTRICT IN (" & P_TPROD2 & ") ORDER BY DISTRICT.DISTRICTNAME, PARTY.PNAME"
                Else
                    sql = "select party.pname,party.pcode, party.prefby,party.address1,party.address2,party.phone1,party.phone2,party.contactperson,party.city,party.prefby,party.bstno,party.cstno,district.districtname,PARTY1.Pname as salesperson from (party left join district on district.districtno=party.partydistrict) left join PARTY AS PARTY1 on PARTY1.PCODE=party.msrno WHERE PARTY.PCODE IN (" & InvoiceStr & ") AND PARTY.PARTYDISTRICT IN (" & P_TPROD2 & ") ORDER BY DISTRICT.DISTRICTNAME, PARTY.PNAME"
                End If
                rssale.Open(sql, JCONN, CursorTypeEnum.adOpenStatic)
                If rssale.RecordCount > 0 Then
                    rssale.MoveFirst()
                    ' Rows are added up front for every party, while district header and total
                    ' rows add their own rows as they are written.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + Val(rssale.RecordCount)
                    Do Until rssale.EOF
                        cship = 0
                        dctr = rssale.Fields("districtname").Value
                        ' A change of district name closes the previous district. Its count row is
                        ' written only when it held more than one party, so a district with a
                        ' single party gets no TOTAL row.
                        If dctr <> dctrtp Then
                            If ictrtp > 1 Then
                                myform.MSHFlexGrid1.TextMatrix(crowno, 0) = "TOTAL : " & Val(ictrtp)
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                crowno = crowno + 1
                            End If
                            ictrtp = 0
                            myform.MSHFlexGrid1.TextMatrix(crowno, 0) = rssale.Fields("districtname").Value
                            myform.MSHFlexGrid1.Row = crowno
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            crowno = crowno + 1
                        End If
                        dctrtp = rssale.Fields("districtname").Value
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("PNAME").Value
                        cship = cship + 1
                        ' address1 and address2, like phone1 and phone2 below, are joined with no
                        ' separator.
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("address1").Value & rssale.Fields("address2").Value
                        cship = cship + 1
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("CITY").Value
                        cship = cship + 1
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("PHONE1").Value & rssale.Fields("PHONE2").Value
                        cship = cship + 1
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("CONTACTPERSON").Value
                        cship = cship + 1
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("BSTNO").Value
                        cship = cship + 1
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("CSTNO").Value
                        cship = cship + 1
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("salesperson").Value
                        cship = cship + 1
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("PCODE").Value
                        cship = cship + 1
                        myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rssale.Fields("prefby").Value
                        cship = cship + 1
                        ' ictrtp counts the parties in the current district and feeds its TOTAL
                        ' row.
                        ictrtp = ictrtp + 1
                        ' The extra columns are filled only when LAST_INVOICE is 1, so only then
                        ' does cship move past column 9.
                        If LAST_INVOICE = 1 Then
                            ' LAST takes invno and invdate from the last row Jet returns among
                            ' this party's sales dated before p_Dt1 for this company's products.
                            ' amt sums all of those lines, not just the last invoice.
                            sql = "SELECT LAST (SALE.INVNO) AS INVNO, LAST(SALE.INVDATE) AS INVDATE, sum(saledetail.amount) as amt FROM (SALE left join saledetail on saledetail.invno=sale.invno)left join product on product.pno1=saledetail.pno1 WHERE SALE.PCODE =" & rssale.Fields("PCODE").Value & " and sale.invdate < # " & p_Dt1 & "# and product.company in (" & pcodeStr & ")  "
                            rsinv.Open(sql, JCONN, CursorTypeEnum.adOpenStatic)
                            ' Without GROUP BY the aggregate yields one row even when there is no
                            ' earlier sale, in which case its fields come back Null.
                            If rsinv.RecordCount > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(crowno, cship) = rsinv.Fields("INVNO").Value
                                cship = cship + 1
                                myform.MSHFlexGrid1.TextMatrix(crowno, cship) = Format(rsinv.Fields("INVDATE").Value, "dd/MM/yy")
                                cship = cship + 1
                                myform.MSHFlexGrid1.TextMatrix(crowno, cship) = Format(rsinv.Fields("amt").Value, "######0.00")
                                cship = cship + 1
                            End If
                            rsinv.Close()
                        End If
                        crowno = crowno + 1
                        rssale.MoveNext()
                    Loop
                    ' The last district of each company gets its count row here. ictrtp is then
                    ' reset, so the next company starts counting from zero.
                    If ictrtp > 1 Then
                        myform.MSHFlexGrid1.TextMatrix(crowno, 0) = "TOTAL : " & Val(ictrtp)
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        crowno = crowno + 1
                    End If
                    ictrtp = 0
                End If
                rssale.Close()
                rscomp.MoveNext()
            Loop
        End If
        rscomp.Close()

        ' pmsCloseProcess is also reached when no process was started, and ProcessId is then still
        ' 0.
        pmsCloseProcess(ProcessId)

        If JCONN.State = 1 Then JCONN.Close()
    End Sub
End Class
