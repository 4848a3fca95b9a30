' Builds a salesman-wise or bill-series-wise collection sheet. It settles the report date range,
' runs two selection dialogs through Sk_LoadCusparty and SK_FrmCusparty, and then hands the ticked
' codes to one of two report builders. The first dialog chooses the grouping and a second-grid
' option. The second dialog lists the salesmen or bill series to tick. The dates live in cdt1 and
' cdt2, which are not declared here, so whatever Sk_CallDateDialog leaves in them is what gets
' formatted and stored. Each completed run is pushed onto DispRecord at DispStack+1 and handed
' back through retval11.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports ADODB
Partial Public Class EvneVex


    ''' <summary>
    ''' Returns retval11 only when a report is built. Every cancel or empty-selection path exits
    ''' early and returns Nothing.
    ''' </summary>
    Function AS_Salesman_BillSeriesWiseCollectionSheet_141211_Main(ByVal myform As System.Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any runtime error continues at the next statement, so a failed open, query or grid read
        ' leaves its variables at their defaults instead of stopping the function.
        On Error Resume Next
        Dim jj As Object
        Dim kk As Object
        Dim ErrObj As New clsPmsErrorLog
        Dim cn As New ADODB.Connection

        cn.Open(constring)
        ' Clears the target form's grid and captions so the report builders start from an empty
        ' display.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""
        Dim str, UserWiseCreditorRight, RetStr, AllCreditors, NoSet, Str4, AllCreditorCodes, All3, constr, ConstrRefund As String
        Dim UserWiseCreditorRightCode, textstr, temp_String, mess As String
        Dim ctr1, sizer, BillSeeriesNames, SPCode As Integer
        Dim myRs As New ADODB.Recordset
        Dim StrBS As String

        Dim RetStr2 As String
        Dim Refundant As Integer = 0
        Dim giddt1 As Date
        Dim ct As Integer = 0
        Dim PartyReject, CaptionReject As String
        Dim ID As Object
        Dim ReportForm As Object = myform

        cdt1 = cddt1
        cdt2 = cddt2

        ' Without the universal report date, the company year bounds fill in missing dates and the
        ' date dialog is always shown. With it, the dialog appears only when a date is unset.
        If UseReportDateUniv = False Then
            Dim chkrs As New ADODB.Recordset
            str = "SELECT yearfrom, yearto,prefix From company"
            chkrs.Open(str, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' Under Option Strict Off the string converts to a Date, so this matches the
            ' midnight-only value of an unset Date.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = chkrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = chkrs.Fields("yearto").Value
                cdt1.AddDays(1)
                giddt1 = chkrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            chkrs.Close()
            ' A dialog result of 5 ends the run after closing the connection.
            If Sk_CallDateDialog(constring) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If

        End If
        Dim dti1 As String
        Dim dti2 As String
        dti1 = Format(cdt1, "MM/dd/yyyy")
        dti2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If

        textstr = "Select * from billseries "
        myRs = Nothing
        myRs = New Recordset
        myRs.Open(textstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' The BILL SERIES choice is offered in the first dialog only when the billseries table has
        ' at least one row.
        If myRs.RecordCount > 0 Then
            AllCreditors = "|SL|SALES MAN,BILL SERIES"
        Else
            AllCreditors = "|SL|SALES MAN"
        End If

        If Not IsNothing(myRs) Then
            If myRs.State = 1 Then myRs.Close()
            myRs = Nothing
        End If

        NoSet = "3600"
        All3 = "|SL|SALE,TOUT"

        Str4 = "3600"
        str = "Select SalesMan OR BillWise / Invoice Type"

        Sk_LoadCusparty(AllCreditors, 1, RetStr, NoSet, UserWiseCreditorRight, 2, cn, 0, "", "", All3, 1, UserWiseCreditorRightCode, Str4, constr, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, str, "", "", False)

        ' A rejected first dialog skips everything below and reaches the close at the end,
        ' returning Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' One row is only the header, so there is nothing to choose.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            Dim pcode, cr As String
            sizer = 0 : BillSeeriesNames = 0
            ' Row 1 ticked gives 1 and row 2 ticked gives 2. If both are ticked, row 2 wins and
            ' the value is 2. If neither is ticked, it stays 0, which the checks below treat like
            ' 2.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                BillSeeriesNames = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows > 2 Then
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    BillSeeriesNames = 2
                End If
            End If
            SPCode = 0
            ' SPCode is 1 when only the first row of the second grid is ticked and 2 when only the
            ' second is. Both ticked or neither ticked gives 3.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 0 Then
                SPCode = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                SPCode = 2
            Else
                SPCode = 3
            End If
            SK_FrmCusparty.Close()

            If BillSeeriesNames = 1 Then
                ' The salesman list gets an extra 'BLANK' entry with code 0, unioned with parties
                ' whose ACCOUNTTYPE is 30.
                AllCreditors = "SELECT PNAME,PCODE FROM (Select distinct 'BLANK' AS PNAME,0 AS PCODE FROM PARTY UNION SELECT PNAME,PCODE FROM PARTY WHERE ACCOUNTTYPE=30 ORDER BY PNAME) ORDER BY PNAME"
                RetStr = "SALESMAN NAME,CODE"
                str = "Select SalesMan Wise Report"
            Else
                AllCreditors = "Select SERIESNAME,SERIALNO FROM BILLSERIES WHERE BILLTYPE IN ('SALE','TOUT') ORDER BY SERIESNAME"
                RetStr = "BILL SERIES,CODE"
                str = "Select Bill Series Wise Report"
            End If
            NoSet = "3600"

            Dim ctr As Integer
            Sk_LoadCusparty(AllCreditors, 0, RetStr, NoSet, UserWiseCreditorRight, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, str, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            If BillSeeriesNames = 1 Then
                ' Salesman codes come from column 3 and are joined unquoted. Example: ticked rows
                ' with codes 5 and 7 give "5,7".
                For ID = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 1)) = 1 Then
                        If AllCreditorCodes = "" Then
                            AllCreditorCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 3)
                        Else
                            AllCreditorCodes = AllCreditorCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 3)
                        End If
                        ct = 1
                    End If
                Next
                ' If nothing was ticked, every listed row is used. With the 'BLANK' row that
                ' gives, for example, "0,5,7".
                If ct = 0 Then
                    For ID = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If AllCreditorCodes = "" Then
                            AllCreditorCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 3)
                        Else
                            AllCreditorCodes = AllCreditorCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 3)
                        End If
                    Next
                End If
                ct = 0
                If AllCreditorCodes = "" Then
                    cn.Close()
                    Exit Function
                End If
            Else
                ' Bill-series codes come from column 2, with the same tick-or-take-all rule as the
                ' salesman branch.
                For ID = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 1) = 1 Then
                        If AllCreditorCodes = "" Then
                            AllCreditorCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 2)
                        Else
                            AllCreditorCodes = AllCreditorCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 2)
                        End If
                        ct = 1
                    End If
                Next
                If ct = 0 Then
                    For ID = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If AllCreditorCodes = "" Then
                            AllCreditorCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 2)
                        Else
                            AllCreditorCodes = AllCreditorCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ID, 2)
                        End If
                    Next
                End If

                ' Wraps each code in single quotes. Example: "3,4" becomes "'3','4'".
                AllCreditorCodes = "'" & Replace(AllCreditorCodes, ",", "','") & "'"

            End If

            If AllCreditorCodes = "" Then
                cn.Close()
                Exit Function
            End If
            textstr = "Select * FROM BILLSERIES"
            myRs = Nothing
            myRs = New Recordset
            ' sizer takes SeriesSize from the first BILLSERIES row and stays 0 when the table is
            ' empty.
            myRs.Open(textstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If myRs.RecordCount > 0 Then
                sizer = myRs.Fields("SeriesSize").Value
            End If
            If Not IsNothing(myRs) Then
                If myRs.State = 1 Then myRs.Close()
                myRs = Nothing
            End If
            SK_FrmCusparty.Close()
            ' Both branches store the same nine columns: 0 a title tag, 1 the form, 2 the
            ' connection string, 3 the grouping, 4 the codes, 5 SPCode, 6 sizer, 7 and 8 the dates
            ' as text. DispRecord must have room for row DispStack+1 and columns 0 to 8. Only the
            ' report builder differs between the branches.
            If BillSeeriesNames = 1 Then
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "SALES MAN DAILY SALES COLL SHEET|PMS|" & 7
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(BillSeeriesNames)

                DispRecord(DispStack, 4) = AllCreditorCodes

                DispRecord(DispStack, 5) = CStr(SPCode)
                DispRecord(DispStack, 6) = CStr(sizer)
                DispRecord(DispStack, 7) = CStr(cdt1)
                DispRecord(DispStack, 8) = CStr(cdt2)

                ' The salesman grouping goes to AS_PrepairReport_141211.
                AS_PrepairReport_141211(myform, constring, BillSeeriesNames, AllCreditorCodes, SPCode, sizer)
            Else
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "SALES MAN DAILY SALES COLL SHEET|PMS|" & 7
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(BillSeeriesNames)

                DispRecord(DispStack, 4) = AllCreditorCodes

                DispRecord(DispStack, 5) = CStr(SPCode)
                DispRecord(DispStack, 6) = CStr(sizer)
                DispRecord(DispStack, 7) = CStr(cdt1)
                DispRecord(DispStack, 8) = CStr(cdt2)
                ' Every grouping other than 1 goes to the bill-series builder.
                AS_BillSeriesWiseCollSheet_180212(myform, constring, BillSeeriesNames, AllCreditorCodes, SPCode, sizer)

            End If

            ' Shows the filled form and drops the local reference to it.
            ReportForm.Show()
            ReportForm = Nothing

            ' DispStack is passed ByVal, so returning it under key "1" is how the increment
            ' reaches the caller. Key "2" carries the array, whose element writes the caller
            ' already sees because arrays are reference types.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            ' The connection is closed here and before each early exit.
            cn.Close()
            Return retval11
        End If
        ' Reached only when the first dialog was rejected.
        cn.Close()
        Exit Function


    End Function
End Class
