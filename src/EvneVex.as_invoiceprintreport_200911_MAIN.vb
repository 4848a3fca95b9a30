' Builds an invoice print report. The main function opens an ADODB connection, settles the report
' date range in cdt1 and cdt2, and shows a selection form through Sk_LoadCusparty. It then reads
' that form's grids and passes the chosen voucher types and print type to a grouped or an
' ungrouped report routine. SK_FrmCusparty must be loaded by that call before its grids are read.
' The call's settings are pushed onto DispStack and DispRecord, and both are returned in retval11.
' Two helpers build a comma list of distinct values and test a grid for a ticked row.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' Adds mnt to the comma-separated Monthlist only when no entry equals it exactly, then returns
    ''' the list. For example, "JAN,FEB" with "FEB" comes back unchanged, while with "MAR" it
    ''' becomes "JAN,FEB,MAR". On error the list is logged and returned as it stood.
    ''' </summary>
    Function GetMonth_040611(ByVal mnt As String, ByVal Monthlist As String) As String
        On Error GoTo GetMonth_Err
        Dim ls As New clsPmsErrorLog
        '-----------------------------------
        Dim st() As String
        st = Split(Monthlist, ",")
        Dim i As Integer
        Dim found As Boolean = False
        ' Split on an empty list yields one empty element, so the loop runs once. An empty mnt
        ' then matches that element and the list stays empty.
        For i = LBound(st) To UBound(st)
            If st(i) = mnt Then
                found = True
                Exit For
            End If
        Next i
        '-----------------------------------
        If found = False Then
            ' The first entry is stored without a leading comma.
            If Monthlist = "" Then
                Monthlist = mnt
            Else
                Monthlist = Monthlist + "," + mnt
            End If
        End If
        '-----------------------------------
GetMonth_Exit:
        GetMonth_040611 = Monthlist
        Exit Function
        '-----------------------------------
GetMonth_Err:
        ls.ErrorLog(Err.Description, Err.Number, "GetMonth", "EvneVex")
        Resume GetMonth_Exit
    End Function

    ''' <summary>
    ''' Returns True as soon as any data row holds 1 in column 1. Row 0 is skipped, so a grid with
    ''' only that row gives False.
    ''' </summary>
    Private Function AS_CheckItemIsSelectedInGrid_040611(ByVal grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid) As Boolean
        On Error GoTo AS_CheckItemIsSelectedInGrid_Err
        Dim ls As New clsPmsErrorLog
        Dim i As Integer
        '-----------------------------------------------------
        Dim flag As Boolean = False
        '-----------------------------------------------------
        For i = 1 To grid.Rows - 1
            ' The cell text is converted to a number for this comparison. A cell that cannot
            ' convert counts as 0, so it is treated as unticked and the scan continues.
            If Val(grid.TextMatrix(i, 1)) = 1 Then
                flag = True
                Exit For
            End If
        Next
        '-----------------------------------------------------
AS_CheckItemIsSelectedInGrid_Exit:
        AS_CheckItemIsSelectedInGrid_040611 = flag
        Exit Function
        '------------------------------------------------------------
AS_CheckItemIsSelectedInGrid_Err:
        ls.ErrorLog(Err.Description, Err.Number, "AS_CheckItemIsSelectedInGrid", "RetailPointerNet")
        Resume AS_CheckItemIsSelectedInGrid_Exit
    End Function
    Function as_invoiceprintreport_200911_MAIN( _
ByVal myform As Object, _
ByVal constring As String, _
ByVal UseReportDateUniv As Object, _
ByVal cddt1 As Date, _
ByVal cddt2 As Date, _
ByVal DispStack As Object, _
ByVal DispRecord As Object, _
ByVal LoginOperator As String, _
Optional ByVal RptMenuPath As String = "", _
Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0 _
) As Object
        ' The handler uses Resume Next, so a failing statement is logged and execution goes on
        ' with the statement after it.
        On Error GoTo as_invoiceprintreport_200911_err
        Dim ls As clsPmsErrorLog = New clsPmsErrorLog()
        Dim mPmsdb1 As New Connection
        mPmsdb1.Open(constring)
        ' Clearing the display grid and label first means an early exit leaves an empty display
        ' instead of the previous output.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsfy As New Recordset
            Dim strfy As String, ret_dt1, ret_dt2 As String
            strfy = "SELECT yearfrom, yearto,prefix From company"
            rsfy.Open(strfy, mPmsdb1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            '------------------------------------
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsfy.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsfy.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsfy.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsfy.Close()
            ' A dialog result of 5 skips the report and jumps to AA, which only closes the
            ' connection.
            If Sk_CallDateDialog(constring) = 5 Then GoTo AA
        Else
            ' When the universal range is in use, the dialog is shown only if that range is
            ' missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring) = 5 Then GoTo AA
            End If
        End If
        Dim strf1 As String
        Dim strf2, strpath, strHead, strVocType, strRpcStk, strProductName As String
        strf1 = Format(cdt1, "MM/dd/yyyy")
        strf2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function
        ' MissRange and the grid settings below are handed to Sk_LoadCusparty. Everything after
        ' that call reads the state of SK_FrmCusparty.
        Dim MissRange As String = "|SL|PRINTED,NOT PRINTED,ALL"
        Dim BackGrndGrid As String = ""
        Dim BackGrndGridWidth As String = "3600"
        Dim BackGrndDispIndex As String = "0"

        Dim BackGrndGrid1 As String = ""
        Dim BackGrndGridWidth1 As String = "3600"
        Dim BackGrndDispIndex1 As String = "0"

        Sk_LoadCusparty(MissRange:=MissRange, SelectId:=1, BackGrndGrid:=BackGrndGrid, BackGrndGridWidth:=BackGrndGridWidth, BackGrndDispIndex:=BackGrndDispIndex, DuplicateSelectId:=2, frmCaller:=mPmsdb1, OptionBtnCheck:=1, QueryString:="", MainHeading:="Group by Selected Item", strPartySelection:="SALE,TOUT,PACKING SLIP,PURCHASE,TIN,SAMPLE,CREDIT NOTE,DEBIT NOTE,MONEY RECEIPT,VOUCHER,JOURNAL,MULTI VOUCHER,PURCHASE CHALLAN,REPLACEMENT IN,REPLACEMENT OUT,QUOTATION,PURCHASE ORDER,SALE ORDER,BREAKAGE,SHORTAGE,SURPLUS,HOLD,RELEASE", OptButtonCheck:=1, BackGrndGrid1:=BackGrndGrid1, BackGrndGridWidth1:=BackGrndGridWidth1, BackGrndDispIndex1:=BackGrndDispIndex)
        ' When cbCheckReject is ticked, nothing runs and control falls through to AA, so the
        ' function returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Then

        Else
            ' A first grid with only one row has no options to read, and rows 2 and 3 are read
            ' further down.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo AA
            Dim strtype As Integer = 0
            Dim selParty As Boolean = False
            Dim vtype As String = ""
            Dim ret As Integer = 0
            Dim i As Object
            ' Collects column 2 of each ticked row in the second grid. For example, ticks on rows
            ' reading SALE and TOUT give "SALE,TOUT".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                    If vtype = "" Then
                        vtype = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                    Else
                        vtype = vtype + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                    End If
                    ret = 1
                End If
            Next
            ' With nothing ticked, every row is taken, so making no selection is the same as
            ' selecting all.
            If ret = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If vtype = "" Then
                        vtype = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                    Else
                        vtype = vtype + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                    End If
                Next
            End If
            ' The list can only be empty here when the second grid has no data rows.
            If vtype = "" Then
                SK_FrmCusparty.Close()
                Exit Function
            End If

            ' A tick in row 2 gives type 1; otherwise a tick in row 3 gives 2; with neither, the
            ' type is 0. Row 2 wins if both are ticked.
            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                strtype = 1
            ElseIf Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1)) = 1 Then
                strtype = 2
            End If
            ' Check1 decides between the grouped and the ungrouped report routine.
            If SK_FrmCusparty.Check1.Checked Then selParty = True
            If selParty = False Then
                ' Pushes one entry onto the stack. Slot 0 holds the menu path with action id 5,
                ' followed by the form, connection string, print type, voucher list, and both
                ' dates as text.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Additional Report->Invoice Print Report|PMS|" & 5 'menuid for Function (Action)
                DispRecord(DispStack, 1) = myform 'add
                DispRecord(DispStack, 2) = constring 'add
                DispRecord(DispStack, 3) = CStr(strtype)
                DispRecord(DispStack, 4) = vtype
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                as_invoiceprintingreport_WithoutGrouping_200911(myform, constring, strtype, vtype)

            Else
                ' Same entry as the other branch; only the report routine called afterwards
                ' differs.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Additional Report->Invoice Print Report|PMS|" & 5 'menuid for Function (Action)
                DispRecord(DispStack, 1) = myform 'add
                DispRecord(DispStack, 2) = constring 'add
                DispRecord(DispStack, 3) = CStr(strtype)
                DispRecord(DispStack, 4) = vtype
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                as_invoiceprintingreport_WithGrouping_200911(myform, constring, strtype, vtype)
            End If

            SK_FrmCusparty.Close()

            If mPmsdb1.State = 1 Then
                mPmsdb1.Close()
            End If
            '----------------------
            myform = Nothing
            '-------------------------------
            retval11.Clear()
            ' The stack depth is returned under key "1" and the record array under key "2".
            ' retval11 is cleared first, since adding a key that is already present would raise an
            ' error.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
AA:
        ' Reached on cancel, on reject, or when the first grid is empty, and the connection is
        ' closed before leaving.
        If mPmsdb1.State = 1 Then
            mPmsdb1.Close()
        End If
        Exit Function
as_invoiceprintreport_200911_err:
        ' The function name is logged without the _MAIN suffix, so log entries from this routine
        ' carry that shorter name.
        ls.ErrorLog(Err.Description, Err.Number, "as_invoiceprintreport_200911", "EvneVex")
        Resume Next
    End Function
    End Class 
