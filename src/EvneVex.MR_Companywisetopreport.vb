' Fills myform's three-column grid with a company-wise ranking of parties by net sale value, for
' the product companies in Item1Code between cdt1 and cdt2. The data can come from sale invoices,
' transfer-out invoices or both, as FromTbl chooses. The SQL is built in three layers: per-source
' queries that sum line values, an outer query that re-sums them per company, party and district,
' and an ordering wrapper that ranks parties within each company. One pass over the recordset
' writes the rows, a highlighted heading at each company change, party subtotals and a grand
' total. A wait display is opened before querying and closed after the captions are set.
Imports MSHierarchicalFlexGridLib
Imports System.Data.OleDb

Partial Public Class EvneVex

    ''' <summary>
    ''' Only tblType 1 builds the source queries and the company headings. Item1Code is placed as-is
    ''' inside an IN list, so it is expected as comma-separated company codes such as 3,7,12. p_Dt1,
    ''' p_Dt2, groupType and Record are not read by the code.
    ''' </summary>
    Private Sub MR_Companywisetopreport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal Item1Code As String, ByVal tblType As Long, ByVal groupType As Long, ByVal isGroup As Boolean, ByVal FromTbl As Long, ByVal Record As Long, ByVal Item1Name As String, ByVal LoginOperator As String)
        ' A failing statement is skipped and the next one runs, so the captions, wait-display
        ' close and connection close at the end are still reached.
        On Error Resume Next
        Dim ErrLog As New clsPmsErrorLog
        Dim ClCurrentCn As New ADODB.Connection
        Dim lCount As Integer

        ClCurrentCn.Open(constring)

        Dim iCount As Integer
        Dim sCount As Integer, GTotal As Integer
        Dim pAmount As String, Tamt3 As Double, Tamt4 As Double, Tamt5 As Double, Niamt As Double
        Dim CompNo1 As Long, CompNo2 As Long
        Dim CompNo3 As Long
        Dim pStr As String
        Dim pmsTempStr As String
        Dim rsR As New ADODB.Recordset, rsReturn As New ADODB.Recordset
        Dim rsT As ADODB.Recordset
        Dim lvn As Object, lvn2 As Object, lsn As Object
        Dim pprt As Long
        Dim fmt() As Object
        Dim Label3Msg As String = ""

        With myform

            ' Setting Rows to 0 drops any earlier report before the header row is added as row 0.
            .MSHFlexGrid1.set_Cols(3)
            .MSHFlexGrid1.Rows = 0

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, "PARTY")
            .MSHFlexGrid1.set_ColWidth(0, 4500)
            .MSHFlexGrid1.set_ColAlignment(0, AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, AlignmentSettings.flexAlignLeftCenter)

            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, "HQtr NAME")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, AlignmentSettings.flexAlignLeftCenter)

            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, "NET SALE")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, AlignmentSettings.flexAlignRightCenter)


            ' Grouped mode inserts an empty row under the header, which is why the cursor goes to
            ' row 2 instead of row 1 at the end.
            If isGroup = True Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            End If

            ' sCount is still 0 at this point, so the wait display always opens; iCount keeps the
            ' value that pmsCloseProcess needs at the end.
            If sCount = 0 Then
                pmsTempStr = "Top Party Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                iCount = pmsSetProcess("Please Wait !!! Preparing Report.....", pmsTempStr)
            End If

            Dim lCompany As String, lName As String, lName2 As String, lName3 As String

            If tblType = 1 Then
                lName = "SELECT IIF(CMP.pname IS NULL,'BLANK',CMP.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName," & _
                        "sum((saledetail.quantity*saledetail.rate)-saledetail.discount) as NetAmt2 FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                        "INNER JOIN product ON saledetail.pno1 = [product].[pno1]) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) " & _
                        "LEFT JOIN party AS CMP ON [product].[company] = CMP.pcode " & _
                        "where [product].[company] in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                        "group by CMP.pname, party.pname, district.districtname"
                ' The same sum taken over transfer-out invoices, with identical column names so
                ' the two queries can be joined by union all.
                lName3 = "SELECT IIF(CMP.pname IS NULL,'BLANK',CMP.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName," & _
                         "sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) as NetAmt2 FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                         "INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) " & _
                         "LEFT JOIN party AS CMP ON [product].[company] = CMP.pcode " & _
                         "where [product].[company] in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                         "group by CMP.pname, party.pname, district.districtname"
                Label3Msg = "Company Wise"
            End If

            sCount = 0
            Label3Msg = Label3Msg & " Top Party Analysis"

            Dim pGrpBy As String, pOrdBy As String, pField As String
            Dim lMain As String, lFilter As String

            ' Re-summing in the outer query merges a party's sale and transfer rows: sale 120 and
            ' transfer 80 for the same company, party and district give one row of 200 when both
            ' sources are used.
            pGrpBy = " Group By GroupName,CustName,HqtrName "
            ' netamt DESC ranks parties from largest to smallest net value within each company,
            ' which makes the list a top party analysis.
            pOrdBy = " Order by GroupName,netamt DESC"
            pField = " "

            Dim lSelect As String, lTable As String, lMoreFilter As String

            ' FromTbl 1 uses sales only, 2 uses transfers only and any other value uses both; the
            ' caption gets a matching suffix.
            If FromTbl = 1 Then
                lMain = "Select " & pField & " GroupName,custname,hqtrname,sum(netamt2) as netamt from (" & lName & ")" & pGrpBy
                lTable = "Select distinct groupname from (" & lName & ")"
                Label3Msg = Label3Msg & " (Sale)"
            ElseIf FromTbl = 2 Then
                lMain = "Select " & pField & " GroupName,custname,hqtrname,sum(netamt2) as netamt from (" & lName3 & ")" & pGrpBy
                lTable = "Select distinct groupname from (" & lName3 & ")"
                Label3Msg = Label3Msg & " (Tout)"
            Else
                lMain = "Select " & pField & " GroupName,custname,hqtrname,sum(netamt2) as netamt from (" & lName & " union all " & lName3 & ")" & pGrpBy
                lTable = "Select distinct groupname from (" & lName & " union all " & lName3 & ")"
                Label3Msg = Label3Msg & " (Sale/Tout)"
            End If

            lFilter = "select * from (" & lMain & ") " & pOrdBy

            If isGroup = True Then
                lTable = "Select distinct groupname from (" & lMain & ")"
                Label3Msg = Label3Msg & " [Grouped]"
            End If
            Label3Msg = Label3Msg & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            ' A static cursor gives a real RecordCount, which the empty check below relies on.
            rsR = Nothing
            rsR = New ADODB.Recordset
            rsR.Open(lFilter, ClCurrentCn, ADODB.CursorTypeEnum.adOpenStatic)

            Tamt3 = 0
            Tamt4 = 0
            CompNo1 = 0
            CompNo2 = 0
            CompNo3 = 0
            fmt = Split(Item1Name, ",")

            ' Data rows are written only in ungrouped mode; grouped mode leaves just the header
            ' and spacer rows.
            If isGroup = False Then


                If rsR.RecordCount > 0 Then
                    pmsTempStr = ""
                    While Not rsR.EOF

                        If tblType = 1 Then
                            ' lName2 holds the previous row's company and starts empty, so the
                            ' first row always opens a company heading.
                            lCompany = rsR.Fields("GroupName").Value
                            If Not lCompany = lName2 Then
                                ' A subtotal is written only when the finished company had two or
                                ' more parties; a single party's own row already shows its amount.
                                If sCount > 1 Then
                                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                    .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
                                    .MSHFlexGrid1.col = 0
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, "TOTAL PARTY:" & Val(sCount))

                                    .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
                                    .MSHFlexGrid1.col = 2
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, Format(Niamt, "#0.00"))
                                End If

                                ' GTotal counts party rows across all companies, while sCount and
                                ' Niamt restart for the new company.
                                GTotal = GTotal + sCount
                                sCount = 0
                                Niamt = 0

                                ' Adding two rows leaves a blank spacer above the yellow company
                                ' heading.
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                                .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.CellBackColor = Color.Yellow
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, rsR.Fields("GroupName").Value)

                            End If
                            lName2 = rsR.Fields("GroupName").Value
                        End If

                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, rsR.Fields("custname").Value)

                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, IIf(IsDBNull(rsR.Fields("hqtrname").Value), "", rsR.Fields("hqtrname").Value))
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, Format(rsR.Fields("netamt").Value, "#0.00"))

                        ' Tamt4 accumulates the grand total across companies; Niamt below holds
                        ' only the current company's subtotal.
                        Tamt3 = Val(Tamt3) + rsR.Fields("netamt").Value
                        Tamt4 = Val(Tamt4) + rsR.Fields("netamt").Value

                        ' Val of the text turns a null amount into 0 instead of breaking the
                        ' subtotal.
                        Niamt = Niamt + Val(rsR.Fields("netamt").Value.ToString)

                        CompNo2 = CompNo2 + 1
                        CompNo1 = CompNo1 + 1

                        sCount = sCount + 1

                        rsR.MoveNext()
                    End While

                    ' The last company's count is added here, since no later company change adds
                    ' it.
                    GTotal = GTotal + sCount

                    ' Closing subtotal for the final company, under the same two-party rule as at
                    ' a company change.
                    If sCount > 1 Then
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, "TOTAL PARTY:" & Val(sCount))

                        .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
                        .MSHFlexGrid1.col = 2
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, Format(Niamt, "#0.00"))
                    End If

                    ' The grand total appears only when two or more party rows were written;
                    ' adding three rows and writing at Rows - 2 puts it between blank rows.
                    If CompNo1 > 1 Then
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 0, "GRAND TOTAL : " & GTotal)
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 2, Format(Val(Tamt4), "#0.00"))

                        .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 2
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellBackColor = Color.Yellow

                        .MSHFlexGrid1.Col = 2
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If

                End If
            End If
            ' With no data row written, one empty row is added below the header so the grid still
            ' has a row under it.
            If CompNo1 = 0 Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            End If

            ' The header row is frozen and the cursor is placed on the first row after the header
            ' and any spacer.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Col = 0

            If isGroup = True Then
                .MSHFlexGrid1.Row = 2
            Else
                .MSHFlexGrid1.Row = 1
            End If

        End With

        With myform
            ' Label3 shows the caption built up in Label3Msg, such as "Company Wise Top Party
            ' Analysis (Sale) From : dd/MM/yy To dd/MM/yy", in bold.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| Top Party Analysis (Special Report) ||"
            .Label3.Text = Label3Msg
            ' State 1 is the open state, so only a recordset that actually opened is closed.
            If Not IsNothing(rsR) Then
                If rsR.State = 1 Then rsR.Close()
                rsR = Nothing
            End If

            ' Closes the wait display opened at the start, using the value pmsSetProcess returned.
            pmsCloseProcess(iCount)
        End With

        ClCurrentCn.Close()
        rsR = Nothing

        GC.Collect()

    End Sub

End Class
