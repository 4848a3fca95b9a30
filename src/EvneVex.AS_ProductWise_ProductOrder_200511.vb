' Builds a product-wise purchase order report for a date range inside a hierarchical flex grid on
' the passed form, optionally broken down by company. The single method opens an ADODB connection
' and runs one grouped query. It walks the recordset once and adds product rows, company header
' rows and company subtotal rows, while it accumulates the grand totals. The module-level dates
' cdt1 and cdt2 bound the query and the captions. A progress indicator is set on the first record
' and polled on later ones, so the user can cancel midway.
Imports MSHierarchicalFlexGridLib.MSHierarchicalFlexGrid
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class EvneVex

#Region "PRODUCT ORDER [2511]"
    Private Sub AS_ProductWise_ProductOrder_200511(ByVal myform As Object, ByVal constring As String, ByVal cCode As String, ByVal pcode As String, Optional ByVal grp As Boolean = False)
        ' Any runtime error after this point is passed over and execution continues with the next
        ' statement, so the grid setup, caption and log steps still run when the query or a field
        ' read fails.
        On Error Resume Next
        Dim cnt As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        Dim qrystr As String
        Dim r As New ADODB.Recordset
        Dim i As Integer, l As Integer, j As Integer
        Dim qrystr_gr As String
        Dim grstr As String
        Dim stronce As Integer
        Dim tcom, Tqty, Ttot, gcom, Tfree, ttotfree, gtot, ttotamt As Double
        '----------------------------------------------------------------------------------
        Dim m_process As Integer
        Dim m_showprocess As String
        Dim r_var As Long

        With myform  'SK_FrmCusparty
            ' With grouping, the grid starts with the header plus one empty row, so the first
            ' company header lands in row 2; otherwise data starts directly under the header in
            ' row 1.
            .MSHFlexGrid1.Rows = If(grp = True, 2, 1)
            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY / PRODUCT")
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColWidth(0, 2500)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "QTY")
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_ColWidth(1, 1000)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "FREE")
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_ColWidth(2, 1000)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "AMT")
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_ColWidth(3, 1700)

            Dim scps As Boolean
            ' The selection test reads the second grid on SK_FrmCusparty, not on myform, so this
            ' call depends on that form's state.
            scps = AS_CheckIfAnyItemIsSelectedInGrid_200511(SK_FrmCusparty.MSHFlexGrid2)
            Dim scode As String
            ' When nothing is selected in that grid, code 0 is appended to the party list, e.g.
            ' cCode "12,15" becomes "12,15,0"; otherwise cCode is used unchanged.
            If scps = False Then
                scode = cCode & ",0"
            Else
                scode = cCode
            End If

            Dim ordby As String
            ordby = ""
            ' The company-first ordering is required by the grouping loop below, which starts a
            ' new header and subtotal whenever the company name changes between consecutive rows.
            If grp = True Then
                ordby = "order by party.pname, product.pname"
            Else
                ordby = "order by product.pname"
            End If
            ' Quantity, free and amount are summed per product name, and also per company name
            ' when grp is True. Only orders dated between cdt1 and cdt2, whose party code is in
            ' scode and whose detail product number is in pcode, are included. The codes and dates
            ' are concatenated directly into the SQL text.
            qrystr = "SELECT product.pname, " & IIf(grp, "party.pname AS Company, ", "") & _
                     " sum(companyorderdetail.quantity) as TotQty, sum(companyorderdetail.free) as TotFree, " & _
                     " sum(companyorderdetail.amount) as TotAmt " & _
                     "FROM ((party RIGHT OUTER JOIN companyorder ON party.pcode = companyorder.pcode) " & _
                     "LEFT OUTER JOIN (product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) ON companyorder.sno = companyorderdetail.sno) " & _
                     "WHERE (companyorder.[date] BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#) " & _
                     " AND (companyorder.pcode IN (" & scode & ")) AND (companyorderdetail.pno1 IN (" & pcode & ")) Group by product.pname" & IIf(grp, ", party.pname ", " ") & ordby
            ' A static cursor is opened so that RecordCount and AbsolutePosition give real values
            ' for the empty check and the progress logic.
            r.Open(qrystr, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Dim ccname As String
            ccname = ""
            tcom = 0
            Tqty = 0
            Ttot = 0
            Tfree = 0
            gcom = 0
            ttotfree = 0
            gtot = 0
            ttotamt = 0

            If r.State = ADODB.ObjectStateEnum.adStateOpen AndAlso r.RecordCount > 0 Then
                Do While r.EOF = False
                    ' The first record (position 1) creates the progress indicator. Each later
                    ' record asks pmsProcessStatus whether to stop, and on True the method closes
                    ' the recordset and connection and returns with the grid only partly filled.
                    i = r.AbsolutePosition
                    r_var = i
                    m_showprocess = "Purchase Order Report [Product Wise] Form : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(r_var) = 1 Then
                        m_process = pmsSetProcess("Please Wait !!! Preparing Report.....", m_showprocess)
                    Else
                        If pmsProcessStatus(m_process, "") Then
                            r.Close()
                            Call cn1.Close()
                            r = Nothing
                            Exit Sub
                        End If
                    End If
                    grstr = "Gathering Information....."

                    If grp = True Then
                        ' A null company name is shown and compared as "BLANK", so all orders
                        ' without a matched party form one group. The ccname = "" test forces a
                        ' header for the very first record.
                        If (ccname = "" Or ccname <> IIf(IsDBNull(r.Fields("company").Value) = True, "BLANK", r.Fields("company").Value)) Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, IIf(IsDBNull(r.Fields("company").Value) = True, "BLANK", r.Fields("company").Value))
                            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            .MSHFlexGrid1.CellFontBold = True
                            ccname = IIf(IsDBNull(r.Fields("company").Value) = True, "BLANK", r.Fields("company").Value)
                            tcom = 0
                            Ttot = 0
                            Tqty = 0
                            Tfree = 0
                            stronce = stronce + 1
                        End If
                    End If

                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, r.Fields("pname").Value)

                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, r.Fields("totQty").Value)
                    Tqty = Tqty + r.Fields("totQty").Value
                    ttotfree = ttotfree + r.Fields("totQty").Value

                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, r.Fields("totfree").Value)
                    Tfree = Tfree + r.Fields("totfree").Value
                    ttotamt = ttotamt + r.Fields("totfree").Value

                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 3, Format(r.Fields("totAmt").Value, "#0.00"))
                    Ttot = Ttot + r.Fields("totAmt").Value
                    gtot = gtot + r.Fields("totAmt").Value

                    tcom = tcom + 1
                    gcom = gcom + 1
                    If grp = False Then
                        stronce = stronce + 1
                    End If
                    r.MoveNext()

                    ' The cursor has already advanced, so the next company is peeked; EOF is
                    ' treated as a company change, which closes the last group.
                    If grp = True Then
                        Dim anxtCom As String = ""
                        If r.EOF = True Then
                            anxtCom = ""
                        Else
                            anxtCom = IIf(IsDBNull(r.Fields("company").Value) = True, "BLANK", r.Fields("company").Value)
                        End If
                        If ccname <> anxtCom Then
                            ' A subtotal row is only written when the company had more than one
                            ' product, e.g. company A with products X and Y gives the rows A, X,
                            ' Y, "COMP TOTAL : 2", while a company with a single product gets no
                            ' subtotal row.
                            If tcom > 1 Then
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, "COMP TOTAL : " & tcom)

                                .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.col = 1
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, Tqty)

                                .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, Tfree)

                                .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.col = 3
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 3, Format(Ttot, "#0.00"))

                                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontItalic = True

                                .MSHFlexGrid1.Col = 1
                                .MSHFlexGrid1.CellFontItalic = True

                                .MSHFlexGrid1.Col = 2
                                .MSHFlexGrid1.CellFontItalic = True

                                .MSHFlexGrid1.Col = 3
                                .MSHFlexGrid1.CellFontItalic = True
                            End If

                            ' The subtotals are reset on every company change, including groups
                            ' that got no subtotal row, so amounts never carry over into the next
                            ' company.
                            tcom = 0
                            Tqty = 0
                            Tfree = 0
                            Ttot = 0
                        End If
                    End If
                Loop
            End If

            ' Three rows are added and the total goes in the middle one, leaving a blank row on
            ' each side; e.g. with 10 rows the grid grows to 13 and the total is written to row
            ' 11. With only one company group, or one product row when not grouped, no grand total
            ' appears.
            If stronce > 1 Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 0, "G TOTAL : " & gcom)
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 1, ttotfree)
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 2, ttotamt)
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 3, Format(gtot, "#0.00"))

                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 2
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.Col = 1
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.Col = 2
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.CellFontBold = True
            End If

            .MSHFlexGrid1.FixedCols = 0
            .MSHFlexGrid1.FixedRows = 1
            ' The initial selection is put on the first data row, which is row 2 when grouping
            ' because row 1 was left empty.
            If grp = True Then
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.Row = 2
            Else
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.Row = 1
            End If

            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, System.Drawing.FontStyle.Bold)
            If grp = True Then
                .Label3.Text = "Purchase Order Product Wise Company Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            Else
                .Label3.Text = "Purchase Order Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            End If
            .Text = "Purchase Order Report"
            .Show()
        End With 'end of with 

        ' The form caption and at most the first 200 characters of the report caption are recorded
        ' in the user log before the progress indicator and connection are closed.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(m_process)
        Call cn1.Close()
        r = Nothing

        GC.Collect()
    End Sub

#End Region

End Class
