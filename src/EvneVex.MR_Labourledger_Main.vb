' Runs the labour ledger report. It first settles the report date range, then lets the user pick
' labour names and document types on a selection form. It records the chosen parameters on a
' display stack and passes them to MR_Labourledger. Dates travel through the shared cdt1 and cdt2
' values, which may be replaced by the company's financial year or by the date dialog.
' Sk_LoadCusparty must fill SK_FrmCusparty before its grids are read. The updated stack counter
' and records come back together in retval11.
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Partial Public Class EvneVex

    Public Function MR_Labourledger_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, a failing statement is skipped and the next one runs, so a failed
        ' query or grid read leaves earlier values in place instead of stopping the report.
        On Error Resume Next
        Dim j As Object
        Dim objErrorlog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
     


        ' cdt1 and cdt2 are not declared in this method; they hold the working date range that the
        ' later steps read and pass on.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim ysplit As Integer
        Dim fieldlen As Integer

        Dim X As Integer
        Dim cipheryesno As Integer

        Dim SQL As String
        Dim today As Date
        Dim start_date As Date
        Dim cmyear As String
        Dim fromdate As String
        Dim todate As String
        Dim mysqlquery As String
        Dim Gridnamefor_report As String
        Dim Filter As String
        Dim StrTrnDateFilter As String
       
        Dim savetablename As String
        Dim reportfilterat30 As Integer
        Const abc As Integer = 0
        Dim strSearchOn As String


        Dim rsPara As ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim sSql As String
        Dim FileName, Title, search, SelectionFormula, Mtitle As String
        Dim NmProdCode As String
        Dim CmpName As String
        Dim CmpAdd As String
        Dim StrPara As String
        Dim strcompany As String
        Dim Mheading As String
        Dim strAcGroup As String
        Dim strCusParty As String
        Dim STRGODOWN As String
        Dim STRCATEGORY As String
        Dim StrColumes As String
        Dim StrPrdPara As String
        Dim ColName As String
        Dim StrTitl() As String
        Dim txtReportDateFrom As String
        Dim txtReportDateTo As String
        Dim showsetcommodityrelatedquery As Integer
        Dim master_ AS INTEGER
        Dim from_date As String
        Dim to_date As String


        If UseReportDateUniv = False Then

            Dim rssetting As ADODB.Recordset
            Dim rssettingsql As String
            rssetting = New ADODB.Recordset
            rssettingsql = "SELECT yearfrom, yearto,prefix From company"
            rssetting.Open(rssettingsql, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Comparing a Date with "12:00:00 AM" converts the string to midnight on the minimum
            ' date, which is the value of an unset Date. Missing dates therefore fall back to the
            ' company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rssetting.Fields("yearfrom").Value

                cdt1.AddDays(-1)
                cdt2 = rssetting.Fields("yearto").Value

                cdt1.AddDays(1)
                start_date = rssetting.Fields("yearfrom").Value

                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If

            rssetting.Close()
            ' In this branch the date dialog is always shown. A return of 5 ends the function
            ' without running the report, after the connection is closed.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' When the universal report date is used, the dialog appears only if a date is missing
            ' or unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' These month-first strings are what gets stored on the stack and passed to the report,
        ' alongside the Date values.
        from_date = Format(cdt1, "MM/dd/yyyy")
        to_date = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        Dim labourstr As String
        ' Null or empty labour names are listed as 'BLANK' so that they still appear as one
        ' selectable row. DISTINCT keeps one row per name.
        labourstr = "select distinct iif(isnull(labourName) OR labourName='','BLANK',labourName) as pname from  PurchaseLabourDetail "




        Dim labourname As String
        Call Sk_LoadCusparty(labourstr, 0, "Labour", "2500", "1", 1, cn, 0, "", "Group by Name", "By Purchase,By Chalan", 1, "Labour", "2500", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Dim cus As Integer
        Dim frmrowcnt As Object
        Dim cusLabourCode As String
        Dim cntLabourCode As Integer
        Dim cuscnt As Integer
        Dim frmcolcnt, pcusindicate, mastercount As Object
        ' A ticked reject box means the user cancelled the selection.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        ' A grid with one row has only its header, so no labour names exist.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            MsgBox("No Record Found!")
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            cn.Close()
            Exit Function
        End If
        cntLabourCode = 0
        ' A value of 1 in column 1 marks a ticked row, and column 2 holds the name. Single quotes
        ' are doubled for SQL, so ticking O'Neil and Ram gives 'O''Neil','Ram'.
        For frmrowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(frmrowcnt, 1) = 1 Then
                If cusLabourCode = "" Then
                    cusLabourCode = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(frmrowcnt, 2), "'", "''") + "'"
                Else
                    cusLabourCode = cusLabourCode & "," & "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(frmrowcnt, 2), "'", "''") + "'"
                End If
                cntLabourCode = 1
            End If
        Next
        ' When nothing is ticked, every listed name is included.
        If cntLabourCode = 0 Then

            For frmrowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cusLabourCode = "" Then
                    cusLabourCode = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(frmrowcnt, 2), "'", "''") + "'"

                Else
                    cusLabourCode = cusLabourCode & "," & "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(frmrowcnt, 2), "'", "''") + "'"
                End If
            Next
        End If
        Dim doPurchase As Integer = 0
        Dim doChallan As Integer = 0

        ' Rows 1 and 2 of the second grid stand for purchase and challan. Ticking neither turns
        ' both on.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            doPurchase = 1
        End If

        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            doChallan = 1
        End If

        If doPurchase = 0 And doChallan = 0 Then
            doPurchase = 1
            doChallan = 1
        End If

        Dim detailview As Integer = 0
        If SK_FrmCusparty.Check1.Checked = True Then
            detailview = 1
        Else
            detailview = 0
        End If

        ' The form is closed only after all its grids and its check box have been read.
        SK_FrmCusparty.Close()

        cn.Close()

        ' DispStack is passed ByVal, so the incremented counter reaches the caller only through
        ' retval11. Columns 0 to 10 hold the report key and the same parameters given to
        ' MR_Labourledger.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Labour Ledger" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring

        DispRecord(DispStack, 3) = from_date
        DispRecord(DispStack, 4) = to_date
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cusLabourCode
        DispRecord(DispStack, 8) = CStr(detailview)
        DispRecord(DispStack, 9) = CStr(doPurchase)
        DispRecord(DispStack, 10) = CStr(doChallan)


        MR_Labourledger(myform, constring, from_date, to_date, cdt1, cdt2, cusLabourCode, detailview, doPurchase, doChallan, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' retval11 is cleared first so that only keys "1" and "2" are returned, holding the
        ' counter and the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
