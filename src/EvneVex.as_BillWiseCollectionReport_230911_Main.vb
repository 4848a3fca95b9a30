' Runs the bill-wise collection report. It settles a date range, lets the user pick salespersons,
' HQtrs and collectors from three lists built from billadjustment rows in that range, and passes
' the choices to as_PrepairBillWiseCollectionReport_230911 to fill myform. The range comes from
' cddt1/cddt2, the company year bounds or Sk_CallDateDialog, and is formatted for the Jet-style
' SQL used by every list query. Selections are read back from the grids of SK_FrmCusparty, so
' Sk_LoadCusparty must run before the loops that read them. Each run is pushed onto DispRecord at
' a new DispStack index, and both are returned in retval11.
Imports AxMSHierarchicalFlexGridLib.AxMSHierarchicalFlexGrid
Imports System.Collections.Specialized
Imports ADODB
Partial Public Class EvneVex
    Function as_BillWiseCollectionReport_230911_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim aa As New clsPmsErrorLog
        Dim asCon As New ADODB.Connection
        asCon.Open(constring)
        ' Clears the grid, label and caption, so an early exit below leaves the form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        Dim party_sql As String
        Dim party_title1 As String
        Dim party_col1 As String
        Dim party_width1 As String
        Dim product_sql As String
        Dim product_title2 As String
        Dim product_col2 As String
        Dim product_width2 As String
        Dim company_sql As String
        Dim company_title3 As String
        Dim company_col3 As String
        Dim company_width3 As String

        Dim groupcaption As String
        Dim grouping As String

        Dim comp As String
        Dim col As String
        Dim colw As String

        Dim ans As String

        Dim rsdateW As Recordset
        rsdateW = New Recordset

        ' cdt1 and cdt2 hold the working range, and the rest of the function reads these rather
        ' than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim cnt As Integer
        Dim mdt1 As DateTime

        If UseReportDateUniv = False Then
            Dim rscompany As Recordset
            rscompany = New Recordset
            Dim cpsql As String
            cpsql = "SELECT yearfrom, yearto,prefix From company"
            rscompany.Open(cpsql, asCon, CursorTypeEnum.adOpenStatic)
            ' A bound that is not a date, or that equals 12:00:00 AM, counts as unset. That string
            ' converts to the default Date value, 1 Jan 0001 at midnight. In that case the range
            ' comes from yearfrom and yearto of the first company row.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscompany.Fields("yearto").Value
                cdt1.AddDays(1)
                mdt1 = rscompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscompany.Close()
            ' In this branch the date dialog is shown even when a range was supplied. A return of
            ' 5 abandons the report after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then asCon.Close() : Exit Function
        Else
            ' With UseReportDateUniv set, the dialog is shown only when a bound is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then asCon.Close() : Exit Function
            End If
        End If

        Dim rfdt As String
        Dim rtdt As String
        ' Jet reads #...# literals as month/day/year, so the bounds use MM/dd/yyyy. For example, 5
        ' March 2023 becomes 03/05/2023 and is not misread as 3 May.
        rfdt = Format(cdt1, "MM/dd/yyyy")
        rtdt = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' If either bound is still not a date after the dialog, no report is built.
        If Not IsDate(cdt1) Then
            asCon.Close()
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            asCon.Close()
            Exit Function
        End If

        'SalesPerson Selection
        party_sql = "select distinct iif(IsNull(party.pname),'BLANK',party.pname) as pname, iif(IsNull(party.pcode),0,party.pcode) as pcode from party right outer join billadjustment on party.pcode=billadjustment.Salespersonno where billadjustment.sdate between #" & rfdt & "# and #" & rtdt & "#"
        party_title1 = "SALES PERSON,CODE"
        party_col1 = "3600"
        party_width1 = "0"
        'HQtr Selection
        product_sql = "select distinct iif(isnull(district.districtname),'BLANK',district.districtname) as districtname, iif(isnull(district.districtno),0,district.districtno) as districtno from district right outer join billadjustment on district.districtno=billadjustment.districtno where billadjustment.sdate between #" & rfdt & "# and #" & rtdt & "#"
        product_title2 = "HQtr,CODE"
        product_col2 = "3600"
        product_width2 = "0"
        'Collection By Selection
        company_sql = "select distinct iif(isnull(party.pname),'BLANK',party.pname) as pname, iif(isnull(party.pcode),0,party.pcode) as pcode from party right outer join billadjustment on party.pcode=billadjustment.Collectedby where billadjustment.sdate between #" & rfdt & "# and #" & rtdt & "#"
        company_title3 = "COLLECTED BY,CODE"
        company_col3 = "3600"
        company_width3 = "0"

        groupcaption = "GROUP BY SALESMAN,GROUP BY HQtr,GROUP BY COLLECTED BY"
        grouping = ""

        comp = "3600"
        col = "0"
        colw = "Select Sales Man / HQtr / Collected By "

        ' Builds the selection form with three lists, the three grouping captions and the caption
        ' held in colw. asCon is passed for each list.
        Call Sk_LoadCusparty(party_sql, , party_title1, party_col1, party_width1, 1, asCon, , "", , product_sql, , product_title2, product_col2, product_width2, 1, asCon, company_sql, , company_title3, company_col3, company_width3, 1, asCon, groupcaption, 1, grouping, comp, col, 1, asCon, , , , , , , , , , colw)
        ' A checked reject box, or a first grid holding only its header row, ends the run with the
        ' connection closed.
        If SK_FrmCusparty.cbCheckReject.Checked Then asCon.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            asCon.Close()
            Exit Function
        End If
        Dim party_str As String
        Dim product_str As String
        Dim company_str As String
        party_str = ""
        product_str = ""
        company_str = ""
        Dim ckflag As Boolean
        Dim ckflag1 As Boolean
        Dim ckflag2 As Boolean
        ckflag = False
        ckflag1 = False
        ckflag2 = False
        Dim chbkfnd As Integer
        chbkfnd = 0
        ' Row 0 is the header, so reading starts at row 1. A 1 in column 1 marks a row as chosen,
        ' and column 3 holds its code; chosen codes are joined with commas. If nothing is marked,
        ' every row's code is used. For example, codes 4, 7 and 9 with only 7 marked give "7", and
        ' with none marked give "4,7,9".
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows() - 1
            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 1)) = 1 Then
                If party_str = "" Then
                    party_str = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                Else
                    party_str = party_str & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                End If
                chbkfnd = 1
            End If
        Next
        If chbkfnd = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows() - 1
                If party_str = "" Then
                    party_str = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                Else
                    party_str = party_str & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                End If
            Next
        End If
        chbkfnd = 0
        ' Same rule for the HQtr grid. chbkfnd was reset, so a pick in the first grid does not
        ' count here.
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows() - 1
            If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 1)) = 1 Then
                If product_str = "" Then
                    product_str = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                Else
                    product_str = product_str & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                End If
                chbkfnd = 1
            End If
            Next
        If chbkfnd = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows() - 1
                If product_str = "" Then
                    product_str = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                Else
                    product_str = product_str & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                End If
            Next
        End If
        chbkfnd = 0
        ' Same rule for the collector grid, again after resetting chbkfnd.
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows() - 1
            If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt, 1)) = 1 Then
                If company_str = "" Then
                    company_str = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt, 3)
                Else
                    company_str = company_str & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt, 3)
                End If
                chbkfnd = 1
            End If
        Next
        If chbkfnd = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows() - 1
                If company_str = "" Then
                    company_str = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt, 3)
                Else
                    company_str = company_str & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cnt, 3)
                End If
            Next
        End If

        ' Rows 1 to 3 of the fourth grid become the three grouping flags, with each cell's text
        ' compared against the number 1.
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            ckflag = True
        End If
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
            ckflag1 = True
        End If
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(3, 1) = 1 Then
            ckflag2 = True
        End If

        ' The form is closed only after all four of its grids have been read.
        SK_FrmCusparty.Close()
        ' DispStack is advanced by one. Columns 0 to 12 of that DispRecord row hold the title tag,
        ' the form, the connection string, the three code lists, the three flags as text, the
        ' SQL-formatted bounds and the plain bounds.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Bill Collection Detail Report|PMS|" & 11
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring

        DispRecord(DispStack, 3) = party_str
        DispRecord(DispStack, 4) = product_str
        DispRecord(DispStack, 5) = company_str
        DispRecord(DispStack, 6) = CStr(ckflag)
        DispRecord(DispStack, 7) = CStr(ckflag1)
        DispRecord(DispStack, 8) = CStr(ckflag2)
        DispRecord(DispStack, 9) = rfdt
        DispRecord(DispStack, 10) = rtdt
        DispRecord(DispStack, 11) = CStr(cdt1)
        DispRecord(DispStack, 12) = CStr(cdt2)

        ' This call fills myform from the selections, flags and formatted bounds, and the form is
        ' shown afterwards.
        Call as_PrepairBillWiseCollectionReport_230911(myform, constring, party_str, product_str, company_str, ckflag, ckflag1, ckflag2, rfdt, rtdt, LoginOperator)
        Call myform.Show()

        ' retval11 is cleared, then key "1" gets the new stack depth and key "2" the record array.
        ' DispStack is passed ByVal, so its increment reaches the caller only through this
        ' collection.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        ' The connection is closed on this normal path as on every early exit.
        asCon.Close()
        Return retval11
    End Function
End Class
