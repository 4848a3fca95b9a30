' Gathers the date range and selections for a product-wise, month-wise sales value and volume
' report, then hands them to Nk_Co_SDSKUwiseMnthwiseValVol. Control runs from the date check
' (company year range or a date dialog) through a selection form loaded by Sk_LoadCusparty. That
' form's two grids yield an entry type and a comma list of product numbers. The parameters are
' pushed as a new row of DispRecord, and the stack depth and array are returned in the shared
' retval11 object so the caller can replay the report.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Specialized

Partial Public Class EvneVex

    Public Function Nk_Co_SDSKUwiseMnthwiseValVol_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Run-time errors never stop this method: a failing statement is skipped and execution
        ' continues with the next one, so a failed query leaves its variables at their defaults.
        On Error Resume Next
        '************
        Dim myerror As New clsPmsErrorLog
        Dim xcn As ADODB.Connection
        xcn = New ADODB.Connection
        xcn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = "" : myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        Dim qstring, cusparty, cusid, prdauthority, lefthead, grpstring, bwisegrphead As String
        Dim invhead, uppergrid, lowergrid As String
        Dim cnt, i, j As Integer
        Dim LastDate As Date

        Dim EntryType As Integer

        Dim totopval As Double
        Dim frmdt, todt As String
        Dim proid As String


        ' In this branch a missing date, or a bare midnight value in either bound, makes both
        ' bounds come from the company row's yearfrom and yearto, and LastDate is only ever set
        ' here.
        If UseReportDateUniv = False Then
            Dim xrs2 As ADODB.Recordset
            xrs2 = New ADODB.Recordset
            qstring = "SELECT yearfrom, yearto,prefix From company"
            xrs2.Open(qstring, xcn, ADODB.CursorTypeEnum.adOpenStatic)
            If (Not IsDate(cdt1) Or cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                'in case where user select custom date, so this check is added
                cdt1 = xrs2.Fields!yearfrom.value
                cdt1.AddDays(-1)

                cdt2 = xrs2.Fields!yearto.value
                cdt1.AddDays(1)
                LastDate = xrs2.Fields!yearfrom.value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            xrs2.Close()
            ' In this branch the date dialog is always shown, and a return of 5 cancels the report
            ' after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                xcn.Close()
                Exit Function
            End If
        Else
            If (Not IsDate(cdt1) Or cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    xcn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Dates are written month first because the queries below embed them between # signs as
        ' date literals; for example, 5 March 2024 becomes 03/05/2024.
        frmdt = Format(cdt1, "MM/dd/yyyy")
        todt = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        cusparty = "|SL| PURCHASE,TRANSFERIN"
        cusid = "1"
        prdauthority = "3000"
        lefthead = "SELECT SALE TYPE"
        ' Lists each product that has at least one purchase, transfer-in or company order line
        ' dated inside the range; UNION drops duplicates, so a product both bought and transferred
        ' appears once, sorted by name.
        grpstring = "SELECT DISTINCT product.pname,product.pno1 FROM ((product LEFT JOIN PURCHASEdetail ON PURCHASEdetail.pno1=product.pno1)LEFT JOIN PURCHASE ON PURCHASE.SNO=PURCHASEdetail.SNO) WHERE PURCHASE.SDATE between # " & frmdt & "# and # " & todt & "#   UNION SELECT DISTINCT product.pname,product.pno1 FROM ((product LEFT JOIN TRANSFERINdetail ON TRANSFERINdetail.pno1=product.pno1)LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno) WHERE TRANSFERin.sdate between # " & frmdt & "# and # " & todt & "#  union SELECT DISTINCT product.pname, product.pno1 FROM (product LEFT JOIN companyorderdetail ON companyorderdetail.pno1=product.pno1) LEFT JOIN companyorder ON companyorder.sno=companyorderdetail.sno WHERE companyorder.DATE between # " & frmdt & "# and # " & todt & "#ORDER BY PRODUCT.PNAME"
        uppergrid = "1,1"
        lowergrid = "3000,1000"
        invhead = "SELECT PRODUCT NAME,NO"

        bwisegrphead = "select Invoice Type / Product Wise Report"

        ' The choices made on this form are read below from SK_FrmCusparty, which stays open until
        ' it is closed after the product list is built.
        Sk_LoadCusparty(cusparty, 1, lefthead, prdauthority, cusid, 1, xcn, 0, "", "", grpstring, 0, invhead, lowergrid, uppergrid, 1, xcn, "", _
        0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, bwisegrphead, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then xcn.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then Exit Function
        ' Rows 1 and 2 of the first grid are the two sale types. Because And binds tighter than
        ' Or, ticking both or clearing both gives EntryType 3; otherwise the single ticked row
        ' gives 1 or 2.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            EntryType = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            EntryType = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            EntryType = 2
        End If
        cnt = 0
        If SK_FrmCusparty.MSHFlexGrid2.rows = 1 Then xcn.Close() : Exit Function
        ' Column 1 marks a product as ticked and column 3 holds its number, so ticking the rows
        ' numbered 12 and 15 yields proid "12,15".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If proid = "" Then
                    proid = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    proid = proid & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                j = j + 1
                cnt = cnt + 1
            End If
        Next
        ' If no product is ticked, every listed product is included.
        If cnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If proid = "" Then
                    proid = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    proid = proid & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                j = j + 1
            Next
        End If
        SK_FrmCusparty.Close()
        ' Each report run pushes one row holding its name and parameters. DispStack is passed by
        ' value, so the new depth reaches the caller only through the returned object, while these
        ' array writes land in the caller's own array.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Co_SD SKUwise Mnthwise Val Vol|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = frmdt
        DispRecord(DispStack, 4) = todt
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(EntryType)
        DispRecord(DispStack, 8) = proid
        DispRecord(DispStack, 10) = CStr(LastDate)
        DispRecord(DispStack, 11) = CStr(totopval)

        Call Nk_Co_SDSKUwiseMnthwiseValVol(myform, constring, frmdt, todt, cdt1, cdt2, EntryType, proid, LastDate, totopval, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' The object is cleared first so it carries only this run's entries: key "1" holds the
        ' stack depth and key "2" holds the array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        xcn.Close()
        Return retval11

    End Function

End Class
