' Builds the selection step of a multi-year supplier, company and product report over purchase and
' transfer-in records, then runs the report. It settles the date range, either from the company
' year or through a date dialog. It then hands four pick lists to Sk_LoadCusparty: suppliers,
' products, a two-way purchase/transfer choice, and companies. The ticks on SK_FrmCusparty's grids
' become comma-separated code lists and a type number. These values are stored as a new entry in
' DispRecord, passed to SupplierProductByPurchaseMULTI, and returned with DispStack in retval11.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Partial Public Class EvneVex

    Function SupplierProductByPurchaseMULTI_Main(ByVal myform As System.Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")

        ' Any failing statement is skipped and execution goes on, so a failed query or a missing
        ' grid cell does not stop the function; later steps then run on whatever values were left.
        On Error Resume Next

        Dim obclsPmsErrorLog As New clsPmsErrorLog
        Dim TcnSk1 As New ADODB.Connection
        Dim Sk_temp1 As String = Nothing
        Dim sk_sqli As Object = Nothing
        Dim sk_sqli1 As Object = Nothing
        Dim sk_sqli2 As Object = Nothing
        Dim sk_sqli3 As Object = Nothing
        Dim sk_sqli4 As Object
        Dim Sk_tempaa1 As Date
        Dim sk_sqli5 As Object = Nothing
        Dim sk_sqli7 As Object = Nothing
        Dim sk_sqli8 As Object = Nothing
        Dim sk_sqli9 As Object = Nothing
        Dim sk_sqli10 As Object = Nothing
        Dim sk_sqli14 As Object = Nothing
        Dim sk_sqli15 As Object = Nothing
        Dim sk_sqli16 As Object = Nothing
        Dim sk_sqli17 As Object = Nothing
        Dim sk_sqli18 As Object = Nothing
        Dim sk_sqli19 As String
        Dim sk_sqli20 As String = Nothing
        Dim sk_sqli21 As String
        Dim sk_sqli22 As Object = Nothing
        Dim strSql As Object
        Dim sk_temp4 As Object = Nothing
        Dim sk_temp5 As Object = Nothing
        Dim sk_sqli28 As Object = Nothing
        Dim sk_temp11 As String
        Dim sk_type As Object

        TcnSk1.Open(constring)

        ' Empties the caller's grid and captions before a new selection, so an early exit leaves a
        ' blank form rather than the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        'FOR DATE
        If UseReportDateUniv = False Then
            Dim objRsCmp As New ADODB.Recordset
            strSql = "SELECT yearfrom, yearto,prefix From company"
            objRsCmp.Open(strSql, TcnSk1, CursorTypeEnum.adOpenStatic)
            ' A date equal to the bare midnight value, which an unassigned Date holds, counts as
            ' missing, just as a non-date does; both range ends are then taken from the company's
            ' yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = objRsCmp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = objRsCmp.Fields("yearto").Value
                cdt1.AddDays(1)
                'DateDetail
                Sk_tempaa1 = objRsCmp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            objRsCmp.Close()

            'CALL DATE DIALOG
            If Sk_CallDateDialog(constring, 0) = 5 Then TcnSk1.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then TcnSk1.Close() : Exit Function
            End If
        End If
        ' Both ends are formatted month first because they are placed between # marks as date
        ' literals in every query string below.
        sk_sqli19 = Format(cdt1, "MM/dd/yyyy")
        sk_sqli21 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        'SELECT SUPPLIER
        strSql = "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN PURCHASE ON PURCHASE.pcode=party.pcode WHERE  PURCHASE.SDATE between # " & sk_sqli19 & "# and # " & sk_sqli21 & "# " & " UNION " & _
         "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN TRANSFERIN ON TRANSFERIN.pcode=party.pcode WHERE  transferin.sdate between # " & sk_sqli19 & "# and # " & sk_sqli21 & "# " & " ORDER BY PNAME"


        ' Each list takes a query, a two-column header, column widths and per-column flags, each
        ' as a comma-separated pair matching the query's name and code columns.
        sk_sqli = "SELECT SUPPLIER," & " PCODE"
        sk_sqli1 = "3500" & "," & "1500"
        sk_sqli2 = "1" & "," & "1"


        'SELECT PRODUCT FROM PURCHASE AND TRANSFERIN
        sk_sqli3 = "SELECT DISTINCT product.pname, product.pno1 FROM ((PRODUCT RIGHT JOIN purchasedetail ON purchasedetail.pno1=product.pno1)RIGHT JOIN purchase ON PURCHASE.sno=purchasedetail.sno) WHERE PURCHASE.SDATE between # " & sk_sqli19 & "# and # " & sk_sqli21 & "# " & " UNION " & _
            "SELECT DISTINCT product.pname, product.pno1 FROM ((PRODUCT RIGHT JOIN TRANSFERINdetail ON TRANSFERINdetail.pno1=product.pno1)RIGHT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno)WHERE TRANSFERIN.sdate between # " & sk_sqli19 & "# and # " & sk_sqli21 & "# ORDER BY product.pname"

        sk_sqli4 = "SELECT PRODUCT NAME," & " PNO1"
        sk_sqli5 = "3500" & "," & "1500"
        Sk_temp1 = "1" & "," & "1"


        'SELECT PURCHASE OR TRANSFERIN
        sk_sqli7 = "|SL|PURCHASE, TRANSFERIN"


        'SELECT PURCHASE TYPE 
        sk_sqli8 = "SELECT PURCHASE TYPE"
        sk_sqli9 = "2000"
        sk_sqli10 = "1"

        'SELECT COMPANY
        sk_sqli14 = "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN product ON product.company=party.pcode WHERE party.accounttype=2 ORDER BY PARTY.PNAME"

        sk_sqli15 = "SELECT COMPANY," & " PCODE"
        sk_sqli16 = "3500" & "," & "1500"
        sk_sqli17 = "1" & "," & "1"

        sk_temp11 = "Supplier Product Company For Selection"


        ' The connection TcnSk1 is passed once per list, so it must stay open until this call
        ' returns; the selections are then read back from SK_FrmCusparty's grids.
        Call Sk_ModCusparty.Sk_LoadCusparty(strSql, 0, sk_sqli, sk_sqli1, sk_sqli2, 1, TcnSk1, 0, "", "", sk_sqli3, 0, sk_sqli4, sk_sqli5, Sk_temp1, 1, TcnSk1, sk_sqli7, 1, sk_sqli8, sk_sqli9, sk_sqli10, 1, TcnSk1, sk_sqli14, 0, sk_sqli15, sk_sqli16, sk_sqli17, 1, TcnSk1, "", 0, 0, 0, 0, 0, 0, 0, False, sk_temp11, "", "", False)

        ' A ticked reject box on the selection form cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then TcnSk1.Close() : Exit Function


        Dim test_vr As Object
        Dim abc2 As Object = 0
        ' A row count of 1 means the grid holds only its header row, so there is nothing to pick
        ' from and the report is cancelled.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            TcnSk1.Close() : Exit Function
        End If
        For test_vr = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Column 1 holds the tick (1) and column 3 the code; ticked codes are joined with
            ' commas. For example, ticks on rows 1 and 3 holding S01 and S07 give "S01,S07", and
            ' abc2 becomes 2.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(test_vr, 1) = 1 Then
                If sk_sqli20 = "" Then
                    sk_sqli20 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(test_vr, 3)
                Else
                    sk_sqli20 = sk_sqli20 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(test_vr, 3)
                End If
                sk_sqli28 = sk_sqli28 + 1
                abc2 = abc2 + 1
            End If
        Next

        ' When nothing is ticked, every listed row is taken, so an empty choice means all entries
        ' rather than none.
        If abc2 = 0 Then
            For test_vr = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If sk_sqli20 = "" Then
                    sk_sqli20 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(test_vr, 3)
                Else
                    sk_sqli20 = sk_sqli20 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(test_vr, 3)
                End If
                sk_sqli28 = sk_sqli28 + 1
            Next
        End If
        If sk_sqli20 = "" Then TcnSk1.Close() : Exit Function

        Dim abc3 As Object = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            TcnSk1.Close() : Exit Function
        End If
        For test_vr = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            ' The same tick-and-collect rule as the first grid is applied to MSHFlexGrid2. An
            ' unassigned Object compares equal to "" here, so the first code starts the list
            ' without a leading comma.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(test_vr, 1) = 1 Then
                If sk_sqli22 = "" Then
                    sk_sqli22 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(test_vr, 3)
                Else
                    sk_sqli22 = sk_sqli22 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(test_vr, 3)
                End If
                sk_sqli28 = sk_sqli28 + 1
                abc3 = abc3 + 1
            End If
        Next

        ' With no ticks on MSHFlexGrid2, all its codes are used.
        If abc3 = 0 Then
            For test_vr = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If sk_sqli22 = "" Then
                    sk_sqli22 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(test_vr, 3)
                Else
                    sk_sqli22 = sk_sqli22 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(test_vr, 3)
                End If
                sk_sqli28 = sk_sqli28 + 1
            Next
        End If
        If sk_sqli22 = "" Then TcnSk1.Close() : Exit Function

        Dim abc4 As Object = 0
        If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
            TcnSk1.Close() : Exit Function
        End If
        ' MSHFlexGrid4 is collected the same way. Its empty result is only checked after the form
        ' has been closed.
        For test_vr = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(test_vr, 1) = 1 Then
                If sk_sqli18 = "" Then
                    sk_sqli18 = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(test_vr, 3)
                Else
                    sk_sqli18 = sk_sqli18 & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(test_vr, 3)
                End If
                sk_sqli28 = sk_sqli28 + 1
                abc4 = abc4 + 1
            End If
        Next

        If abc4 = 0 Then
            For test_vr = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If sk_sqli18 = "" Then
                    sk_sqli18 = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(test_vr, 3)
                Else
                    sk_sqli18 = sk_sqli18 & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(test_vr, 3)
                End If
                sk_sqli28 = sk_sqli28 + 1
            Next
        End If

        ' Both rows ticked or both unticked give type 1, only the first row gives 2, and only the
        ' second gives 3; at least one of these cases always applies when the cells read 0 or 1.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
            sk_type = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                sk_type = 2
            Else
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                    sk_type = 3
                End If
            End If
        End If


        ' The form is closed only after every grid has been read, since all selections come from
        ' its controls.
        SK_FrmCusparty.Close()

        If sk_sqli18 = "" Then TcnSk1.Close() : Exit Function

        TcnSk1.Close()

        ' A new stack entry is pushed; its row keeps the report title with a "|PMS|5" suffix and
        ' the same values that are passed to SupplierProductByPurchaseMULTI, in the order of its
        ' arguments.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Multi Year Supplier Company Wise Product" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sk_sqli19
        DispRecord(DispStack, 4) = sk_sqli21
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = sk_sqli20
        DispRecord(DispStack, 8) = CStr(sk_sqli22)
        DispRecord(DispStack, 9) = CStr(sk_type)
        DispRecord(DispStack, 10) = CStr(sk_sqli18)
        DispRecord(DispStack, 11) = CStr(Sk_tempaa1)
        DispRecord(DispStack, 12) = D_pwd
        DispRecord(DispStack, 13) = WArea1

        ' LoginOperator is passed to the report but is not kept in the stack row; sk_temp4 and
        ' sk_temp5 are passed as unassigned values.
        Call SupplierProductByPurchaseMULTI(myform, constring, sk_sqli19, sk_sqli21, cdt1, cdt2, sk_sqli20, sk_sqli22, sk_type, sk_sqli18, Sk_tempaa1, D_pwd, WArea1, LoginOperator, sk_temp4, sk_temp5)

        ' retval11 is cleared and refilled on each run, so the caller reads the updated stack
        ' depth under key "1" and the record array under key "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class
