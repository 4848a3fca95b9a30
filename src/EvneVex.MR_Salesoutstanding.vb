Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    ''' <summary>
    ''' Returns the stock of product Pno1: opening stock, plus purchases and finalised credit notes,
    ''' minus sales and posted transfers out between frDt and toDt. For example, opening 100, sales
    ''' 30, transfer 10, credit 5 and purchase 20 give 85.
    ''' </summary>
    Public Function RG_ReturnPnoBal(ByVal constring As Object, ByVal Pno1 As Object, ByVal frDt As Object, ByVal toDt As Object) As Double
        'UPGRADE_WARNING: Couldn't resolve default property of object constring. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        On Error Resume Next
        Dim FrmPnoOpenBal As New clsPmsErrorLog
        Dim Rd_cn As ADODB.Connection
        Rd_cn = New ADODB.Connection
        'UPGRADE_WARNING: Couldn't resolve default property of object constring. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Rd_cn.Open(constring)

        Dim strSql As String
        Dim Qt1 As String
        Dim Qt2 As String
        Dim Qt3 As String
        Dim Qt4 As String
        Dim Qt5 As String
        Dim Rd_rs As ADODB.Recordset
        Dim FrmPnoBal As Double

        Rd_rs = New ADODB.Recordset
        FrmPnoBal = 0.0#
        ' Opening stock has no date filter, so it counts in full whatever range is asked for.
        Qt5 = "select iif(isnull(sum(quantity)),0,sum(quantity))  as qty from prodstockopening where pno1=?"

        ' Each iif(isnull(sum())) turns an empty sum into 0. Every branch therefore yields exactly
        ' one row, even for a product with no movements.
        Qt1 = "select iif(isnull(sum(quantity)),0,sum(quantity)) * (-1) as qty from sale left join saledetail on sale.invno=saledetail.invno where invdate between ? AND ? and pno1=?"

        Qt2 = "select iif(isnull(sum(quantity)),0,sum(quantity)) * (-1) as qty from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where postinginreport=true and  invdate between ? AND ? and pno1=?"

        Qt3 = "select iif(isnull(sum(quantity)),0,sum(quantity)) as qty from credit left join creditdetail on credit.creditno=creditdetail.creditno where postinginaccount=true AND status='F' and creditdate between ? AND ? and pno1=?"

        Qt4 = "select iif(isnull(sum(qtybilled)),0,sum(qtybilled)) as qty from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where sdate between ? AND ? and pno1=?"

        ' UNION ALL keeps equal quantities from different sources. Plain UNION would merge them
        ' into one row and lose stock.
        strSql = "select sum(qty) as qty from (" & Qt5 & " union all " & Qt1 & " UNION ALL " & Qt2 & " UNION ALL " & Qt3 & " UNION ALL " & Qt4 & ")"

        Dim PnoVal As Double = CDbl(Pno1)
        Dim FrDateVal As Date = RG_ParamDate(frDt)
        Dim ToDateVal As Date = RG_ParamDate(toDt)
        Dim Rd_cmd As New ADODB.Command
        Rd_cmd.ActiveConnection = Rd_cn
        Rd_cmd.CommandText = strSql
        Rd_cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        ' ADO binds these by position, not by name. The order must match the ? marks: one product
        ' number for Qt5, then from, to and product number for each of Qt1 to Qt4. That makes 13
        ' parameters in all.
        Rd_cmd.Parameters.Append(Rd_cmd.CreateParameter("p0", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, , PnoVal))
        Dim qi As Integer
        For qi = 1 To 4
            Rd_cmd.Parameters.Append(Rd_cmd.CreateParameter("f" & qi, ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , FrDateVal))
            Rd_cmd.Parameters.Append(Rd_cmd.CreateParameter("t" & qi, ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , ToDateVal))
            Rd_cmd.Parameters.Append(Rd_cmd.CreateParameter("p" & qi, ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, , PnoVal))
        Next qi

        Rd_rs = Nothing
        Rd_rs = New ADODB.Recordset
        ' A static cursor is needed for RecordCount to return a real count.
        Rd_rs.Open(Rd_cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        If Rd_rs.RecordCount > 0 Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Rd_rs().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            FrmPnoBal = CDbl(Rd_rs("qty").Value)
        End If
        RG_ReturnPnoBal = FrmPnoBal

        If Not IsNothing(Rd_rs) Then
            If Rd_rs.State = 1 Then
                Rd_rs.Close()
            End If
            Rd_rs = Nothing
        End If

        If Rd_cn.State = 1 Then
            Rd_cn.Close()
        End If
    End Function

    ''' <summary>
    ''' Date values pass through unchanged. Strings are parsed with the invariant culture, so slash
    ''' dates are read month first whatever the machine's regional setting.
    ''' </summary>
    Private Function RG_ParamDate(ByVal dt As Object) As Date
        If TypeOf dt Is Date Then Return CDate(dt)
        Return Date.Parse(CStr(dt), System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Lets the user pick parties with unpaid type-2 invoices due in the period, records the
    ''' selection in DispRecord, and runs MR_Salesduereport for it. Any early exit returns Nothing.
    ''' </summary>
    Public Function MR_Salesoutstanding(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        'UPGRADE_WARNING: Couldn't resolve default property of object constring. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        On Error Resume Next
        Dim PmsErrorLog As New clsPmsErrorLog

        Dim Rd_cn As ADODB.Connection
        Rd_cn = New ADODB.Connection
        Rd_cn.Open(constring)

        'UPGRADE_WARNING: Couldn't resolve default property of object myform.mshflexgrid1. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        myform.mshflexgrid1.rows = 0
        'UPGRADE_WARNING: Couldn't resolve default property of object myform.mshflexgrid1. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        myform.mshflexgrid1.set_cols(0)
        'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        myform.Label3.Text = ""
        'UPGRADE_WARNING: Couldn't resolve default property of object myform.Text. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        myform.Text = ""

        ' From here on the method reads cdt1 and cdt2, not the parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim Refno As Integer
        Dim strSql As String
        Dim Refname As String
        Dim chead, genchead, cwidth, alignment As String
        Dim FirstDate, LastDate As String


        ''UPGRADE_WARNING: Couldn't resolve default property of object UseReportDateUniv. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If UseReportDateUniv = False Then
            'datafile
            Dim Rd_rsdf As ADODB.Recordset
            ' When no usable dates were passed in, the first company row's yearfrom and yearto
            ' become the range.
            strSql = "SELECT yearfrom, yearto,prefix From company"
            Rd_rsdf = New ADODB.Recordset
            Rd_rsdf.Open(strSql, Rd_cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A Date that was never set equals CDate("12:00:00 AM"), so this test catches missing
            ' dates.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                'UPGRADE_WARNING: Couldn't resolve default property of object Rd_rsdf.Fields(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                cdt1 = CDate(Rd_rsdf.Fields("yearfrom").Value)
                cdt1.AddDays(-1)

                'UPGRADE_WARNING: Couldn't resolve default property of object Rd_rsdf.Fields(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                cdt2 = CDate(Rd_rsdf.Fields("yearto").Value)
                cdt1.AddDays(1)

                'UPGRADE_WARNING: Couldn't resolve default property of object Rd_rsdf.Fields(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                Dim FirstDatetemp As Date = CDate(Rd_rsdf.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            Rd_rsdf.Close()
            ' In this branch the date dialog is always shown. A result of 5 ends the method before
            ' any party list is shown.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                Rd_cn.Close()
                Exit Function
            End If
        Else
            ' Here the dialog is shown only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    Rd_cn.Close()
                    Exit Function
                End If
            End If
        End If

        'UPGRADE_WARNING: Format has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="FAE78A8D-8978-4FD4-8208-5B7324A8F795"'
        FirstDate = Format(cdt1, "MM/dd/yyyy")
        'UPGRADE_WARNING: Format has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="FAE78A8D-8978-4FD4-8208-5B7324A8F795"'
        LastDate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        ' **** SHOW SUPPLIER OPTION ****
        strSql = "select distinct party.pname,party.pcode from sale left join party on sale.pcode=party.pcode where sale.duedate between # " & FirstDate & "# and # " & LastDate & " # and int(sale.gross-sale.paid)> 0 and sale.invoicetype=2 order by party.pname"
        ' The query above splices the MM/dd/yyyy strings into # date literals. int() drops the
        ' fraction of gross minus paid, so a balance under one whole unit does not list the party;
        ' 100.60 gross with 100 paid gives int(0.6) = 0.
        chead = "SUPPLIER,CODE"
        cwidth = "2500,800"
        alignment = "1,1" '0 - left,1-right,2- centre
        genchead = "Select Supplier Wise Report" 'Report Heading 

        '*** Call Party Selection Form (pass SQL Statment,Column Caption Alignment & Width e.g(l,r,c),cwidth seperated by commas, constring and Form Caption to be displayed : include all the above information in the function call
        Sk_ModCusparty.Sk_LoadCusparty(strSql, 0, chead, cwidth, alignment, 1, Rd_cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, genchead, "", "", False)
        '**** DISPLAY SUPPLIER OPTION ****
        If (SK_FrmCusparty.cbCheckReject.Checked) Then
            ' Reject on the selection form ends the method with no report and no DispRecord entry.
            Rd_cn.Close()
            Exit Function
        Else
            ' One row is the header alone, meaning no party has an outstanding invoice in the
            ' range.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                Rd_cn.Close()
                Exit Function
            Else
                Dim rowno As Object
                Dim selcount As Integer
                selcount = 0

                'FIRST  SELECT SUPPLIER TO BE DISPLAYED
                For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    ' Column 1 equal to 1 marks a ticked row. The column 3 values of ticked rows
                    ' are joined with commas into Refname.
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowno, 1) = 1 Then
                        If Refname = "" Then
                            Refname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowno, 3)
                        Else
                            Refname = Refname & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowno, 3)
                        End If
                        Refno = Refno + 1
                        selcount = selcount + 1
                    End If
                Next rowno
                ' When nothing is ticked, every listed party is taken.
                If selcount = 0 Then
                    For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowno, 1) = 0 Then
                            If Refname = "" Then
                                Refname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowno, 3)
                            Else
                                Refname = Refname & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowno, 3)
                            End If
                        End If
                    Next rowno
                End If


                If Refname = "" Then '****** RETURN IF NO PARTY IS SELECTED AND "OK" IS CLICKED
                    MsgBox("Supplier Not Found... Exiting....!!!")
                    SK_FrmCusparty.Close()
                    Rd_cn.Close()
                    Exit Function
                End If
            End If
            SK_FrmCusparty.Close()

            ' DispStack is passed by value, so the new count reaches the caller only through
            ' retval11 key "1". DispRecord needs room for this row and for columns 0 to 7.
            DispStack = DispStack + 1
            'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            DispRecord(DispStack, 0) = "Sales Outstanding Report|PMS|" & 5
            'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            DispRecord(DispStack, 1) = myform
            'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            DispRecord(DispStack, 2) = constring
            'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            DispRecord(DispStack, 3) = FirstDate
            'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            DispRecord(DispStack, 4) = LastDate
            'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            DispRecord(DispStack, 5) = CStr(cdt1)
            'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            DispRecord(DispStack, 6) = CStr(cdt2)
            'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            DispRecord(DispStack, 7) = Refname

            'RETURN WITH SUPPLIER CODES
            'call the actual sales outstanding report
            MR_Salesduereport(myform, constring, FirstDate, LastDate, cdt1, cdt2, Refname, LoginOperator)
        End If

        ' Keys "1" and "2" must not already be in retval11. ListDictionary.Add rejects a duplicate
        ' key, and under Resume Next the earlier entry is then kept.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        '****close connection
        Rd_cn.Close()
        Return retval11


    End Function

End Class
