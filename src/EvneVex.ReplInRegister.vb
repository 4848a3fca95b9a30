' Fills a report form's flex grid with replacement-in entries for one date range and a set of
' party codes, one grid row per entry, followed by a yellow total row. A single ADODB query joins
' replacein to party, and each record's twelve values are written straight into the grid while
' five running sums are kept. Failing statements are skipped, and only the connection open and the
' query stop the routine with a message box. After the grid is drawn, the report title is written
' to the user log, the progress window is closed, and the connection is released.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.OleDb
Imports System.Data.DataSet
Partial Public Class EvneVex

    ''' <summary>
    ''' myform must expose MSHFlexGrid1, Label3, Text, Show and Hide because it is used late-bound.
    ''' A non-zero letterformat keeps the form hidden and skips the progress window.
    ''' </summary>
    Public Sub ReplInRegister( _
    ByVal myform As Object, _
    ByVal constring As String, _
     ByVal p_Dt1 As Object, _
    ByVal p_Dt2 As Object, _
    ByVal cdt1 As Date, _
    ByVal cdt2 As Date, _
    ByVal P_TCOM As Object, _
    ByVal LoginOperator As String, _
    Optional ByVal RptMenuPath As String = "", _
     Optional ByVal RptLegend As String = "", _
                         Optional ByVal letterformat As Integer = 0)

        Dim pmssql As String
        Dim pmsrsData As ADODB.Recordset
        Dim pmsCn As ADODB.Connection
        Dim ppt As String
        Dim pprocess As Integer
        On Error Resume Next
        Dim mygroup As String
        Dim ErrorLog As New clsPmsErrorLog

        pmsCn = New ADODB.Connection
        pmsCn.Open(constring)
        ' If the connection cannot be opened, the error text is shown and nothing is drawn.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Sub
        End If

        Dim i As Integer
        Dim irowcount As Integer
        Dim ntamt As Double
        Dim nAmount As Double
        Dim tempcreditno As String
        Dim ncDisc As Double
        Dim ncTaxOthers As Double
        Dim ncRoundOff As Double
        Dim ncGross As Double

        pmsrsData = New ADODB.Recordset

        Dim pmsForm As Object = myform
        ' Index 0 stays unused, and headers 1 to 12 are shifted into grid columns 0 to 11 by the
        ' loop further down.
        Dim pmsheader(15) As String

        ' The dates go between # marks as given, so the caller must pass them in a form the
        ' database reads as dates. P_TCOM goes unquoted into the IN list, so it must be
        ' comma-separated codes such as "12,40,7". Sorting by val(creditno) puts "9" before "10".
        ' The LEFT JOIN keeps entries whose party is not found.
        pmssql = "select replacein.creditno AS CREDITNO,replacein.creditdate,replacein.AMOUNT AS AMOUNT,replacein.lessdiscount,REPLACEIN.prodtax,REPLACEIN.roundedoff,REPLACEIN.GROSS,REPLACEIN.refno as refno,replacein.remarks as remarks,PARTY.PNAME AS PNAME, PARTY.ADDRESS1 AS ADDRESS1, PARTY.CITY AS CITY from (replacein LEFT JOIN PARTY ON PARTY.PCODE=REPLACEIN.PCODE) where replacein.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and replacein.pcode in(" & P_TCOM & ") order by creditdate,val(creditno)"

        pmsrsData = Nothing
        pmsrsData = New ADODB.Recordset
        pmsrsData.Open(pmssql, pmsCn, CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            pmsCn.Close()
            Exit Sub
        End If
        ' The header row plus one empty row, which the first record fills; every record then adds
        ' a row, so a blank row always trails the data.
        pmsForm.MSHFlexGrid1.Rows = 2
        pmsForm.MSHFlexGrid1.Cols = 12
        pmsForm.MSHFlexGrid1.Fixedrows = 1

        If pmsrsData.RecordCount > 0 Then
            pmsrsData.MoveFirst()
        End If
        ' With letterformat non-zero no progress window is opened, and pprocess stays 0 when it is
        ' later passed to pmsCloseProcess.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        pmsForm.Text = "Replace In Report All"
        pmsForm.Label3.Font = New System.Drawing.Font(pmsForm.Label3.Font.name.ToString(), CSng(pmsForm.Label3.Font.size), System.Drawing.FontStyle.Bold)
        pmsForm.Label3.Text = "Replace In Report All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        pmsheader(1) = "RPL NO"
        pmsheader(2) = "RPL DATE"
        pmsheader(3) = "PARTY NAME"
        pmsheader(4) = "ADDRESS"
        pmsheader(5) = "CITY"
        pmsheader(6) = "AMT"
        pmsheader(7) = "DISC"
        pmsheader(8) = "TAX"
        pmsheader(9) = "ROUND OFF"
        pmsheader(10) = "GROSS"
        pmsheader(11) = "REF NO"
        pmsheader(12) = "REMARKS"
        For i = 0 To 11
            pmsForm.MSHFlexGrid1.TextMatrix(0, i) = pmsheader(i + 1)
        Next i

        pmsForm.MSHFlexGrid1.ColWidth(0) = 1000
        pmsForm.MSHFlexGrid1.ColWidth(1) = 1100
        pmsForm.MSHFlexGrid1.ColWidth(2) = 3000
        pmsForm.MSHFlexGrid1.ColWidth(3) = 3000
        pmsForm.MSHFlexGrid1.ColWidth(4) = 2000
        pmsForm.MSHFlexGrid1.ColWidth(5) = 1700
        pmsForm.MSHFlexGrid1.ColWidth(6) = 1500
        pmsForm.MSHFlexGrid1.ColWidth(7) = 1500
        pmsForm.MSHFlexGrid1.ColWidth(8) = 1600
        pmsForm.MSHFlexGrid1.ColWidth(9) = 1800
        pmsForm.MSHFlexGrid1.ColWidth(10) = 2000
        pmsForm.MSHFlexGrid1.ColWidth(11) = 2500


        ' In the flex grid, 1 aligns a column left and 7 aligns it right. Here the amount columns
        ' 5 to 9 and the ref-no column 10 are right-aligned.
        pmsForm.MSHFlexGrid1.ColAlignment(0) = 1
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(0) = 1
        pmsForm.MSHFlexGrid1.ColAlignment(1) = 1
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(1) = 1
        pmsForm.MSHFlexGrid1.ColAlignment(2) = 1
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(2) = 1
        pmsForm.MSHFlexGrid1.ColAlignment(3) = 1
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(3) = 1
        pmsForm.MSHFlexGrid1.ColAlignment(4) = 1
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(4) = 1
        pmsForm.MSHFlexGrid1.ColAlignment(5) = 7
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(5) = 7
        pmsForm.MSHFlexGrid1.ColAlignment(6) = 7
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(6) = 7
        pmsForm.MSHFlexGrid1.ColAlignment(7) = 7
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(7) = 7
        pmsForm.MSHFlexGrid1.ColAlignment(8) = 7
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(8) = 7
        pmsForm.MSHFlexGrid1.ColAlignment(9) = 7
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(9) = 7
        pmsForm.MSHFlexGrid1.ColAlignment(10) = 7
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(10) = 7
        pmsForm.MSHFlexGrid1.ColAlignment(11) = 1
        pmsForm.MSHFlexGrid1.ColAlignmentFixed(11) = 1

        nAmount = 0
        ncDisc = 0
        ncTaxOthers = 0
        ntamt = 0
        ncRoundOff = 0
        ncGross = 0
        irowcount = 1
        i = 0
        ppt = "Replace In Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        If letterformat = 0 Then
            pprocess = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", ppt)
        End If
        If pmsrsData.RecordCount > 0 Then
            pmsrsData.MoveFirst()
        End If
        Dim npbar As Long
        npbar = pmsrsData.RecordCount
        Do While pmsrsData.EOF = False
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 0) = LTrim(RTrim(pmsrsData.Fields("creditno").Value))
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 1) = Format(pmsrsData.Fields("creditdate").Value, "dd/MM/yy")
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 2) = pmsrsData.Fields("pname").Value
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 3) = pmsrsData.Fields("address1").Value
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 4) = pmsrsData.Fields("city").Value
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 5) = Format(pmsrsData.Fields("amount").Value, "########0.00")

            ' Each value is first formatted to two decimals and then added back as a number, so
            ' every total sums the rounded figures the grid shows and matches its column.
            nAmount = nAmount + CStr(Format(pmsrsData.Fields("amount").Value, "########0.00"))
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 6) = Format(pmsrsData.Fields("lessdiscount").Value, "########0.00")
            ncDisc = ncDisc + CStr(Format(pmsrsData.Fields("lessdiscount").Value, "########0.00"))
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 7) = Format(pmsrsData.Fields("prodtax").Value, "########0.00")
            ncTaxOthers = ncTaxOthers + CStr(Format(pmsrsData.Fields("prodtax").Value, "########0.00"))
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 8) = Format(pmsrsData.Fields("roundedoff").Value, "########0.00")
            ncRoundOff = ncRoundOff + CStr(Format(pmsrsData.Fields("roundedoff").Value, "########0.00"))
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 9) = Format(pmsrsData.Fields("gross").Value, "########0.00")
            ncGross = ncGross + CStr(Format(pmsrsData.Fields("gross").Value, "########0.00"))
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 10) = pmsrsData.Fields("refno").Value
            ' Remarks goes through ToString, so a null remark gives an empty cell instead of a
            ' failed assignment.
            pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 11) = pmsrsData.Fields("remarks").Value.ToString

            pmsForm.MSHFlexGrid1.Rows = pmsForm.MSHFlexGrid1.Rows + 1
            irowcount = irowcount + 1
            ' i counts the entries for the "Total :" label, and irowcount tracks the next grid row
            ' to write.
            i = i + 1
            pmsrsData.MoveNext()
        Loop
        ' The recordset is closed before the totals are written, because only the running sums are
        ' needed from here on.
        If Not IsNothing(pmsrsData) Then
            If pmsrsData.State = ADODB.ObjectStateEnum.adStateOpen Then
                pmsrsData.Close()
            End If
            pmsrsData = Nothing
        End If
        ' This leaves the trailing blank row in place and puts the totals one row lower. With 3
        ' entries, rows 1 to 3 hold data, row 4 is blank, row 5 holds the totals, and the final
        ' added row 6 is blank.
        pmsForm.MSHFlexGrid1.Rows = pmsForm.MSHFlexGrid1.Rows + 1
        irowcount = irowcount + 1

        ' CellBackColor paints the current cell, so Row and Col must be set before each yellow
        ' fill.
        pmsForm.MSHFlexGrid1.Row = irowcount
        pmsForm.MSHFlexGrid1.Col = 2
        pmsForm.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' Str gives a positive count a leading space, which is trimmed, so 3 entries read "Total :
        ' 3".
        pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 2) = "Total : " & LTrim(RTrim(Str(i)))
        pmsForm.MSHFlexGrid1.Row = irowcount
        pmsForm.MSHFlexGrid1.Col = 5
        pmsForm.MSHFlexGrid1.CellBackColor = Color.Yellow
        pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 5) = Format(nAmount, "########0.00")
        pmsForm.MSHFlexGrid1.Row = irowcount
        pmsForm.MSHFlexGrid1.Col = 6
        pmsForm.MSHFlexGrid1.CellBackColor = Color.Yellow
        pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 6) = Format(ncDisc, "########0.00")
        pmsForm.MSHFlexGrid1.Row = irowcount
        pmsForm.MSHFlexGrid1.Col = 7
        pmsForm.MSHFlexGrid1.CellBackColor = Color.Yellow
        pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 7) = Format(ncTaxOthers, "########0.00")
        pmsForm.MSHFlexGrid1.Row = irowcount
        pmsForm.MSHFlexGrid1.Col = 8
        pmsForm.MSHFlexGrid1.CellBackColor = Color.Yellow
        pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 8) = Format(ncRoundOff, "########0.00")
        pmsForm.MSHFlexGrid1.Row = irowcount
        pmsForm.MSHFlexGrid1.Col = 9
        pmsForm.MSHFlexGrid1.CellBackColor = Color.Yellow
        pmsForm.MSHFlexGrid1.TextMatrix(irowcount, 9) = Format(ncGross, "########0.00")
        pmsForm.MSHFlexGrid1.Rows = pmsForm.MSHFlexGrid1.Rows + 1

        ' The log gets the form title and at most the first 200 characters of the heading label.
        SK_ModGlobal.WriteUserlog(pmsForm.Text, Mid(pmsForm.Label3.Text, 1, 200), constring, LoginOperator)
        SK_ModGlobal.pmsCloseProcess(pprocess)

        ' The form reference and recordset are dropped and a collection is forced so the COM
        ' objects can be released after the connection closes.
        pmsForm = Nothing
        pmsCn.Close()
        pmsrsData = Nothing
        GC.Collect()
    End Sub

End Class
