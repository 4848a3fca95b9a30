' Gathers report choices through two selection dialogs, then runs either the scheme report or the
' purchase-scheme report. The working dates are set up first. When UseReportDateUniv is False, the
' company year limits fill in any date that is missing. The first dialog picks companies, and the
' checked codes become the IN list of a product query. The second dialog picks the transaction
' type, the products and grouping. Each run's parameters are written into DispRecord at a new
' DispStack slot, and retval11 returns both to the caller.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
	
    Function NK_SchemeDiff_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Under On Error Resume Next, any failing statement, such as a bad connection string or a
        ' non-numeric grid cell in CDbl, is skipped and execution carries on with the next line.
        On Error Resume Next
        Dim errorlog As New clsPmsErrorLog

        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        ' The output grid, caption and title are blanked before any dialog, so an early Exit
        ' Function still leaves the form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2
        Dim date1 As Date
        Dim date2, date3 As Object
        If UseReportDateUniv = False Then
            Dim rssdt As New ADODB.Recordset
            Dim sqlstmtfrmdt As String
            sqlstmtfrmdt = "SELECT yearfrom, yearto,prefix From company"
            rssdt.Open(sqlstmtfrmdt, cn1, CursorTypeEnum.adOpenStatic)
            ' An unset Date equals CDate("12:00:00 AM"), so a default value counts as missing just
            ' like a non-date. If either end is missing, the company's yearfrom and yearto replace
            ' both.
            If (IsDate(cdt1) = False Or (cdt1 = CDate("12:00:00 AM"))) Or (IsDate(cdt2) = False Or (cdt2 = CDate("12:00:00 AM"))) Then
                cdt1 = rssdt.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rssdt.Fields("yearto").Value
                cdt1.AddDays(1)
                date1 = rssdt.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssdt.Close()
            ' This branch always shows the date dialog. A return of 5 ends the function before any
            ' record is pushed or any report runs.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If
        Else
            ' With the universal report date, the dialog opens only when one of the dates is
            ' missing.
            If (IsDate(cdt1) = False Or (cdt1 = CDate("12:00:00 AM"))) Or (IsDate(cdt2) = False Or (cdt2 = CDate("12:00:00 AM"))) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If
        End If

        Dim mydate1, mydate2 As String
        mydate1 = Format(cdt1, "MM/dd/yyyy")
        mydate2 = Format(cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = cdt1
        cddt2 = cdt2
        Dim filter, str3, str4, mystr1, mystr2 As String
        Dim i As Object
        Dim mytype, mytrflag, onlineflag As Integer
        Dim sqlstmt As String

        ' First dialog setup: the options come from the filter list, and the checklist shows
        ' parties with accounttype 2 as name and code columns of width 3500 and 1500.
        filter = "|SL|WITH SCHEME MASTER, WITH PURCHASE"
        sqlstmt = "select party.pname,party.pcode from party where party.accounttype=2 order by pname"
        mystr1 = "COMPANY NAME, COMPANY CODE"
        mystr2 = "1,1"
        str3 = "3500,1500"
        str4 = "Select Invoice Type Company Wise Report"


        Dim j, k As Integer

        Call Sk_LoadCusparty(filter, 1, "SELECT TYPE", "2500", "1", 2, cn1, 0, "", "", sqlstmt, 0, mystr1, str3, mystr2, 1, cn1, "", False, "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, 0, 0, 0, 0, 0, 0, 0, False, str4)

        Dim company As String
        'If the party is Rejected
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If

        j = 0
        'FINDING OUT WHICH PARTY IS CHECKED
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            Exit Function
        End If
        ' Column 1 holds the check flag and column 3 the code. For example, with rows A, B and C
        ' and only B and C checked, company becomes "B,C" and j is 2.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            'TAKING THE VALUE OF THE CHECKED FIELD IN company
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                If company = "" Then
                    company = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    company = company & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                k = k + 1
                j = j + 1
            End If
        Next i
        ' When nothing is checked, every listed code is used, so company becomes "A,B,C".
        If j = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If company = "" Then
                    company = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    company = company & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                k = k + 1
            Next i
        End If


        ' Option row 1 lists products that have a scheme row, and row 2 lists products found in
        ' purchasedetail. The company text is pasted straight into IN(...). If neither row is
        ' checked, filter and onlineflag keep their earlier values.
        If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
            onlineflag = 1
            filter = "select distinct(product.pname) as pname ,product.pno1 " & "from product " & "right join scheme on scheme.pnoon=product.pno1 WHERE product.company IN(" & company & ")" & " order by pname"
        ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
            filter = "select distinct product.pname,product.pno1 " & "from product " & "inner join purchasedetail on purchasedetail.pno1=product.pno1 " & "WHERE product.company IN(" & company & " )" & " order by pname"
            onlineflag = 2
        End If

        ' Both grids are cleared so the second dialog does not show the first dialog's flags.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()

        mystr1 = "PRODUCT NAME, PNO1"
        mystr2 = "1,1"
        str3 = "3000,1000"
        str4 = "Select Invoice Type Product Wise Group Report"

        Call Sk_LoadCusparty("|SL|SALE,  TRANSFEROUT", 1, "SELECT TYPE", "2000", "1", 1, cn1, 0, "", "", filter, 0, mystr1, str3, mystr2, 1, cn1, "GROUP PRODUCT WISE,|SL|ALL PRODUCT", "1", "SELECT PRODUCT GROUP", "3000", "1", 1, cn1, "", False, "", "", "", False, Nothing, "", False, 0, 0, 0, 0, 0, 0, 0, False, str4)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If

        ' SALE and TRANSFEROUT both checked, or both unchecked, give mytype 3. Only SALE gives 1,
        ' and only TRANSFEROUT gives 2.
        If (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1) Or _
        (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 0 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 0) Then
            mytype = 3
        ElseIf (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1) Then
            mytype = 1
        ElseIf (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1) Then
            mytype = 2
        End If

        ' company is reused here to hold the chosen product pno1 values, built by the same
        ' checked-or-all rule.
        company = ""
        j = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            Exit Function
        End If

        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                If company = "" Then
                    company = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    company = company & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                k = k + 1
                j = j + 1
            End If
        Next i

        If j = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If company = "" Then
                    company = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    company = company & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                k = k + 1
            Next i
        End If
        ' mytrflag is 1 only when the first row of the grouping grid, GROUP PRODUCT WISE, is
        ' checked.
        If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1)) = 1 Then
            mytrflag = 1
        Else
            mytrflag = 0
        End If
        ' The dialog and the connection are closed before the report runs. The report routines
        ' receive constring, not cn1.
        SK_FrmCusparty.Close()
        cn1.Close()


        If company = "" Then
            Exit Function
        End If
        ' Record layout: slot 0 title, 1 form, 2 connection string, 3 and 4 MM/dd/yyyy dates, 5
        ' and 6 dates as text, 7 mytype, 8 product list, 9 and 10 date2 and date3 as text, 11
        ' mytrflag, 12 date1.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Scheme Master |PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = mydate1
        DispRecord(DispStack, 4) = mydate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = mytype
        DispRecord(DispStack, 8) = company
        DispRecord(DispStack, 9) = CStr(date2)
        DispRecord(DispStack, 10) = CStr(date3)
        DispRecord(DispStack, 11) = mytrflag
        DispRecord(DispStack, 12) = CStr(date1)

        ' Only onlineflag 1 leads to NK_SchemeDiff. Every other value, including 0, takes the
        ' purchase-scheme path, which writes the same layout again at the next DispStack slot.
        If onlineflag = 1 Then
            NK_SchemeDiff(myform, constring, mydate1, mydate2, cdt1, cdt2, mytype, company, CDate(date2), CDate(date3), mytrflag, date1, LoginOperator, RptMenuPath, RptLegend, letterformat)
        Else
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Scheme Master |PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = mydate1
            DispRecord(DispStack, 4) = mydate2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = mytype
            DispRecord(DispStack, 8) = company
            DispRecord(DispStack, 9) = CStr(date2)
            DispRecord(DispStack, 10) = CStr(date3)
            DispRecord(DispStack, 11) = mytrflag
            DispRecord(DispStack, 12) = CStr(date1)
            NK_PurchaseScheme(myform, constring, mydate1, mydate2, cdt1, cdt2, mytype, company, CStr(date2), CStr(date3), mytrflag, date1, LoginOperator, RptMenuPath, RptLegend, letterformat)
        End If

        ' DispStack is passed ByVal, so this collection is how the caller gets the new stack depth
        ' (key "1") along with the record array (key "2").
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        NK_SchemeDiff_Main = retval11

    End Function
End Class
