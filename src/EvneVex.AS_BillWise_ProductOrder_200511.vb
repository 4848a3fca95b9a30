' Fills myform.MSHFlexGrid1 with purchase orders dated cdt1 to cdt2, one row per order. Each row
' shows the order number, date and company, the count and sum of its detail lines for the chosen
' products, and its remarks, header and footer text. With grp True the rows sit under yellow
' company headings, each company with more than one order gets a subtotal row, and the company
' column is hidden. A progress window opens on the first record and is polled on each later one,
' so a cancel ends the routine early. A grand total follows when lc exceeds one, and then the run
' is written to the user log.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
    Private Sub AS_BillWise_ProductOrder_200511(ByVal myform As Object, ByVal constring As String, ByVal cCode As String, ByVal pcode As String, Optional ByVal grp As Boolean = False)
        ' Runtime errors are ignored. If the query fails, rk is not open, the open-state check
        ' skips the loop, and only the headers remain.
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        Dim cn As New Connection
        cn.Open(constring)
        Dim Q As Object
        Dim ROWC As Integer, z As Integer, mr As Long
        Dim SqlCmd As String
        Dim Cx As String
        Dim uwhr As String
        Dim spc As String, lc As Integer
        Dim showit As Boolean
        Dim rk As New Recordset
        Dim itcnt As Double, compcnt As Double
        Dim gcomp As Double, gitem As Double, tatm As Double, gtatm As Double


        If Q = 0 Then myform.Show() Else myform.Hide()

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        If grp = True Then
            myform.Label3.Text = "Purchase Order Bill Wise Company Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Purchase Order Bill Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        myform.Text = "Purchase Order Report [Bill Wise]"

        With myform.MSHFlexGrid1
            If grp = True Then
                ' In grouped mode row 1 stays blank under the header, so the first company heading
                ' lands on row 2, where the cursor is placed at the end.
                .Rows = 2
            Else
                .Rows = 1
            End If
            ' Alignment 1 is left-center for text columns and 7 is right-center for QTY and AMT.
            .set_Cols(8)
            .set_TextMatrix(0, 0, "ORD NO")
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)
            .set_ColWidth(0, 1000)
            If grp = True Then
                .set_TextMatrix(0, 1, "COMPANY / ORD DATE")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)
                .set_ColWidth(1, 2300)
            Else
                .set_TextMatrix(0, 1, "ORD DATE")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)
                .set_ColWidth(1, 1700)
            End If
            .set_TextMatrix(0, 2, "COMPANY NAME")
            .set_ColAlignment(2, 1)
            .set_ColAlignmentFixed(2, 1)
            .set_ColWidth(2, 2500)
            .set_TextMatrix(0, 3, "QTY")
            .set_ColAlignment(3, 7)
            .set_ColAlignmentFixed(3, 7)
            .set_ColWidth(3, 1000)
            .set_TextMatrix(0, 4, "AMT")
            .set_ColAlignment(4, 7)
            .set_ColAlignmentFixed(4, 7)
            .set_ColWidth(4, 1700)
            .set_TextMatrix(0, 5, "REMARKS")
            .set_ColAlignment(5, 1)
            .set_ColAlignmentFixed(5, 1)
            .set_ColWidth(5, 3000)
            .set_TextMatrix(0, 6, "HEADER")
            .set_ColAlignment(6, 1)
            .set_ColAlignmentFixed(6, 1)
            .set_ColWidth(6, 2500)
            .set_TextMatrix(0, 7, "FOOTER")
            .set_ColAlignment(7, 1)
            .set_ColAlignmentFixed(7, 1)
            .set_ColWidth(7, 2500)

            ' When AS_CheckIfAnyItemIsSelectedInGrid_200511 finds nothing selected in that grid,
            ' code 0 joins the cCode list in the IN filter.
            showit = AS_CheckIfAnyItemIsSelectedInGrid_200511(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2)
            If showit = False Then
                uwhr = cCode & ",0"
            Else
                uwhr = cCode
            End If
            Dim ordby As String = ""
            ' Break detection compares each record with the next one, so grouped output must
            ' arrive sorted by party name first.
            If grp = True Then ordby = "order by party.pname, companyorder.sno" Else ordby = "order by companyorder.sno"

            ' TotalItem counts the order's detail lines and totalAmt sums their amount. Because
            ' the WHERE tests companyorderdetail.pno1, only lines for the listed products count,
            ' and orders with none of them are left out. Dates go into # literals month first.
            SqlCmd = "SELECT  companyorder.sno, companyorder.[date], party.pname," _
                & " companyorder.header,companyorder.footer,companyorder.narration,COUNT(companyorderdetail.pno1) AS TotalItem, " _
                & " SUM(companyorderdetail.amount)  AS totalAmt" _
                & " FROM ((companyorder LEFT OUTER JOIN party ON companyorder.pcode = party.pcode)" _
                & " LEFT OUTER JOIN companyorderdetail ON companyorder.sno = companyorderdetail.sno) " _
                & " WHERE (companyorder.[date] BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#) " _
                & " AND (companyorder.pcode IN (" & uwhr & ")) AND (companyorderdetail.pno1 IN (" & pcode & ")) GROUP BY companyorder.sno, companyorder.[date]," _
                & "companyorder.header,companyorder.footer,companyorder.narration, party.pname " & ordby

            If rk.State = 1 Then rk.Close()
            ' A static cursor makes RecordCount and AbsolutePosition usable, and both are read
            ' below.
            rk.Open(SqlCmd, cn, ADODB.CursorTypeEnum.adOpenStatic)
            Dim grpby As String = ""
            ' itcnt, gitem and compcnt hold one company's order count, line count and amount.
            ' tatm, gcomp and gtatm hold the same figures for the whole report.
            itcnt = 0 : gitem = 0 : compcnt = 0
            tatm = 0 : gcomp = 0 : gtatm = 0
            If rk.State = 1 AndAlso rk.RecordCount > 0 Then
                Do While rk.EOF = False
                    z = rk.AbsolutePosition
                    mr = z
                    spc = "Purchase Order Report Form : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' The first record opens the progress window. Each later one polls it, and a
                    ' true result closes the recordset and connection and leaves before the log is
                    ' written.
                    If Val(mr) = 1 Then
                        ROWC = pmsSetProcess("Please Wait !!! Preparing Report.....", spc)
                    Else
                        If pmsProcessStatus(ROWC, "") Then
                            rk.Close()
                            cn.Close()
                            Exit Sub
                        End If
                    End If

                    Cx = "Gathering Information....."
                    If grp = True Then
                        ' A null party name is shown and compared as BLANK, so such orders still
                        ' get their own heading.
                        If grpby = "" Or grpby <> IIf(IsDBNull(rk.Fields("pname").Value), "BLANK", rk.Fields("pname").Value) Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rk.Fields("pname").Value), "BLANK", rk.Fields("pname").Value))
                            .Row = .Rows - 1
                            .Col = 1
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True
                            grpby = IIf(IsDBNull(rk.Fields("pname").Value), "BLANK", rk.Fields("pname").Value)
                            itcnt = 0
                            compcnt = 0
                            gitem = 0
                            ' lc counts company headings in grouped mode and orders otherwise. The
                            ' grand total needs more than one.
                            lc = lc + 1
                        End If
                    End If
                    .Rows = .Rows + 1
                    .set_TextMatrix(.Rows - 1, 0, rk.Fields("sno").Value)
                    .set_TextMatrix(.Rows - 1, 1, Format(rk.Fields("date").Value, "dd/MM/yy"))
                    .set_TextMatrix(.Rows - 1, 2, IIf(IsDBNull(rk.Fields("pname").Value), "", rk.Fields("pname").Value))
                    ' The QTY column shows TotalItem, the detail line count, not a quantity sum.
                    .set_TextMatrix(.Rows - 1, 3, rk.Fields("TotalItem").Value)

                    gitem = gitem + rk.Fields("TotalItem").Value
                    gcomp = gcomp + rk.Fields("TotalItem").Value

                    .set_TextMatrix(.Rows - 1, 4, Format(rk.Fields("totalAmt").Value, "#0.00"))
                    compcnt = compcnt + rk.Fields("totalAmt").Value
                    gtatm = gtatm + rk.Fields("totalAmt").Value
                    .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(rk.Fields("narration").Value), " ", CStr(rk.Fields("narration").Value)))
                    .set_TextMatrix(.Rows - 1, 6, IIf(IsDBNull(rk.Fields("header").Value), " ", CStr(rk.Fields("header").Value)))
                    .set_TextMatrix(.Rows - 1, 7, IIf(IsDBNull(rk.Fields("footer").Value), " ", CStr(rk.Fields("footer").Value)))
                    itcnt = itcnt + 1
                    tatm = tatm + 1
                    If grp = False Then lc = lc + 1
                    rk.MoveNext()
                    If grp = True Then
                        Dim pname As String = ""
                        ' After the last record the peeked name is empty, which differs from any
                        ' non-empty grpby, so the last company is closed too.
                        If rk.EOF = True Then
                            pname = ""
                        Else
                            pname = IIf(IsDBNull(rk.Fields("pname").Value), "BLANK", rk.Fields("pname").Value)
                        End If
                        If grpby <> pname Then
                            ' A subtotal row appears only for a company with more than one order.
                            ' Example: orders with 3 and 2 lines worth 100 and 50 give COMP TOTAL
                            ' : 2, then 5 and 150.00.
                            If itcnt > 1 Then
                                .Rows = .Rows + 1
                                If grp = False Then
                                    .set_TextMatrix(.Rows - 1, 1, "C. TOTAL : " & itcnt)
                                Else
                                    .Row = .Rows - 1
                                    .col = 1
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 1, "COMP TOTAL : " & itcnt)
                                End If
                                .Row = .Rows - 1
                                .col = 3
                                .cellfontbold = True
                                .set_TextMatrix(.Rows - 1, 3, gitem)

                                .Row = .Rows - 1
                                .col = 4
                                .cellfontbold = True
                                .set_TextMatrix(.Rows - 1, 4, Format(Val(compcnt), "#0.00"))
                                .Row = .Rows - 1
                                .Col = 1
                                .CellFontItalic = True
                                .Col = 3
                                .CellFontItalic = True
                                .Col = 4
                                .CellFontItalic = True
                                ' One more blank row separates the subtotal from the next heading.
                                .Rows = .Rows + 1
                            End If
                            itcnt = 0
                            gitem = 0
                            compcnt = 0
                        End If

                    End If
                Loop
            End If
            If lc > 1 Then

                ' Three rows are added and the totals go in the middle one: tatm orders, gcomp
                ' lines and gtatm amount.
                .Rows = .Rows + 3

                .set_TextMatrix(.Rows - 2, 1, "G.TOTAL : " & tatm)
                .set_TextMatrix(.Rows - 2, 3, gcomp)
                .set_TextMatrix(.Rows - 2, 4, Format(Val(gtatm), "#0.00"))
                .Row = .Rows - 2
                .col = 1
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .Col = 3
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .Col = 4
                .CellBackColor = Color.Yellow
                .CellFontBold = True

            End If
            If grp = True Then
                ' Width 0 hides the company column in grouped mode, since each heading already
                ' names the company.
                .set_ColWidth(2, 0)
            End If
            ' Only the header row is fixed, so heading, subtotal and total rows scroll with the
            ' data.
            .FixedCols = 0
            .FixedRows = 1
            If grp = True Then
                .Col = 1
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If

        End With
        WriteUserlog(myform.Text, VB.Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' Closes the progress window opened for the first record. With no records ROWC still holds
        ' its initial 0.
        Call pmsCloseProcess(ROWC)
        cn.Close()
        rk = Nothing
        GC.Collect()
    End Sub
End Class
