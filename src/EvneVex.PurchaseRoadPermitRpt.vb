' Builds an on-screen register of purchases that have a road permit number between two dates,
' filling the flex grid on the passed form from an ADO query that joins each purchase to its
' party. The caption and heading are set first, then the header row, column widths and alignments,
' and then one grid row per record in date and party order while a progress message runs. A final
' highlighted row shows the record count and the summed gross. After that the progress message is
' closed, a user log entry is written and the connection is closed.
Option Strict Off
Option Explicit On

Imports ADODB
Imports EvneVex.SK_ModGlobal

Partial Public Class EvneVex

    ''' <summary>
    ''' The string bounds p_Dt1 and p_Dt2 filter the query, while cdt1 and cdt2 appear only in the
    ''' heading and progress text, so the caller must keep both pairs describing the same range.
    ''' </summary>
    Public Sub PurchaseRoadPermitRpt(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        'Report for PurchaseRoadPermit
        Dim sino As Integer
        Dim PName As String
        Dim PAddress As String
        Dim PAddress1 As String
        Dim PAddress2 As String
        Dim PAddress3 As String
        Dim PAddress4 As String
        Dim PAddress5 As String
        Dim PAddress6 As String
        Dim PCstNo As String
        Dim PCode As Long
        Dim Total As Double
        Dim Msg As String
        Dim msgTitle As String
        Dim sc As Integer
        Dim tPrt As Long
        Dim ttx As String
        Dim LineNo As Long
        Dim tmpMsg As String

        ' From here a failing statement is skipped and the next one runs, so a failed connection,
        ' query or grid call does not stop the sub; a field that cannot be converted for a cell
        ' skips only that assignment.
        On Error Resume Next

        Dim pmserror As New clsPmsErrorLog

        'open db connection
        Dim oconpes As New ADODB.Connection()
        oconpes.Open(constring)

        Dim Sql As String
        Dim mycount As Integer
        Dim i As Integer
        Dim tmpPcode As Long
        Dim tmppcat As Long
        Dim tmpVcode As Long
        Dim tmptcode As Long
        Dim tmpAmount As Double
        Dim showmessage As String
        Dim tmpmessage As String
        Dim msgCounter As Integer
        Dim SlNo As Integer
        Dim memotype As String
        Dim refNo As Integer
        Dim ors As New ADODB.Recordset
        Dim ReportTitle1(14) As String

        ' A nonzero letterformat hides the form instead of showing it, and the grid is filled the
        ' same way in both cases.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        '25/04/2008
        Sql = "select count(*) as pq from purchase LEFT JOIN PARTY ON PARTY.PCODE =PURCHASE.PCODE where (sdate between ? and ?  and len(ltrim(rtrim(rdpermitno))) > 0)"
        ' Rows are kept only when the road permit number is not blank after trimming; through the
        ' left join a purchase without a matching party still appears, with empty party columns.
        Sql = "select purchase.*,PARTY.PNAME,PARTY.ADDRESS1,PARTY.ADDRESS2,PARTY.CITY,party.bstno from purchase LEFT JOIN PARTY ON PARTY.PCODE =PURCHASE.PCODE where (sdate between ? and ?  and len(ltrim(rtrim(rdpermitno))) > 0) order by [sdate],PARTY.pcode"
        Dim ocmd As New ADODB.Command()
        ocmd.ActiveConnection = oconpes
        ocmd.CommandType = CommandTypeEnum.adCmdText
        ocmd.CommandText = Sql
        ' The two ? placeholders are bound in order to these string parameters, so p_Dt1 must be
        ' the lower bound for BETWEEN to return rows, and any conversion to the sdate type happens
        ' in the database.
        ocmd.Parameters.Append(ocmd.CreateParameter("pDt1", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, p_Dt1))
        ocmd.Parameters.Append(ocmd.CreateParameter("pDt2", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, p_Dt2))
        ors = Nothing
        ors = New ADODB.Recordset
        ' A static cursor is opened so that RecordCount and AbsolutePosition, both used below,
        ' hold real values.
        ors.Open(ocmd, , CursorTypeEnum.adOpenStatic)

        ' Three rows give the fixed header at index 0 plus room for the first data row; each
        ' record then adds one more row.
        myform.MSHFlexGrid1.Rows = 3

        myform.MSHFlexGrid1.set_Cols(14)

        myform.MSHFlexGrid1.FixedRows = 1

        If ors.RecordCount > 0 Then
            ors.MoveFirst()
        End If

        myform.text = "||Accounts Register Purchase Road Permit ||"

        If (h_cdt1 = cdt1) Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Label3.text = "Purchase Road Permit Accounts Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Label3.text = "Purchase Road Permit Accounts Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If


        ReportTitle1(1) = "SNO"
        ReportTitle1(2) = "S Date"
        ReportTitle1(3) = "INV NO"
        ReportTitle1(4) = "INV DATE"
        ReportTitle1(5) = "COMPANY NAME"
        ReportTitle1(6) = "ADDRESS & PLACE"
        ReportTitle1(7) = "CASES"
        ReportTitle1(8) = "TRANSPORT"
        ReportTitle1(9) = "GROSS"
        ReportTitle1(10) = "ROAD PERMIT NO"
        ReportTitle1(11) = "LR NO"
        ReportTitle1(12) = "LR DATE"
        ReportTitle1(13) = "PRODUCT DESC"
        ReportTitle1(14) = "VAT NO"

        Dim TempReportTitle As Integer

        TempReportTitle = 0

        ' The title array is filled from index 1, so column n takes ReportTitle1(n + 1): column 0
        ' gets SNO and column 13 gets VAT NO.
        Do While TempReportTitle <= 13
            myform.MSHFlexGrid1.set_TextMatrix(0, TempReportTitle, ReportTitle1(TempReportTitle + 1))
            TempReportTitle = TempReportTitle + 1
        Loop

        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 3000)
        myform.MSHFlexGrid1.set_ColWidth(5, 3000)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 3000)
        myform.MSHFlexGrid1.set_ColWidth(8, 2500)
        myform.MSHFlexGrid1.set_ColWidth(9, 2500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1200)
        myform.MSHFlexGrid1.set_ColWidth(11, 1100)
        myform.MSHFlexGrid1.set_ColWidth(12, 2200)
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)

        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)

        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)

        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)

        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)

        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)

        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)

        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 1)

        ' Gross in column 8 gets alignment 7, right-centred in the flex grid constants, while the
        ' other columns use 1, left-centred, for both data and fixed cells.
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)

        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)

        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 1)

        myform.MSHFlexGrid1.set_ColAlignment(12, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 1)

        myform.MSHFlexGrid1.set_ColAlignment(13, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(13, 1)

        ' sino is the grid row for the next record, starting below the header, and mycount counts
        ' the records written for the total line.
        sino = 1
        mycount = 0

        Do While Not ors.EOF

            ' AbsolutePosition is 1 for the first record, which starts the progress message; its
            ' counter is kept for the status checks on later records and for the final close.
            LineNo = (ors.AbsolutePosition)

            tmpMsg = "Purchase Road Permit Accounts Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            If Val(LineNo) = 1 Then
                msgCounter = pmsSetProcess("Please Wait !!! Preparing Report.....", tmpMsg)
            Else
                ' A True return ends the report here, before the total row and the user log entry.
                If pmsProcessStatus(msgCounter, "") Then
                    ors.Close()
                    oconpes.Close()
                    Exit Sub
                End If
            End If

            showmessage = "Gathering Information....."

            myform.MSHFlexGrid1.set_TextMatrix(sino, 0, ors.Fields("sno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(sino, 1, Format(ors.Fields("sdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(sino, 2, ors.Fields("invno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(sino, 3, Format(ors.Fields("invdate").Value, "dd/MM/yy"))

            tPrt = ors.Fields("pcode").Value

            myform.MSHFlexGrid1.set_TextMatrix(sino, 4, ors.Fields("pname").Value)

            ttx = ""

            ' address2 and city are each added after a comma only when they are not blank after
            ' trimming, so address1 "A", address2 "  " and city "C" give "A, C".
            ttx = ttx + ors.Fields("address1").Value

            If Len(LTrim(RTrim(ors.Fields("address2").Value))) > 0 Then
                ttx = ttx + ", " + ors.Fields("address2").Value
            End If

            If Len(LTrim(RTrim(ors.Fields("city").Value))) > 0 Then
                ttx = ttx + ", " + ors.Fields("city").Value
            End If

            myform.MSHFlexGrid1.set_TextMatrix(sino, 5, ttx)

            myform.MSHFlexGrid1.set_TextMatrix(sino, 6, ors.Fields("nofcases").Value)

            myform.MSHFlexGrid1.set_TextMatrix(sino, 7, ors.Fields("transport").Value)
            ' The format keeps at least one integer digit and always two decimals, so 1234.5 shows
            ' as 1234.50 and 0.456 as 0.46.
            myform.MSHFlexGrid1.set_TextMatrix(sino, 8, Format(ors.Fields("gross").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(sino, 9, ors.Fields("rdpermitno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(sino, 10, ors.Fields("lrno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(sino, 11, Format(ors.Fields("lrdate").Value, "dd/MM/yy"))
            ' Column 12 gets the same fixed text for every record rather than a field value.
            myform.MSHFlexGrid1.set_TextMatrix(sino, 12, "H. L. Medicine")

            ' The running total adds the raw gross value, not the rounded text shown in the cell.
            Total = Total + ors.Fields("gross").Value

            myform.MSHFlexGrid1.set_TextMatrix(sino, 13, ors.Fields("BSTNO").Value)

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            sino = sino + 1
            mycount = mycount + 1

            ors.MoveNext()
        Loop

        If Not IsNothing(ors) Then
            If ors.State = 1 Then ors.Close()
            ors = Nothing
        End If

        ' After N records the data fills rows 1 to N and sino is N + 1; this step moves it to N +
        ' 2, so with two records the total goes in row 4, row 3 stays empty and Rows becomes 6.
        sino = sino + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        myform.MSHFlexGrid1.Row = sino
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        ' Setting Row and col first selects the cell that cellbackcolor colours; the label carries
        ' the record count, for example TOTAL : 2.
        myform.MSHFlexGrid1.set_TextMatrix(sino, 4, "TOTAL : " & Val(mycount))

        '23/04/08

        myform.MSHFlexGrid1.Row = sino
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        ' The gross total uses the same format as the data column, so it lines up under the
        ' amounts.
        myform.MSHFlexGrid1.set_TextMatrix(sino, 8, Format(Total, "########0.00"))


        ' When no record was read, the counter is still 0 because the progress message was never
        ' started.
        pmsCloseProcess(msgCounter)

        ' The log receives the form caption and at most the first 200 characters of the heading.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        'clean conmputer memory
        oconpes.Close()

        ors = Nothing
        ' Forcing a collection here lets the dropped ADO wrapper objects be collected now rather
        ' than at a later collection.
        GC.Collect()

    End Sub

End Class
