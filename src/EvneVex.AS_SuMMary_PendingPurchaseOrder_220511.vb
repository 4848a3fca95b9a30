' Builds a pending purchase order summary in a form's flex grid, with one row per party. A grouped
' query totals each party's orders within the date range and a checked list of party codes. For
' each party row a helper gives the received amount, with transfer-ins added when includeTin is
' set. The pending amount is the ordered amount minus the received amount. A grand total row, a
' progress dialog with cancel checks and a user log entry finish the report, and two helpers build
' the numeric IN list and read one aggregated purchase or transfer-in figure.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
#Region "Pending Purchase Order [SuMmaRY]"
    '---------------------- Logic Change Date 22052011 ---------------------
    '-----------------------------------------------------------------------
    Private Sub AS_SuMMary_PendingPurchaseOrder_220511(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal cCode As String, Optional ByVal includeTin As Boolean = False, Optional ByVal SearchOn As String = "sdate", Optional ByVal LoginOperator As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Errors are ignored and the failing statement is skipped, so a failed connection or query
        ' leaves the grid with only its header instead of raising an exception.
        On Error Resume Next
        Dim NError As New clsPmsErrorLog
        Dim conn1 As New ADODB.Connection
        Dim dt1 As Date
        Dim dt2 As Date
        Dim rst As Long
        Dim Value0 As Double
        Dim Value1 As Double
        Dim Value2 As Double
        Dim ProgressID As Integer
        Dim iRow As Integer
        Dim DispStr2 As String
        Dim sno As Long
        Dim CheckOnColumn As String
        Dim DispStr3 As String
        Dim RetVal As Long
        Dim CurrentRow As String
        Dim TotalRecords As Long
        Dim TOrdVal As Double
        Dim TRecVal As Double
        Dim TPendVal As Double
        Dim flg As Boolean
        Dim isblank As Boolean
        Dim rstSelect As New ADODB.Recordset
        Dim ordamt, recamt, pendamt As Double

        Dim OrderQty As Double
        Dim ReceiveQty As Double
        Dim INPQty As Double
        Dim PMadeQty As Double
        Dim BatchNameField As String
        Dim TPMadeQty As Double
        '********************************************** Set Report Parameters

        conn1.Open(constring)

        ' LetterFormat 0 shows the form; any other value hides it, but the grid is still filled
        ' the same way.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Label3.Text = "Pending Purchase Order (SuMMary)  From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "Pending Purcahse Order Report [SuMMary]"


        ' The grid is reset to its header row with five columns; alignment 1 left-aligns the text
        ' columns and 7 right-aligns the three amount columns.
        With myform.MSHFlexGrid1
            .Rows = 1
            .set_Cols(5)
            .set_TextMatrix(0, 0, "COMPANY NAME")
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)
            .set_ColWidth(0, 2500)

            .set_TextMatrix(0, 1, "CITY")
            .set_ColAlignment(1, 1)
            .set_ColAlignmentFixed(1, 1)
            .set_ColWidth(1, 1500)

            .set_TextMatrix(0, 2, "ORD AMT")
            .set_ColAlignment(2, 7)
            .set_ColAlignmentFixed(2, 7)
            .set_ColWidth(2, 1500)

            .set_TextMatrix(0, 3, "REC AMT")
            .set_ColAlignment(3, 7)
            .set_ColAlignmentFixed(3, 7)
            .set_ColWidth(3, 1500)

            .set_TextMatrix(0, 4, "PEND AMT")
            .set_ColAlignment(4, 7)
            .set_ColAlignmentFixed(4, 7)
            .set_ColWidth(4, 1500)
        End With

        ' Dates go in as inclusive #MM/dd/yyyy# literals, and the LEFT JOIN keeps orders whose
        ' party row is missing, which then show as BLANK in the name column.
        DispStr2 = "SELECT party.pname, companyorder.pcode, party.city, SUM(companyorder.total) AS OrdAmt" & _
                                            " FROM companyorder LEFT JOIN party ON companyorder.pcode = party.pcode" & _
                                            " where companyorder.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and companyorder.pcode in (" & AS_PartyCodeList_220511(cCode) & ")" & _
                                            " GROUP BY party.pname, companyorder.pcode, party.city" & _
                                            " order by party.pname"


        ' Any recordset left open is closed and replaced, so the query below always opens on a
        ' fresh object.
        If rstSelect.State = 1 Then
            rstSelect.Close()
        End If
        rstSelect = Nothing

        rstSelect = New ADODB.Recordset


        ' Cursor type 3 is a static cursor, which gives the RecordCount and AbsolutePosition
        ' values the loop relies on.
        rstSelect.Open(DispStr2, conn1, 3)
        CheckOnColumn = ""

        sno = 0
        Value0 = 0
        Value1 = 0
        Value2 = 0
        RetVal = 0
        TOrdVal = 0
        TRecVal = 0
        TPendVal = 0

        If rstSelect.State = 1 AndAlso rstSelect.RecordCount > 0 Then
            Do While Not rstSelect.EOF
                ' The record at position 1 opens the progress dialog, and each later record checks
                ' it for a cancel. A cancel exits before the user log is written and before
                ' pmsCloseProcess runs.
                iRow = rstSelect.AbsolutePosition
                rst = iRow
                CurrentRow = "Pending Purchase Order (SuMMary) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(rst) = 1 Then
                    ProgressID = pmsSetProcess("Please Wait !!! Preparing Report.....", CurrentRow)
                Else
                    '  in case of process being cancelled.
                    If pmsProcessStatus(ProgressID, "") Then
                        rstSelect.Close()
                        conn1.Close()
                        Exit Sub
                    End If
                End If
                DispStr3 = "Gathering Information....."
                With myform.MSHFlexGrid1
                    .Rows += 1
                    .set_TextMatrix(.Rows - 1, 0, IIf(IsDBNull(rstSelect("pname").Value), "BLANK", rstSelect("pname").Value))
                    .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rstSelect("city").Value), "", rstSelect("city").Value))
                    .set_TextMatrix(.Rows - 1, 2, Format(rstSelect("ordamt").Value, "#0.00"))
                    Value0 = Value0 + rstSelect("ordamt").Value
                    TOrdVal = TOrdVal + rstSelect("ordamt").Value
                    pendamt = 0
                    ' The REC AMT column holds the helper's "purchase" figure for the party, plus
                    ' its "transferin" figure when includeTin is True.
                    pendamt = AS_GetRequiredAmtForCompany_220511(rstSelect("pcode").Value, "purchase", SearchOn, constring)
                    If includeTin = True Then
                        pendamt = pendamt + AS_GetRequiredAmtForCompany_220511(rstSelect("pcode").Value, "transferin", SearchOn, constring)
                    End If
                    .set_TextMatrix(.Rows - 1, 3, Format(pendamt, "#0.00"))
                    Value1 = Value1 + pendamt
                    TRecVal = TRecVal + pendamt
                    PMadeQty = 0


                    ' Pending is computed from the formatted text of columns 2 and 3, so both are
                    ' rounded to two decimals first. For example, "1500.00" minus "1200.50" gives
                    ' 299.50.
                    PMadeQty = Val(.get_TextMatrix(.Rows - 1, 2)) - Val(.get_TextMatrix(.Rows - 1, 3))

                    .set_TextMatrix(.Rows - 1, 4, Format(PMadeQty, "#0.00"))
                    Value2 = Value2 + PMadeQty
                    TPendVal = TPendVal + PMadeQty
                End With
                sno = sno + 1
                rstSelect.MoveNext()
            Loop
        End If

        ' The total row appears only when more than one party row was added. Three rows are
        ' appended and the totals go in the middle one, leaving a blank row above and below.
        If sno > 1 Then
            With myform.MSHFlexGrid1
                .Rows += 3
                .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & CType(sno, String))
                .set_TextMatrix(.Rows - 2, 2, Format(TOrdVal, "#0.00"))
                .set_TextMatrix(.Rows - 2, 3, Format(TRecVal, "#0.00"))
                .set_TextMatrix(.Rows - 2, 4, Format(TPendVal, "#0.00"))
                ' Cell colour and bold apply to the current Row and Col, so each total cell is
                ' selected in turn; the CITY column is left plain.
                .Row = .Rows - 2
                .Col = 0
                .CellBackColor = System.Drawing.Color.Yellow
                .CellFontBold = True
                .Col = 2
                .CellBackColor = System.Drawing.Color.Yellow
                .CellFontBold = True
                .Col = 3
                .CellBackColor = System.Drawing.Color.Yellow
                .CellFontBold = True
                .Col = 4
                .CellBackColor = System.Drawing.Color.Yellow
                .CellFontBold = True
            End With
        End If
        ' Freezes the header row and moves the selection to the first data row.
        With myform.MSHFlexGrid1
            .Col = 0
            .Row = 1
            .FixedRows = 1

        End With
        ' The log gets the form title and the first 200 characters of the range label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(ProgressID)

        conn1.Close()
        rstSelect = Nothing
        GC.Collect()

    End Sub
    ''' <summary>
    ''' Splits a comma-separated code string and keeps only items that parse as Long, rewritten in
    ''' invariant form. For example, " 12, x,007" gives "12,7", so only numbers reach the SQL IN
    ''' list.
    ''' </summary>
    Private Function AS_PartyCodeList_220511(ByVal codes As String) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        If codes IsNot Nothing Then
            For Each item As String In codes.Split(","c)
                Dim code As Long
                If Long.TryParse(item.Trim(), code) Then
                    parts.Add(code.ToString(System.Globalization.CultureInfo.InvariantCulture))
                End If
            Next
        End If
        ' With no valid codes the list becomes NULL, so "IN (NULL)" matches no rows instead of
        ' leaving an empty list.
        If parts.Count = 0 Then Return "NULL"
        Return String.Join(",", parts.ToArray())
    End Function
    ''' <summary>
    ''' Returns one aggregated value from purchase or transfer-in detail lines for a product and
    ''' party, filtered on the header date column named by DateFld and on the range in cdt1 and
    ''' cdt2. The query groups by pno1, so SumFld must be an aggregate expression. The result is 0
    ''' when no line matches.
    ''' </summary>
    Public Function AS_GetDataFromPurchaseTIN_220511(ByVal PrdCode As Long, ByVal cCode As Long, ByVal Tblname As String, ByVal SumFld As String, ByVal DateFld As String, ByVal constring As String) As Double

        On Error Resume Next
        Dim NError As New clsPmsErrorLog

        Dim DispStr1 As String

        Dim conn1 As New ADODB.Connection

        conn1.Open(constring)

        Dim RetVal As Double
        Dim Flds As Integer

        Dim CSId As Integer
        Dim BName As String

        RetVal = 0
        Dim pqty1 As Integer
        Dim DispStr2 As String

        DispStr2 = ""

        Dim rst2 As New ADODB.Recordset

        ' Only these two table names build a query; each joins the header table to its detail
        ' table through sno.
        If Tblname = "purchasedetail" Then
            DispStr1 = "SELECT  " & SumFld & " AS RetVal, purchasedetail.pno1" & _
              " FROM  (purchase LEFT OUTER JOIN purchasedetail ON purchase.sno = purchasedetail.sno)" & _
              " WHERE (purchasedetail.pno1 = " & PrdCode & ") AND (purchase.pcode = " & cCode & ") AND " & _
             " (purchase." & DateFld & " BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#)" & _
             " GROUP BY purchasedetail.pno1"
        ElseIf Tblname = "transferindetail" Then
            DispStr1 = "SELECT  " & SumFld & " AS RetVal, transferindetail.pno1" & _
              " FROM  (transferin LEFT OUTER JOIN transferindetail ON transferin.sno = transferindetail.sno)" & _
              " WHERE (transferindetail.pno1 = " & PrdCode & ") AND (transferin.pcode = " & cCode & ") AND " & _
             " (transferin." & DateFld & " BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#)" & _
             " GROUP BY transferindetail.pno1"
        End If

        rst2.Open(DispStr1, conn1, 3)

        ' Product and party are fixed in the WHERE clause, so at most one group comes back, and
        ' its first column is the aggregate.
        If rst2.RecordCount > 0 Then
            RetVal = rst2.Fields(0).Value
        End If

        rst2.Close()

        ' The connection is closed only if it actually opened, since an open failure was skipped
        ' by the error handler.
        If conn1.State = 1 Then
            conn1.Close()
        End If
        Return RetVal
    End Function
#End Region
End Class
