' Builds a sales report for salesmen, headquarters or parties over a date range. It first settles
' the dates from the caller, the company table's yearfrom/yearto or a date dialog. It then runs
' two selection passes through Sk_LoadCusparty and reads the ticks from SK_FrmCusparty's grids.
' The chosen codes and options are pushed as a new DispRecord row and passed to
' AS_RaiseReport_271111. The stack depth and record array come back in retval11.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.Win32
Imports System.Collections.Specialized
Imports ADODB

Partial Public Class EvneVex
    ''' <summary>
    ''' Returns retval11 with key "1" holding the new DispStack and key "2" holding DispRecord.
    ''' DispRecord needs at least 11 columns and a free row at DispStack + 1.
    ''' </summary>
    Function AS_sm_hqtr_party_WiseProfitAnalysis_271111_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped instead of stopping the function, so later steps run on
        ' whatever state is left, and the IsDate checks act as the guards.
        On Error Resume Next
        Dim mysql, mysql1, mysql4, mysql5 As String
        Dim fromDate, ToDate As String
        Dim reportype As Integer
        Dim selsm As String
        Dim RR As Object
        Dim party, SMC, selparty As Object
        Dim myerr As New clsPmsErrorLog
        Dim mycn As New Connection
        Dim fieldstrs As String
        Dim fieldcolhstrq As String
        Dim fieldcolsstr As String
        ' The connection is closed before every cancel exit below that follows a dialog, and
        ' before the report is raised.
        mycn.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""
        myform.text = ""
        Dim selectparty As Boolean = False
        With myform
            .Label3.Text = ""
            .Text = "MRP Wise Net Sale Report"
        End With
        cdt1 = cddt1
        cdt2 = cddt2
        ' When universal report dates are off, an unset date, seen as the Date default "12:00:00
        ' AM", falls back to the company year bounds.
        If UseReportDateUniv = False Then
            Dim myset As New ADODB.Recordset

            mysql4 = "SELECT yearfrom, yearto,prefix From company"
            myset.Open(mysql4, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'Used for future financial years
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = myset!yearfrom
                cdt1.AddDays(-1)
                cdt2 = myset!yearto
                cdt1.AddDays(+1)
                h_cdt1 = myset!yearfrom
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            myset.Close()
            ' A dialog result of 5 abandons the report.
            If Sk_CallDateDialog(constring) = 5 Then mycn.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring) = 5 Then mycn.Close() : Exit Function
            End If
        End If
        ' Both bounds become MM/dd/yyyy text for the report queries, and the settled dates are
        ' copied back into cddt1 and cddt2.
        fromDate = Format(cdt1, "MM/dd/yyyy")
        ToDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        If IsDate(cdt1) = False Then Exit Function
        If IsDate(cdt2) = False Then Exit Function

        ' The first dialog offers SALESMAN, HQTR and PARTY in grid 1 and SALE and TOUT in grid 2.
        ' The rows read below follow that order.
        mysql = "|SL|SALESMAN,HQTR,PARTY"
        mysql1 = "|SL|SALE,TOUT"

        'mshflexgrid1 For Salesman HQTR and party mshflexgrid2 For invoices
        mysql5 = "select Salesman/HQtr/Party/Invoice Type "
        Call Sk_LoadCusparty(mysql, 1, fieldstrs, fieldcolhstrq, fieldcolsstr, 2, mycn, 0, , , mysql1, 1, SMC, party, selparty, 1, mycn, , 0, , , , 0, Nothing, , 0, , , , 0, Nothing, , 0, 0, 0, 0, 0, 0, 0, False, mysql5)
        If SK_FrmCusparty.cbCheckReject.Checked Then mycn.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then mycn.Close() : Exit Function
        Dim sqlqr As Integer
        sqlqr = 1
        reportype = 3

        ' Row 1 gives 1, row 2 gives 3 and row 3 gives 2. A later tick overrides an earlier one,
        ' so ticking SALESMAN and PARTY yields 2.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then sqlqr = 1
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then sqlqr = 3
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then sqlqr = 2

        ' Only SALE ticked gives 1 and only TOUT ticked gives 2. Both or neither leaves 3.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 0 Then
            reportype = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                reportype = 2
            End If
        End If
        SK_FrmCusparty.Close()

        If sqlqr = 1 Then 'for smcode
            ' UNION ALL appends one row named 'BLANK' with code 0, made single by DISTINCT, so
            ' records with no salesman can also be chosen.
            mysql = "SELECT  pname, pcode, address1, address2, city, state, email From party Where (accounttype = 30) Union All SELECT DISTINCT 'BLANK' AS PNAME, 0 AS PCODE, '' AS ADDRESS1, '' AS ADDRESS2, '' AS CITY, '' AS STATE, '' AS EMAIL FROM         party party_1"
            fieldstrs = "SALESMAN NAME,CODE,ADDRESS1,ADDRES2,CITY,STATE,EMAIL"
            fieldcolhstrq = "3600"
            fieldcolsstr = "0"
            mysql5 = "select Salesman"
        ElseIf sqlqr = 2 Then 'party
            mysql = "Select pname,pcode,address1,address2,city,state,email from party where accounttype=1 order by pname"
            fieldstrs = "PARTY NAME,CODE,ADDRESS1,ADDRES2,CITY,STATE,EMAIL"
            fieldcolhstrq = "3600"
            fieldcolsstr = "0"
            mysql5 = "select Party"
        ElseIf sqlqr = 3 Then 'hqcode
            ' Headquarters get the same 'BLANK' code-0 row, here placed first.
            mysql = "Select distinct 'BLANK' AS districtname,0 AS districtno FROM district UNION ALL  select districtname,districtno from district district_1"
            fieldstrs = "HQTR NAME,CODE"
            fieldcolhstrq = "3600"
            fieldcolsstr = "0"
            mysql5 = "select HQtr"
        End If

        ' The second pass lists the chosen entity. The IIf argument is 0 for headquarters and 1
        ' otherwise.
        Call Sk_LoadCusparty(mysql, 0, fieldstrs, fieldcolhstrq, fieldcolsstr, 1, mycn, IIf(sqlqr = 3, 0, 1), , , , 0, , , , 0, Nothing, , 0, , , , 0, Nothing, , 0, , , , 0, Nothing, , 0, 0, 0, 0, 0, 0, 0, False, mysql5)
        If SK_FrmCusparty.cbCheckReject.Checked Then mycn.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then mycn.Close() : Exit Function
        Dim tr As Integer = 0
        ' Codes in column 3 of ticked rows are joined with commas, so ticking codes 5 and 12 gives
        ' "5,12".
        For RR = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(RR, 1)) = 1 Then
                If selsm = "" Then
                    selsm = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(RR, 3)
                Else
                    selsm = selsm & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(RR, 3)
                End If
                tr = 1
                selectparty = True
            End If
        Next
        ' With nothing ticked, every listed code is taken and selectparty stays False to mark the
        ' selection as all.
        If tr = 0 Then
            For RR = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If selsm = "" Then
                    selsm = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(RR, 3)
                Else
                    selsm = selsm & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(RR, 3)
                End If
                tr = 1
            Next
        End If
        If selsm = "" Then Exit Function
        SK_FrmCusparty.Close()
        If mycn.State = 1 Then mycn.Close()
        ' The report key and every parameter are stored in the new stack row, so the report can be
        ' rebuilt from DispRecord alone.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SM-HQ-PY WISE NET SALE RPT|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = fromDate
        DispRecord(DispStack, 6) = ToDate
        DispRecord(DispStack, 7) = selsm
        DispRecord(DispStack, 8) = CStr(selectparty)
        DispRecord(DispStack, 9) = CStr(reportype)
        DispRecord(DispStack, 10) = CStr(sqlqr)


        AS_RaiseReport_271111(myform, constring, cdt1, cdt2, fromDate, ToDate, selsm, selectparty, reportype, sqlqr, LoginOperator)
        With myform
            .Show()
        End With
        ' retval11 is shared, so it is cleared before being refilled on each call.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        AS_sm_hqtr_party_WiseProfitAnalysis_271111_Main = retval11

    End Function
End Class
