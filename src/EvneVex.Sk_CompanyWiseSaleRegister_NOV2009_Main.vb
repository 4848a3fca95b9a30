' Collects the options for a company-wise sale register and then runs the report with them. It
' resolves the date range from the arguments, the company year or a date dialog, and then opens a
' selection form with option, company, bill-series and amount-type lists. The user's ticks are
' turned into flags and quoted SQL lists. The flags and lists are stored in the next DispRecord
' row and passed to Sk_CompanyWiseSaleRegister_NOV2009. The stack position and the record array
' are returned through retval11 under keys "1" and "2".
Imports ADODB
Partial Public Class EvneVex

    Public Function Sk_CompanyWiseSaleRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, _
                                                                     ByVal DispRecord(,) As Object, ByVal LoginOperator As String, _
                                            Optional ByVal RptMenuPath As String = "", _
                                            Optional ByVal RptLegend As String = "", _
                                            Optional ByVal letterformat As Integer = 0) As Object

        Dim k As Object
        ' From here on, a failing statement is skipped and execution continues with the next one,
        ' so later steps still run after an earlier call fails.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim viewrec As ADODB.Recordset
        viewrec = New ADODB.Recordset
        Dim yearsql As String
        Dim startdate As String
        Dim enddate As String
        Dim companyform As Integer
        Dim [ctype] As Integer
        Dim Party_namelist As String
        Dim Party_namelen As String
        Dim Selbillname As String
        Dim Selbilltype As String
        Dim Selbillwidth As String
        Dim Selbillcol As String
        Dim Selcbos2 As String
        Dim Selctype As String
        Dim Selitem As String
        Dim Selgroup As String
        Dim Seltitle As String
        Dim Selamttypeopt As String
        Dim Selamtlen As String
        Dim Selamttype As String
        Dim Selpartydate As String
        Dim Selbillseries_AS As String
        Dim Selcurrency_AS As String
        Dim n As String
        Dim w As String
        Dim t As String
        Dim s1 As Integer
        Dim ReportAmtType As Integer
        Dim MyYearFrom As Date
        Dim Isdaytot As Integer
        Dim IsPistore As Integer

        ' cdt1 and cdt2 are not declared in this method, so they are shared state that every later
        ' step reads.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rsyear As ADODB.Recordset
            rsyear = New ADODB.Recordset
            yearsql = "SELECT yearfrom, yearto,prefix From company"
            rsyear.Open(yearsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date counts as unset when it is not a date or equals the bare midnight value that
            ' an empty Date shows. In that case the company's yearfrom and yearto become the
            ' range, and MyYearFrom is filled only on this path.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(rsyear.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rsyear.Fields("yearto").Value)
                cdt1.AddDays(1)
                MyYearFrom = CDate(rsyear.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsyear.Close()

            ' Sk_CallDateDialog returning 5 ends the run here, with the connection closed and no
            ' report or return value built.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' Under the universal report date, the dialog opens only when the given dates are
            ' unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' Month-first text forms of the range are what the report call and the stored record
        ' receive.
        startdate = Format(cdt1, "MM/dd/yyyy")
        enddate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        s1 = 1

        Selbillname = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,INCLUDE SALES RETURN,INCLUDE CREDIT NOTE"
        Selbilltype = "SELECT"
        Selbillwidth = "3000"
        Selbillcol = "1"

        ' Lists each party that appears as a product's company, once, sorted by name.
        Party_namelist = "Select Distinct Party.Pname As Party From Product" & _
                        " INNER JOIN Party On Product.Company = Party.Pcode" & _
                            " Order By Party.Pname"
        Seltitle = "COMPANY NAME"
        Party_namelen = "3500"
        n = "1"
        Selcbos2 = "Select SeriesName From Billseries Order By SeriesName"
        Selctype = "SELECT"
        Selitem = "3500"
        w = "1"
        Selgroup = "ON AMT,|SL|NET AMT,SALE AMT"
        Selamttypeopt = "BILL-SERIES"
        Selamtlen = "3500"
        t = "1"
        Selpartydate = "Select Invoice Type Company Series AMT"
        ' Builds and shows the selection form from the four lists prepared above. Its grids are
        ' read below by row and column, with column 1 holding 1 for a ticked row.
        Sk_LoadCusparty(Selbillname, 1, Selbilltype, Selbillwidth, Selbillcol, 1, cn, 0, "", "INCLUDE DAY TOTAL (IF BILL WISE/DAILY)", Party_namelist, 0, Seltitle, Party_namelen, n, 1, cn, Selcbos2, 0, Selctype, Selitem, w, 1, cn, Selgroup, 1, Selamttypeopt, Selamtlen, t, 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, Selpartydate, "", "", False)
        ' Rejecting the form cancels the whole report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        ' A first grid with only one row gives no option rows to read, so the run stops.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If

        ' Rows 1 and 2 of the first grid map to companyform. Only row 1 ticked gives 1, only row 2
        ' gives 2, and both or neither give 3.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                companyform = 3
            Else
                companyform = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                companyform = 2
            Else
                companyform = 3
            End If
        End If

        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            Isdaytot = 1
        Else
            Isdaytot = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
            IsPistore = 1
        Else
            IsPistore = 0
        End If

        ' ctype becomes 5 as soon as any bill-series row is ticked. It then restricts the next
        ' loop to ticked rows, while 0 lets every row through.
        [ctype] = 0

        For k = 0 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1)) = 1 Then
                [ctype] = 5
                Exit For

            End If
        Next

        ' Builds a comma-separated, single-quoted series list for an SQL IN clause, and names
        ' containing an apostrophe are left out. For example, ticking A and C among A, B and C
        ' gives 'A','C', while ticking none gives 'A','B','C'.
        For k = 0 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If [ctype] = 0 Or Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1)) Then
                If InStr(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2), "'") = 0 Then
                    If Selbillseries_AS = "" Then
                        Selbillseries_AS = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"
                    Else
                        Selbillseries_AS = Selbillseries_AS & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"
                    End If
                End If
            End If
        Next

        ' Only ticked rows are added to the quoted list. s1 is set on every row, so it ends as the
        ' trimmed text length of the grid's last row.
        For k = 0 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            s1 = Len(Trim(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2)))
            If Val(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 1)) Then
                If Selcurrency_AS = "" Then
                    Selcurrency_AS = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"
                Else
                    Selcurrency_AS = Selcurrency_AS & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"
                End If
            End If
        Next
        ' The amount-type checks run in order and a later tick overrides an earlier one. If none
        ' is ticked, ReportAmtType stays 0 and Selamttype stays empty.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            ReportAmtType = 1
            Selamttype = "ON AMT"
        End If
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
            ReportAmtType = 2
            Selamttype = "NET AMT"
        End If
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then
            ReportAmtType = 3
            Selamttype = "SALE AMT"
        End If

        SK_FrmCusparty.Close()
        '''''''
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "COMPANY WISE SALE REGISTER|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = startdate
        DispRecord(DispStack, 4) = enddate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(companyform)
        DispRecord(DispStack, 8) = CStr(Isdaytot)
        DispRecord(DispStack, 9) = CStr(IsPistore)
        DispRecord(DispStack, 10) = Selbillseries_AS
        DispRecord(DispStack, 11) = CStr(s1)
        DispRecord(DispStack, 12) = Selcurrency_AS
        DispRecord(DispStack, 13) = CStr(ReportAmtType)
        DispRecord(DispStack, 14) = Selamttype
        DispRecord(DispStack, 15) = CStr(MyYearFrom)
        ' The report is produced with the same values just stored, so the stored row matches this
        ' run.
        Sk_CompanyWiseSaleRegister_NOV2009(myform, constring, startdate, enddate, cdt1, cdt2, companyform, Isdaytot, IsPistore, Selbillseries_AS, s1, Selcurrency_AS, ReportAmtType, Selamttype, MyYearFrom, LoginOperator, RptMenuPath, RptLegend, letterformat)


        ' The caller gets back the new stack position and the filled record array.
        retval11.Add(key:="1", value:=DispStack)

        retval11.Add(key:="2", value:=DispRecord)
        '''''''
        cn.Close()
        Sk_CompanyWiseSaleRegister_NOV2009_Main = retval11


    End Function


End Class
