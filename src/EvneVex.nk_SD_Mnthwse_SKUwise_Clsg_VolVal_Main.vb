' Prepares and launches a report of product closing volume and value by month. It settles the date
' range from the arguments, the company year or a date dialog, and offers products dealt in within
' that range on a selection form. It turns the form's choices into a mode code and a
' comma-separated product list. It records every argument on the caller's display stack and calls
' nk_SD_Mnthwse_SKUwise_Clsg_VolVal to fill myform. The stack index and the record array come back
' to the caller.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
    
    Function nk_SD_Mnthwse_SKUwise_Clsg_VolVal_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed query or grid read leaves
        ' its variables at their earlier or default values.
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim j, strcp, str1, str12, str11, level, s_len1, s_name1, strhead As String
        Dim l2, i As Integer
        Dim total As String
        Dim relogic As Integer
        Dim objadocn1 As New ADODB.Connection
        Dim CPYR As Date
        Dim minyr As Double
        objadocn1.Open(constring)
        ' The output grid and captions are emptied first, so a cancelled run leaves no stale rows.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.text = ""
        myform.text = ""
        ' cdt1 and cdt2 are not local, so the settled range stays visible to other members of the
        ' class.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim adocmp1 As New ADODB.Recordset
            Dim sSQLcmp1 As String
            sSQLcmp1 = "SELECT yearfrom, yearto,prefix From company"
            adocmp1.Open(sSQLcmp1, objadocn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' If either date is missing or equals the bare midnight value, the company table's
            ' yearfrom and yearto take their place.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = adocmp1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = adocmp1.Fields("yearto").Value
                cdt1.AddDays(1)
                CPYR = adocmp1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            adocmp1.Close()
            ' A dialog result of 5 closes the connection and ends the report with nothing
            ' returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then objadocn1.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then objadocn1.Close() : Exit Function
            End If
        End If
        Dim cdt11, cdt22 As String
        ' The MM/dd/yyyy text sits between # delimiters in the SQL below, where date literals are
        ' read month first.
        cdt11 = Format(cdt1, "MM/dd/yyyy")
        cdt22 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        strcp = "|SL| PURCHASE,TRANSFERIN"
        level = "1"
        j = "3000"
        str1 = "SELECT SALE TYPE"
        
        ' The UNION query lists each product found in purchases, transfers in, company orders,
        ' sales or transfers out dated within the range. The WHERE on the header date drops
        ' products with no such document, UNION removes repeats, and the list is sorted by name.
        str12 = " SELECT DISTINCT product.pname,product.pno1 FROM " & _
            "((product LEFT JOIN PURCHASEdetail ON PURCHASEdetail.pno1=product.pno1)" & _
            "LEFT JOIN PURCHASE ON PURCHASE.SNO=PURCHASEdetail.SNO) WHERE PURCHASE.SDATE between # " & _
            cdt11 & "# and # " & cdt22 & "#   UNION SELECT DISTINCT product.pname,product.pno1 FROM " & _
            "((product LEFT JOIN TRANSFERINdetail ON TRANSFERINdetail.pno1=product.pno1)" & _
            "LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno) WHERE TRANSFERin.sdate between # " & _
            cdt11 & "# and # " & cdt22 & "#  union " & _
            "SELECT DISTINCT product.pname, product.pno1 FROM " & _
            "(product LEFT JOIN companyorderdetail ON companyorderdetail.pno1=product.pno1) LEFT JOIN companyorder ON companyorder.sno=companyorderdetail.sno " & _
            "WHERE companyorder.DATE between # " & cdt11 & "# and # " & cdt22 & "#" & _
            " union SELECT DISTINCT product.pname, product.pno1 FROM" & _
            " (product LEFT JOIN saledetail ON saledetail.pno1=product.pno1) LEFT JOIN sale ON sale.invno=saledetail.invno" & _
            " WHERE sale.invDATE between # " & cdt11 & "# and # " & cdt22 & "# union " & _
            "SELECT DISTINCT product.pname, product.pno1 FROM" & _
            " (product LEFT JOIN transferoutdetail ON transferoutdetail.pno1=product.pno1) LEFT JOIN transferout ON transferout.invno=transferoutdetail.invno" & _
            " WHERE transferout.invDATE between # " & cdt11 & "# and # " & cdt22 & "# ORDER BY PRODUCT.PNAME"
        
        ' Each comma-separated setting has two entries, one per selected column (pname, pno1).
        str11 = "1,1"

        s_len1 = "3000,1000"

        s_name1 = "PRODUCT NAME,NO"
        strhead = "Select Invoice Type / Product Wise Report"
        Sk_LoadCusparty(strcp, 1, str1, j, level, 1, objadocn1, 0, "", "", str12, 0, s_name1, s_len1, str11, 1, objadocn1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strhead, "", "", False)
        ' Ticking the reject box on the selection form cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            objadocn1.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        ' Rows 1 and 2 of the first grid hold tick flags. If both or neither are ticked, relogic
        ' is 3. If only row 1 is ticked it is 1, and if only row 2 is ticked it is 2.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            relogic = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                relogic = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                relogic = 2
            End If
        End If
        Dim l3 As Integer
        l3 = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            objadocn1.Close()
            Exit Function
        End If
        ' Column 3 of each ticked product row is joined into total. For example, ticked rows
        ' holding 12 and 40 give "12,40".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If total = "" Then
                    total = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    total = total & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                l2 = l2 + 1
                l3 = l3 + 1
            End If
        Next
        ' With no product ticked, every listed row is taken, so an empty selection means all
        ' products.
        If l3 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If total = "" Then
                    total = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    total = total & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                l2 = l2 + 1
            Next
        End If
        SK_FrmCusparty.Close()
        ' DispStack is passed by value, so the new index reaches the caller only through the
        ' returned result. The rows written into DispRecord are visible to the caller through the
        ' array.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SD Mnthwse SKUwise Clsg Vol Val|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt11
        DispRecord(DispStack, 4) = cdt22
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(relogic)
        DispRecord(DispStack, 8) = total
        DispRecord(DispStack, 9) = CStr(CPYR)
        ' minyr is never assigned in this method, so 0 is stored. CPYR is set only when the
        ' company-year fallback ran.
        DispRecord(DispStack, 10) = CStr(minyr)
        Call nk_SD_Mnthwse_SKUwise_Clsg_VolVal(myform, constring, cdt11, cdt22, cdt1, cdt2, relogic, total, CPYR, minyr, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is cleared before being refilled with the stack index and the record array, so
        ' nothing from an earlier run is carried over.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        objadocn1.Close()
        Return (retval11)
        
    End Function
    
End Class
