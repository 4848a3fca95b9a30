' Sets up and runs a monthly brand-wise sales report with grouping by salesman, HQtr or party. It
' first settles a date range, then opens a dialog (SK_FrmCusparty) to choose a product level, a
' grouping and the document types (SALE, TOUT). It then reopens the same dialog with lists for
' those choices and joins the codes of the chosen rows into comma lists. Choices must be read from
' the dialog's grids before each Close. The parameters go into a new DispRecord row, and
' AS_BrandWiseMonthlyReport_1_201111 fills the form; cdt1, cdt2 and retval11 are class-level state
' shared with other members.
Partial Public Class EvneVex

    Public Function AS_BrandWiseMonthlyReport_201111_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Under On Error Resume Next a failing statement is skipped and the method carries on with
        ' whatever values are already set.
        On Error Resume Next
        Dim I As Object
        Dim RsComp As ADODB.Recordset
        Dim PrintLtr As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        ' Clearing the grid to zero rows and columns empties the previous report on this form
        ' before new data is loaded.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        'FR_CODE_STRT
        myform.Label3.Text = ""
        myform.text = ""

        Dim scn As Object
        scn = myform

        Dim cn1 As String
        Dim strdevice As String
        Dim SalesMan As String
        Dim BrandMan As String
        Dim pname As String
        Dim cust As String
        Dim BrandNameArr As String
        Dim ConsumerNameId As Integer
        Dim act1 As String
        Dim act2 As String

        Dim str3 As String
        Dim addr3 As String
        Dim NAME3 As String
        Dim str4 As String
        Dim addr4 As String
        Dim NAME4 As String

        Dim temppname As String
        Dim BrandIs As Integer
        Dim SalesManIs As Integer
        Dim Fromdate As String
        Dim Todate As String
        Dim t As String
        Dim unit As String
        Dim visualbackyear As Date

        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, the company year bounds are the fallback and the date
        ' dialog is always shown; otherwise the dialog is shown only when a date is missing.
        If UseReportDateUniv = False Then

            RsComp = New ADODB.Recordset
            t = "SELECT yearfrom, yearto,prefix From company"
            RsComp.Open(t, Cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A date that is not a date, or that compares equal to "12:00:00 AM", counts as
            ' missing, and the company's yearfrom and yearto are used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = RsComp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RsComp.Fields("yearto").Value
                cdt1.AddDays(+1)
                visualbackyear = RsComp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            'FR_DATE_CLOSING
            RsComp.Close()

            ' A return value of 5 from the date dialog ends the report: the connection is closed
            ' and nothing is returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function
            End If
        End If

        ' The MM/dd/yyyy form is what the #...# date literals in the product query below are built
        ' from.
        Fromdate = Format(cdt1, "MM/dd/yyyy")
        Todate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function
        'FR_CODE_STARTED

        cn1 = "|SL|BRAND,SUB BRAND,GROUP,SUB GROUP,PRODUCT"
        ' The first dialog gets fixed option lists rather than queries; their row order gives the
        ' numbers read back below: BRAND through PRODUCT are rows 1 to 5, SALESMAN, HQtr and PARTY
        ' are rows 1 to 3, SALE and TOUT are rows 1 and 2.
        strdevice = "TYPE"
        cust = "3600"
        pname = "0"
        BrandMan = "|SL|SALESMAN,HQtr,PARTY"
        str3 = "FOR"
        addr3 = "3600"
        NAME3 = "0"
        act1 = "|SL|SALE,TOUT"

        'FR_MULTI_PARTY_SELECTION
        act2 = "Select Invoice Type / Brand Name Wise Report"
        Sk_LoadCusparty(cn1, 1, strdevice, cust, pname, 2, Cn, 0, "", "", BrandMan, 1, str3, addr3, NAME3, 2, Cn, act1, 1, str4, addr4, NAME4, 1, Cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, act2, "", "", False)

        'FR_NULL_CHECKING
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Cn.Close() : Exit Function
        ' A grid with one row holds only its header, so there is nothing to choose and the report
        ' stops.
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then Cn.Close() : Exit Function
        'FR_CODE_STARTED
        BrandIs = 1
        ConsumerNameId = 1
        SalesManIs = 3
        ' Ticked rows are tested top to bottom and each overwrites BrandIs, so the lowest ticked
        ' row wins; with rows 2 and 4 ticked, BrandIs ends as 4. With none ticked it stays 1.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then BrandIs = 1
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then BrandIs = 2
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then BrandIs = 3
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then BrandIs = 4
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then BrandIs = 5

        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then ConsumerNameId = 1
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then ConsumerNameId = 2
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then ConsumerNameId = 3

        ' SalesManIs is 1 for SALE only, 2 for TOUT only, and keeps 3 when both or neither are
        ' ticked.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
            SalesManIs = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            SalesManIs = 2
        End If
        ' The dialog is closed only after all three grids are read, because the next call reuses
        ' the same form.
        SK_FrmCusparty.Close()

        ' Each level's query returns a name and a code column, so the second dialog can show the
        ' same layout for any level.
        If BrandIs = 1 Then
            cn1 = "Select sname,sno from prodlevel1 order by sname"
            strdevice = "BRAND NAME,CODE"
            cust = "3600"
            pname = "0"
            act2 = "Select Brand"

        ElseIf BrandIs = 2 Then
            cn1 = "Select sname,sno from prodlevel2 order by sname"
            strdevice = "SUB BRAND NAME,CODE"
            cust = "3600"
            pname = "0"
            act2 = "Select Sub Brand"


        ElseIf BrandIs = 3 Then
            cn1 = "Select sname,sno from prodlevel3 order by sname"
            strdevice = "GROUP NAME,CODE"
            cust = "3600"
            pname = "0"
            act2 = "Select Group"


        ElseIf BrandIs = 4 Then
            cn1 = "Select sname,sno from prodlevel4 order by sname"
            strdevice = "SUB GROUP NAME,CODE"
            cust = "3600"
            pname = "0"
            act2 = "Select Sub Group"


        ElseIf BrandIs = 5 Then
            ' At product level only products that appear on a sale or a transfer-out within the
            ' dates are listed; UNION drops products found in both.
            cn1 = "SELECT DISTINCT product.pname AS sname, product.pno1 AS sno " & _
                   " FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" & _
                   " WHERE  sale.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                   " UNION SELECT DISTINCT product_1.pname AS sname, product_1.pno1 AS sno FROM ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product product_1 ON transferoutdetail.pno1 = product_1.pno1)" & _
                   " WHERE transferout.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#"
            strdevice = "PRODUCT NAME,CODE"
            cust = "3600"
            pname = "0"
            act2 = "Select Product"

        End If

        If ConsumerNameId = 1 Then
            ' The added 'BLANK' row with code 0 lets records with no salesman be picked; UNION
            ' leaves only one such row, even though it is selected once per party row.
            BrandMan = "select pname, pcode from (Select pname, pcode from party where accounttype=30 union select 'BLANK' as pname,0 as pcode from party) order by pname"
            str3 = "SALESMAN NAME,CODE"
            addr3 = "3600"
            NAME3 = "0"
            act2 = "Select Sales Man"

        ElseIf ConsumerNameId = 2 Then
            BrandMan = "select districtname,districtno from (Select districtname, districtno from district union select 'BLANK' AS districtname,0 as districtno from district) order by districtname"
            str3 = "HQtr NAME,CODE"
            addr3 = "3600"
            NAME3 = "0"
            act2 = "Select HQTR"

        ElseIf ConsumerNameId = 3 Then
            ' Party choice has no BLANK row, so only accounts of type 1 can be chosen.
            BrandMan = "Select pname, pcode from party where accounttype=1 order by pname"
            str3 = "PARTY NAME,CODE"
            addr3 = "3600"
            unit = "0"
            act2 = "Select PARTY"

        End If


        act2 = "Select Brand Name / SalesMan Wise"
        ' The second dialog shows the level items in MSHFlexGrid1 and the grouping items in
        ' MSHFlexGrid2.
        Sk_LoadCusparty(cn1, 0, strdevice, cust, pname, 1, Cn, 1, "", BrandNameArr, BrandMan, 0, str3, addr3, NAME3, 1, Cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, act2, "", "", False)

        'FR_NULL_CHECKING
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Cn.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then Cn.Close() : Exit Function
        'FR_CODE_STARTED

        Dim slectechk As Integer
        Dim SlectechkYes As Boolean
        slectechk = 0
        SlectechkYes = False
        ' Column 1 holds the tick and column 3 the value collected; with rows having 12 and 7
        ' ticked, temppname becomes "12,7".
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1)) = 1 Then
                If temppname = "" Then
                    temppname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    temppname = temppname & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                slectechk = 1
                SlectechkYes = True
            End If
        Next
        ' With nothing ticked, every listed row is taken. SlectechkYes stays False so the report
        ' can tell "all" from an explicit choice.
        If slectechk = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If temppname = "" Then
                    temppname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    temppname = temppname & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
            Next
        End If
        slectechk = 0
        ' An empty list here means the grid had no data rows, so the report stops.
        If temppname = "" Then Cn.Close() : Exit Function

        ' The grouping list follows the same rule: ticked rows first, else every row. No flag
        ' records which case applied.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 1)) = 1 Then
                If SalesMan = "" Then
                    SalesMan = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                Else
                    SalesMan = SalesMan & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                End If
                slectechk = 1
            End If
        Next
        If slectechk = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If SalesMan = "" Then
                    SalesMan = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                Else
                    SalesMan = SalesMan & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                End If
            Next
        End If
        slectechk = 0
        If SalesMan = "" Then Cn.Close() : Exit Function

        SK_FrmCusparty.Close()

        'FR_STACK_INC
        DispStack = DispStack + 1
        'FR_ADDING_IN_DISPSTACK
        DispRecord(DispStack, 0) = "BRAND SM-HQ-PY WISE SALE RPT (M)|PMS|" & 3
        ' DispStack is ByVal, so the incremented value reaches the caller only through retval11.
        ' DispRecord is an array, so these writes land in the caller's array.
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = (constring)
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = (Fromdate)
        DispRecord(DispStack, 6) = (Todate)
        DispRecord(DispStack, 7) = (temppname)
        DispRecord(DispStack, 8) = (SalesMan)
        ' Slots 1 to 12 hold the same values passed to AS_BrandWiseMonthlyReport_1_201111 below.
        ' Slot 9 keeps whether the level list was an explicit choice.
        DispRecord(DispStack, 9) = CStr(SlectechkYes)
        DispRecord(DispStack, 10) = CStr(SalesManIs)

        DispRecord(DispStack, 11) = CStr(BrandIs)
        DispRecord(DispStack, 12) = CStr(ConsumerNameId)

        ' The report call runs before the form is shown, so the form opens already filled.
        Call AS_BrandWiseMonthlyReport_1_201111(myform, constring, cdt1, cdt2, Fromdate, Todate, temppname, SalesMan, SlectechkYes, SalesManIs, BrandIs, ConsumerNameId, LoginOperator)

        scn.Show()
        scn = Nothing
        ' retval11 is class-level and is cleared first, so each call returns only this run's stack
        ' counter and record array, alongside the labels "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Cn.Close()
        Return retval11
    End Function
End Class
