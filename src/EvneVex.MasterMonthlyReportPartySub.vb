' Fills the caller's MSHFlexGrid with a monthly report grouped by report type, area and party,
' reading records from a query sorted by Type1, Area, Hqr, Sdate and Type2. Each record is placed
' by matching its sMonth text to the grid's row-0 headers, so those headers must be filled before
' the call. One pass over the recordset adds a yellow header row for each Type, a bold row for
' each Area and a data row for each Hqr. Meanwhile AryMonth keeps per-column totals for the
' current area and AryMonth1 keeps them for the current type. Type total rows are written on each
' type change and once after the loop, then the form is titled, shown and logged.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex


    ''' <summary>
    ''' myform is used late-bound and must expose MSHFlexGrid1, Label3, Text and Show. P_TName is
    ''' run as the query text with an Order By clause appended, so it must be a statement that can
    ''' take one. cddt1 and cddt2 only feed the title.
    ''' </summary>
    Sub MasterMonthlyReportPartySub(ByVal myform As Object, ByVal constring As String, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TName As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' With On Error Resume Next a failing statement is skipped and the next one runs, so a
        ' failed Open or a missing field leaves the grid partly filled instead of raising an error
        ' to the caller.
        On Error Resume Next
        Dim PError As New clsPmsErrorLog
        Dim pmsconnection As New ADODB.Connection
        pmsconnection.Open(constring)
        Dim i, j, jj, ii, LiType, LiArea, LiHqr, LiCount, LiAccount As Integer
        Dim rsRCount As ADODB.Recordset
        Dim lsHqr, lsHqrPrev, lsLvl, lsLvlPrv, lsArea, lsAreaPreV, lsSci, lsSciPreV, lsPName, lsGName, lsGCode, lsAccCode, lsAccName, lsMonth, lsMonthPrev As String
        Dim lsRptType, lsRptTypePreV, lsABc, lsABcPreV, lsHqType, lsHqTypePreV, lsItmCode, lsdsp, sgnstr, compfield As String
        Dim ldAmount, ldQty, lsFlag, ldAmount1, ldQty1, ldCQty, ldCAmount, ldIQty, ldIAmount, FTotQty, FTotLevel, FTotLt As Double
        Dim LRow, JM, JY, LCol, range, LMaxMonth, LMinMonth As Integer
        Dim AryMonth() As Object
        Dim AryMonth1() As Object
        Dim varMsf As Object
        varMsf = myform

        Dim lsHqrTtl As String
        Dim i1 As Integer
        Dim ls1 As String
        Dim ldAmount2 As Double
        Dim llRecCount As Long
        Dim rsReport As New ADODB.Recordset
        Dim rsReport1 As New ADODB.Recordset
        LCol = varMsf.MSHFlexGrid1.get_Cols()
        ' ReDim to LCol gives slots 0 to LCol, and grid column J keeps its total in slot J-1. For
        ' example, a grid with 13 columns uses slots 0 to 11 for columns 1 to 12.
        ReDim AryMonth(LCol)
        ReDim AryMonth1(LCol)
        ' The group breaks below depend on this order. For one party, records run by date, with
        ' Type2 A, B, C, D sorted within equal dates. Breaks test the Type field, so they follow
        ' this order only when the records of one Type share one Type1 value.
        rsReport.Open(P_TName & " Order By Type1,Area,Hqr,Sdate,Type2", pmsconnection, ADODB.CursorTypeEnum.adOpenStatic)
        LiAccount = rsReport.RecordCount
        '*--------------------------------------- FOR REPORT ON TOTAL AMOUNT    
        If LiAccount > 0 Then
            llRecCount = rsReport.RecordCount

            While Not rsReport.EOF

                ' A true result closes the connection and leaves the sub at once, so the form is
                ' neither titled nor shown.
                If pmsProcessStatus(ii, "") Then
                    pmsconnection.Close()
                    Exit Sub
                End If

                lsRptType = rsReport.Fields("Type").Value
                ' lsHqTypePreV holds the previous record's Type and is empty on the first record,
                ' so the first record always opens a type block.
                If lsRptType <> lsHqTypePreV Then
                    If LiHqr > 1 Then
                        If LiArea = 1 Then        '-- FOR HQR TOTAL
                            LRow = varMsf.MSHFlexGrid1.Rows
                            varMsf.MSHFlexGrid1.Rows = LRow + 1
                            varMsf.MSHFlexGrid1.set_TextMatrix(LRow, 0, "HQR TOTAL")
                            For J = 1 To varMsf.MSHFlexGrid1.get_Cols() - 1
                                varMsf.MSHFlexGrid1.set_TextMatrix(LRow, J, Format(Val(AryMonth(J - 1)), "########0.00"))
                            Next
                        End If
                    End If
                    ' Every type change clears lsAreaPreV, so the first record of each type also
                    ' opens an area header and adds one to LiCount. From the second type on,
                    ' LiCount is therefore above 1, and the previous type's total row is written
                    ' here from AryMonth1.
                    If LiCount > 1 Then   '-- FOR PRIMARY TOTAL

                        LRow = varMsf.MSHFlexGrid1.Rows
                        varMsf.MSHFlexGrid1.Rows = LRow + 1
                        varMsf.MSHFlexGrid1.set_TextMatrix(LRow, 0, lsRptTypePreV)
                        varMsf.MSHFlexGrid1.Row = LRow
                        varMsf.MSHFlexGrid1.Col = 0
                        varMsf.MSHFlexGrid1.CellBackColor = Color.Yellow
                        varMsf.MSHFlexGrid1.CellFontBold = True
                        For J = 1 To varMsf.MSHFlexGrid1.get_Cols() - 1
                            varMsf.MSHFlexGrid1.Row = LRow
                            varMsf.MSHFlexGrid1.Col = J
                            varMsf.MSHFlexGrid1.CellBackColor = Color.Yellow
                            varMsf.MSHFlexGrid1.CellFontBold = True
                            varMsf.MSHFlexGrid1.set_TextMatrix(LRow, J, Format(Val(AryMonth1(J - 1)), "########0.00"))
                        Next
                    End If
                    ' On the first type, LiCount is 0 and LRow is still 0, so the next line sets
                    ' Rows to 1 and keeps only the header row. For later types it adds one blank
                    ' spacer row before the new header.
                    If LiCount > 0 Then
                        LRow = varMsf.MSHFlexGrid1.Rows
                    End If
                    varMsf.MSHFlexGrid1.Rows = LRow + 1
                    LRow = varMsf.MSHFlexGrid1.Rows
                    varMsf.MSHFlexGrid1.Rows = LRow + 1
                    varMsf.MSHFlexGrid1.set_TextMatrix(LRow, 0, rsReport.Fields("Type").Value)
                    varMsf.MSHFlexGrid1.Row = LRow
                    varMsf.MSHFlexGrid1.Col = 0
                    varMsf.MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' lsRptTypePreV becomes the label of this type's total row. A Type outside
                    ' these eight keeps the label of the type before it.
                    If rsReport.Fields("Type").Value = "REPORT FOR TARGET" Then
                        lsRptTypePreV = "TARGET TOTAL"
                    End If
                    If rsReport.Fields("Type").Value = "REPORT FOR PRIMARY" Then
                        lsRptTypePreV = "PRIMARY TOTAL"
                    End If
                    If rsReport.Fields("Type").Value = "REPORT FOR CREDIT NOTE" Then
                        lsRptTypePreV = "CREDIT NOTE TOTAL"
                    End If
                    If rsReport.Fields("Type").Value = "REPORT FOR NET SALE" Then
                        lsRptTypePreV = "NET SALE TOTAL"
                    End If
                    If rsReport.Fields("Type").Value = "REPORT FOR SEC SALE" Then
                        lsRptTypePreV = "SEC SALE TOTAL"
                    End If
                    If rsReport.Fields("Type").Value = "REPORT FOR COLLECTION" Then
                        lsRptTypePreV = "COLLECTION TOTAL"
                    End If
                    If rsReport.Fields("Type").Value = "REPORT FOR INVENTORY" Then
                        lsRptTypePreV = "INVENTORY TOTAL"
                    End If
                    If rsReport.Fields("Type").Value = "REPORT FOR OUTSTANDINGS" Then
                        lsRptTypePreV = "OUTSTANDINGS TOTAL"
                    End If
                    ' Clearing the previous area and party forces a new area header and party row
                    ' for the first record of this type.
                    lsArea = ""
                    lsAreaPreV = ""
                    lsHqr = ""
                    lsHqrPrev = ""
                    LiHqr = 0
                    LiCount = LiCount + 1
                    ' Both arrays restart so that the new type's totals begin at zero.
                    For J = LBound(AryMonth) To UBound(AryMonth)
                        AryMonth(J) = 0
                        AryMonth1(J) = 0
                    Next
                End If
                lsHqTypePreV = rsReport.Fields("Type").Value
                ' A null Area is shown and compared as UNKNOWN HQR, so all null-area records of
                ' one type form a single group.
                If IsDBNull(rsReport.Fields("Area").Value) = False Then
                    lsArea = rsReport.Fields("Area").Value
                Else
                    lsArea = "UNKNOWN HQR"
                End If
                '-- HQR HEADER
                If lsArea <> lsAreaPreV Then
                    If LiHqr > 1 Then
                        If LiArea = 1 Then        '-- FOR HQR TOTAL
                            LRow = varMsf.MSHFlexGrid1.Rows
                            varMsf.MSHFlexGrid1.Rows = LRow + 1
                            varMsf.MSHFlexGrid1.set_TextMatrix(LRow, 0, "HQR TOTAL")
                            For J = 1 To varMsf.MSHFlexGrid1.get_Cols() - 1
                                varMsf.MSHFlexGrid1.set_TextMatrix(LRow, J, Format(Val(AryMonth(J - 1)), "########0.00"))
                            Next
                        End If
                    End If
                    ' The area header is a bold name in column 0. lsHqrPrev is cleared so the
                    ' first party of this area gets its own row even if its name equals the last
                    ' party of the previous area.
                    LRow = varMsf.MSHFlexGrid1.Rows
                    varMsf.MSHFlexGrid1.Rows = LRow + 1
                    varMsf.MSHFlexGrid1.set_TextMatrix(LRow, 0, lsArea)
                    varMsf.MSHFlexGrid1.Row = LRow
                    varMsf.MSHFlexGrid1.Col = 0
                    varMsf.MSHFlexGrid1.CellFontBold = True
                    lsHqr = ""
                    lsHqrPrev = ""
                    LiHqr = 0
                    LiCount += 1

                    ' Only AryMonth is zeroed here. It therefore totals the current area, while
                    ' AryMonth1 keeps adding across all areas of the same type.
                    For J = LBound(AryMonth) To UBound(AryMonth)
                        AryMonth(J) = 0

                    Next
                End If
                '-- HQR HEADER END
                '-- HQR COUNTING STARTS
                If IsDBNull(rsReport.Fields("Area").Value) = False Then
                    lsAreaPreV = rsReport.Fields("Area").Value
                Else
                    lsAreaPreV = "UNKNOWN HQR"
                End If
                ' A null Hqr is shown and compared as UNKNOWN PARTY.
                If IsDBNull(rsReport.Fields("Hqr").Value) = False Then
                    lsHqr = rsReport.Fields("Hqr").Value
                Else
                    lsHqr = "UNKNOWN PARTY"
                End If
                If lsHqr <> lsHqrPrev Then

                    LRow = varMsf.MSHFlexGrid1.Rows
                    varMsf.MSHFlexGrid1.Rows = LRow + 1
                    varMsf.MSHFlexGrid1.set_TextMatrix(LRow, 0, lsHqr)

                    ' Clearing lsMonthPrev forces the month lookup on the party's first record.
                    ' Clearing ldQty and ldIAmount restarts the carry, so stock never passes from
                    ' one party to the next.
                    lsMonth = ""
                    lsMonthPrev = ""
                    ldAmount = 0
                    ldQty = 0
                    ldIAmount = 0
                    ' Every month cell and the last column start at 0.00, so months without
                    ' records still show a number.
                    For J = 1 To varMsf.MSHFlexGrid1.get_Cols() - 1
                        varMsf.MSHFlexGrid1.set_TextMatrix(LRow, J, "0.00")
                    Next

                    LiHqr = LiHqr + 1
                End If
                '-- HQR END
                If IsDBNull(rsReport.Fields("Hqr").Value) = False Then
                    lsHqrPrev = rsReport.Fields("Hqr").Value
                Else
                    lsHqrPrev = "UNKNOWN PARTY"
                End If
                lsMonth = rsReport.Fields("sMonth").Value
                ' ldAmount holds the grid column whose row-0 header matches the month, trimmed and
                ' case-insensitive. 0 means no column matches this month.
                If lsMonth <> lsMonthPrev Then
                    ldAmount = 0

                    ' The search stops at the first matching column. If two headers share a month
                    ' name, only the leftmost one gets amounts.
                    For J = 1 To varMsf.MSHFlexGrid1.get_Cols() - 1

                        lsGCode = varMsf.MSHFlexGrid1.get_TextMatrix(0, J)

                        If LTrim(RTrim(UCase(lsMonth))) = LTrim(RTrim(UCase(lsGCode))) Then
                            ldAmount = J
                            Exit For
                        End If
                    Next

                End If
                lsMonthPrev = rsReport.Fields("sMonth").Value
                ' A null Amount counts as 0, so the record still triggers the carry step below.
                If IsDBNull(rsReport.Fields("Amount").Value) = False Then
                    ldAmount2 = rsReport.Fields("Amount").Value
                Else
                    ldAmount2 = 0
                End If
                If ldAmount > 0 Then

                    ' The first Type1 = 5 record of each month column adds the stock carried so
                    ' far (C rows, then the month before's D rows) to that month as its opening.
                    ' ldQty holds the column that last took the carry.
                    If rsReport.Fields("Type1").Value = 5 Then

                        ' On the party's first matched month ldIAmount is 0, so this only records
                        ' the column. Example: January rows A 50, C 100 and D 30 leave January at
                        ' 50 - 30 = 20 and ldIAmount at 130. The first Type1 = 5 record in
                        ' February then adds 130 to February before its own amount, so a February
                        ' A 10 gives 140.
                        If ldQty <> ldAmount Then
                            varMsf.MSHFlexGrid1.set_TextMatrix(LRow, ldAmount, Format(Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, ldAmount)) + Val(ldIAmount), "########0.00"))
                            AryMonth(ldAmount - 1) = Val(AryMonth(ldAmount - 1)) + Val(ldIAmount)
                            AryMonth1(ldAmount - 1) = Val(AryMonth1(ldAmount - 1)) + Val(ldIAmount)
                            ' JY is the last grid column. Every change to a month cell is also
                            ' applied to it, so it holds the row's running sum over all months.
                            JY = varMsf.MSHFlexGrid1.get_Cols() - 1
                            varMsf.MSHFlexGrid1.set_TextMatrix(LRow, JY, Format(Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, JY)) + Val(ldIAmount), "########0.00"))
                            ldQty = ldAmount
                            ldIAmount = 0
                        End If
                    End If

                    ' A adds to the month cell, both totals and the last column. B subtracts from
                    ' all of these. C is only carried in ldIAmount. D subtracts like B and is also
                    ' carried.
                    If rsReport.Fields("Type2").Value = "A" Then
                        ' The unformatted sum is written first, then read back and rewritten with
                        ' at least one integer digit and two decimals. Each cell is reparsed by
                        ' Val on the next change.
                        varMsf.MSHFlexGrid1.set_TextMatrix(LRow, ldAmount, Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, ldAmount)) + Val(ldAmount2))
                        varMsf.MSHFlexGrid1.set_TextMatrix(LRow, ldAmount, Format(Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, ldAmount)), "########0.00"))
                        ' Month amounts go into both arrays at the slot before their column, so
                        ' area and type totals stay in step with the party rows.
                        AryMonth(ldAmount - 1) = Val(AryMonth(ldAmount - 1)) + Val(ldAmount2)
                        AryMonth1(ldAmount - 1) = Val(AryMonth1(ldAmount - 1)) + Val(ldAmount2)
                        JY = varMsf.MSHFlexGrid1.get_Cols() - 1
                        varMsf.MSHFlexGrid1.set_TextMatrix(LRow, JY, Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, JY)) + Val(ldAmount2))
                        varMsf.MSHFlexGrid1.set_TextMatrix(LRow, JY, Format(Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, JY)), "########0.00"))

                    Else
                        If rsReport.Fields("Type2").Value = "B" Then

                            varMsf.MSHFlexGrid1.set_TextMatrix(LRow, ldAmount, Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, ldAmount)) - Val(ldAmount2))
                            varMsf.MSHFlexGrid1.set_TextMatrix(LRow, ldAmount, Format(Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, ldAmount)), "########0.00"))
                            AryMonth(ldAmount - 1) = Val(AryMonth(ldAmount - 1)) - Val(ldAmount2)
                            AryMonth1(ldAmount - 1) = Val(AryMonth1(ldAmount - 1)) - Val(ldAmount2)
                            JY = varMsf.MSHFlexGrid1.get_Cols() - 1
                            varMsf.MSHFlexGrid1.set_TextMatrix(LRow, JY, Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, JY)) - Val(ldAmount2))
                            varMsf.MSHFlexGrid1.set_TextMatrix(LRow, JY, Format(Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, JY)), "########0.00"))

                        Else
                            If rsReport.Fields("Type2").Value = "C" Then
                                ' A C amount changes no cell in its own month. It only raises the
                                ' carry that the next Type1 = 5 month column takes.
                                ldIAmount = Val(ldIAmount) + Val(ldAmount2)
                            Else
                                If rsReport.Fields("Type2").Value = "D" Then

                                    varMsf.MSHFlexGrid1.set_TextMatrix(LRow, ldAmount, Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, ldAmount)) - Val(ldAmount2))
                                    varMsf.MSHFlexGrid1.set_TextMatrix(LRow, ldAmount, Format(Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, ldAmount)), "########0.00"))
                                    AryMonth(ldAmount - 1) = Val(AryMonth(ldAmount - 1)) - Val(ldAmount2)
                                    AryMonth1(ldAmount - 1) = Val(AryMonth1(ldAmount - 1)) - Val(ldAmount2)
                                    ' A D amount lowers its own month like B and also joins the
                                    ' carry, so it returns as opening stock in the next month
                                    ' column.
                                    ldIAmount = Val(ldIAmount) + Val(ldAmount2)
                                    JY = varMsf.MSHFlexGrid1.get_Cols() - 1
                                    varMsf.MSHFlexGrid1.set_TextMatrix(LRow, JY, Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, JY)) - Val(ldAmount2))
                                    varMsf.MSHFlexGrid1.set_TextMatrix(LRow, JY, Format(Val(varMsf.MSHFlexGrid1.get_TextMatrix(LRow, JY)), "########0.00"))

                                End If
                            End If
                        End If
                    End If
                Else
                    ' When no header matches the month, A, B and D amounts are dropped. C amounts
                    ' are still added to the carry and reach the next matched month of the same
                    ' party.
                    If rsReport.Fields("Type2").Value = "C" Then
                        ldIAmount = Val(ldIAmount) + Val(ldAmount2)
                    End If
                End If

                sgnstr = lsArea & "-" & lsHqr
                rsReport.MoveNext()

            End While

            If LiHqr > 1 Then
                If LiArea = 1 Then   '-- FOR HQR TOTAL
                    LRow = varMsf.MSHFlexGrid1.Rows
                    varMsf.MSHFlexGrid1.Rows = LRow + 1
                    varMsf.MSHFlexGrid1.set_TextMatrix(LRow, 0, "HQR TOTAL")
                    For J = 1 To varMsf.MSHFlexGrid1.get_Cols() - 1

                        varMsf.MSHFlexGrid1.set_TextMatrix(LRow, J, Format(Val(AryMonth(J - 1)), "########0.00"))
                    Next
                End If
            End If
            ' The last type's total is written here, because no later type change triggers it
            ' inside the loop.
            If LiCount > 1 Then   '-- FOR PRIMARY TOTAL
                LRow = varMsf.MSHFlexGrid1.Rows
                varMsf.MSHFlexGrid1.Rows = LRow + 1
                varMsf.MSHFlexGrid1.set_TextMatrix(LRow, 0, lsRptTypePreV)
                varMsf.MSHFlexGrid1.Row = LRow
                varMsf.MSHFlexGrid1.Col = 0
                varMsf.MSHFlexGrid1.CellBackColor = Color.Yellow
                varMsf.MSHFlexGrid1.CellFontBold = True
                For J = 1 To varMsf.MSHFlexGrid1.get_Cols() - 1

                    varMsf.MSHFlexGrid1.Row = LRow
                    varMsf.MSHFlexGrid1.Col = J
                    varMsf.MSHFlexGrid1.CellBackColor = Color.Yellow
                    varMsf.MSHFlexGrid1.CellFontBold = True
                    varMsf.MSHFlexGrid1.set_TextMatrix(LRow, J, Format(Val(AryMonth1(J - 1)), "########0.00"))
                Next
            End If
        End If
        ' The grid still works after this Close because everything it needs is already in memory.
        pmsconnection.Close()

        ' One extra row is added at the end, so row 1 exists for selection even when no record was
        ' read. FixedRows 1 keeps the month header in row 0, and FixedCols 1 keeps the names
        ' column fixed.
        varMsf.MSHFlexGrid1.Rows = varMsf.MSHFlexGrid1.Rows + 1
        varMsf.MSHFlexGrid1.FixedRows = 1
        varMsf.MSHFlexGrid1.Row = 1
        varMsf.MSHFlexGrid1.Col = 1
        varMsf.MSHFlexGrid1.FixedCols = 1

        ' A new Font is built from the label's current name and size, because the font is rebuilt
        ' here rather than edited.
        varMsf.Label3.Font = New Font(varMsf.Label3.Font.name.ToString, varMsf.Label3.Font.size, FontStyle.Bold)
        ' Both dates print as abbreviated month and two-digit year, so only the month span shows
        ' in the title.
        varMsf.Label3.Text = "HQR/Party Wise Master Monthly Report" & " From " & Format(cddt1, "MMM yy") & " " & "To" & " " & Format(cddt2, "MMM yy")

        varMsf.Text = "HQR/Party Wise Master Monthly Report"
        ' pmsCloseProcess is called with the same ii that was passed to pmsProcessStatus during
        ' the loop.
        pmsCloseProcess(ii)
        varMsf.Show()
        ' The log entry takes the window title and at most the first 200 characters of the label
        ' text.
        WriteUserlog(varMsf.Text, Mid(varMsf.Label3.Text, 1, 200), constring, LoginOperator)
        If pmsconnection.State = ADODB.ObjectStateEnum.adStateOpen Then pmsconnection.Close()
        varMsf = Nothing
    End Sub

End Class
