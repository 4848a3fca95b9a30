' Builds a labour ledger report on the passed form's MSHFlexGrid1. It lays out the header row
' first, then builds one SQL query over PurchaseLabourDetail joined to purchase and/or challan and
' product. The query is filtered by the quoted labour list in pcCode and the p_Dt1..p_Dt2 range,
' and it fills one grid row per record. Flexi is the row pointer every write shares, and it always
' sits on the last, still-blank grid row. With cbox = 1, rows are grouped per labourer under a
' yellow name row, with per-labourer subtotals and a grand total. With cbox = 0, there is one flat
' list and a single total. The run is then written to the user log.
Partial Public Class EvneVex
    Public Sub MR_Labourledger(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcCode As String, ByVal cbox As Integer, ByVal curtype1 As Integer, ByVal curtype2 As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement, such as a failed open or a missing field, is skipped, so the grid
        ' may be left partly filled rather than the method stopping.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim pub_Conn As New ADODB.Connection
        Dim col As Integer
        Dim curstk As String
        Dim pnameBal As Double, totCurrRate As Double, totpurin As Double

        pub_Conn.Open(constring)

        Dim rs As New ADODB.Recordset
        Dim totalrw As Double
        Dim totalqty As Double
        Dim totalsales As Double
        Dim tempt As String

        myform.MSHFlexGrid1.Clear()
        ' The detail view (cbox = 1) shows the labourer on its own header row, so it drops the
        ' Name column: 8 columns instead of 9. Every later column index shifts by one between the
        ' two modes.
        If cbox = 0 Then
            myform.MSHFlexGrid1.set_Cols(9)
        Else
            myform.MSHFlexGrid1.set_Cols(8)
        End If
        ' Two rows plus the increment after the headers give 3 rows. That leaves a blank row ready
        ' at each index Flexi starts from.
        myform.MSHFlexGrid1.Rows = 2
        col = 0

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "SNO")
        myform.MSHFlexGrid1.set_ColWidth(col, 700)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        col = col + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "DATE")
        myform.MSHFlexGrid1.set_ColWidth(col, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        col = col + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "Type")
        myform.MSHFlexGrid1.set_ColWidth(col, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        col = col + 1
        If cbox = 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "Name")
            myform.MSHFlexGrid1.set_ColWidth(col, 2400)
            myform.MSHFlexGrid1.set_ColAlignment(col, 1)
            col = col + 1
        End If
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "PRODCUT NAME")
        myform.MSHFlexGrid1.set_ColWidth(col, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)
        col = col + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "BATCH")
        myform.MSHFlexGrid1.set_ColWidth(col, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)
        col = col + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "QTY")
        myform.MSHFlexGrid1.set_ColWidth(col, 1400)
        ' Alignment 7 right-aligns the numeric columns, while 1 left-aligns the text columns.
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
        col = col + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "UNLD CHARGE")
        myform.MSHFlexGrid1.set_ColWidth(col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
        col = col + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "AMOUNT")
        myform.MSHFlexGrid1.set_ColWidth(col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
        col = col + 1

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        ' Keeps the label's current font name and size and only switches it to bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "Labour Ledger"
        myform.Label3.Text = "Labour Ledger From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        myform.Show()
        totalqty = 0
        Dim Flexi As Integer
        ' In detail view the data starts at row 2, so row 1 stays blank between the header and the
        ' first labourer's name row.
        If cbox = 1 Then
            Flexi = 2
            col = 0
        Else
            Flexi = 1
        End If
        col = 0
        Dim psql As String, pesql As String, tmpsql As String
        psql = ""
        pesql = ""
        tmpsql = ""
        ' The labour names of pcCode ('A','B''C', quotes doubled), then the dates: the values of one part.
        Dim lc() As Object = Text.RegularExpressions.Regex.Matches(pcCode & "", "'((?:[^']|'')*)'").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) CObj(m.Groups(1).Value.Replace("''", "'"))).ToArray()
        ' The order matters: all names first, then the from and to dates, matching the IN list
        ' followed by the two date placeholders in each SELECT.
        Dim lv() As Object = lc.Concat(New Object() {Rpt_MDY(p_Dt1), Rpt_MDY(p_Dt2)}).ToArray()
        ' curtype1 picks purchases and curtype2 picks challans. Both set gives a UNION ALL of the
        ' two sources. If neither is 1, tmpsql stays empty, the open fails under On Error Resume
        ' Next, and the loop never runs.
        If curtype1 = 1 And curtype2 = 1 Then


            If cbox = 1 Then
                ' In a UNION, output column names come from the first SELECT. So sno is aliased
                ' asno here, converted with val() so that "10" sorts after "9" in the ORDER BY,
                ' which can only name output columns.
                psql = "Select 'PUR' AS typee,PurchaseLabourDetail.labourName,val(PurchaseLabourDetail.sno) as asno,purchase.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty as quantity,PurchaseLabourDetail.unloadingrate as ucharge,sum(PurchaseLabourDetail.unloadingToPay) as amt from (PurchaseLabourDetail left join purchase on PurchaseLabourDetail.sno = purchase.sno)left join product on PurchaseLabourDetail.pno1=product.pno1 where PurchaseLabourDetail.labourName in (" & Rpt_Marks(lc) & ") and purchase.sdate between  ? and ? group by PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,purchase.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty ,PurchaseLabourDetail.unloadingrate  "
                pesql = "Select 'CHALAN' AS type,PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,challan.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty as quantity,PurchaseLabourDetail.unloadingrate as ucharge,sum(PurchaseLabourDetail.unloadingToPay) as amt from (PurchaseLabourDetail left join challan on PurchaseLabourDetail.sno = challan.sno)left join product on PurchaseLabourDetail.pno1=product.pno1 where PurchaseLabourDetail.labourName in (" & Rpt_Marks(lc) & ") and challan.sdate between  ? and ? group by PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,challan.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty ,PurchaseLabourDetail.unloadingrate "
                ' Ordering by labourName first keeps each labourer's rows together, which the
                ' name-change test in the loop relies on.
                tmpsql = psql & " union all " & pesql & " order by PurchaseLabourDetail.labourName,sdate,asno,product.pname "

            Else


                psql = "Select 'PUR' AS typee,PurchaseLabourDetail.labourName,val(PurchaseLabourDetail.sno) as asno,purchase.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty as quantity,PurchaseLabourDetail.unloadingrate as ucharge,sum(PurchaseLabourDetail.unloadingToPay) as amt from (PurchaseLabourDetail left join purchase on PurchaseLabourDetail.sno = purchase.sno)left join product on PurchaseLabourDetail.pno1=product.pno1 where PurchaseLabourDetail.labourName in (" & Rpt_Marks(lc) & ") and purchase.sdate between  ? and ?  group by PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,purchase.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty ,PurchaseLabourDetail.unloadingrate  "
                pesql = "Select 'CHALAN' AS type,PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,challan.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty as quantity,PurchaseLabourDetail.unloadingrate as ucharge,sum(PurchaseLabourDetail.unloadingToPay) as amt from (PurchaseLabourDetail left join challan on PurchaseLabourDetail.sno = challan.sno)left join product on PurchaseLabourDetail.pno1=product.pno1 where PurchaseLabourDetail.labourName in (" & Rpt_Marks(lc) & ") and challan.sdate between  ? and ?  group by PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,challan.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty ,PurchaseLabourDetail.unloadingrate  "
                ' The flat view orders by date only, so labourers' rows interleave and no grouping
                ' is done.
                tmpsql = psql & " union all " & pesql & " order by sdate,asno,product.pname "

            End If


        Else

            If curtype1 = 1 Then

                If cbox = 1 Then

                    ' With no UNION there is no asno alias, so the ORDER BY applies val() to sno
                    ' directly.
                    psql = "Select 'PUR' AS typee,PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,purchase.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty as quantity,PurchaseLabourDetail.unloadingrate as ucharge,sum(PurchaseLabourDetail.unloadingToPay) as amt from (PurchaseLabourDetail left join purchase on PurchaseLabourDetail.sno = purchase.sno)left join product on PurchaseLabourDetail.pno1=product.pno1 where PurchaseLabourDetail.labourName in (" & Rpt_Marks(lc) & ") and purchase.sdate between  ? and ? group by PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,purchase.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty ,PurchaseLabourDetail.unloadingrate order by PurchaseLabourDetail.labourName,sdate,val(PurchaseLabourDetail.sno),product.pname "
                    tmpsql = psql
                Else
                    psql = "Select 'PUR' AS typee,PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,purchase.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty as quantity,PurchaseLabourDetail.unloadingrate as ucharge,sum(PurchaseLabourDetail.unloadingToPay) as amt from (PurchaseLabourDetail left join purchase on PurchaseLabourDetail.sno = purchase.sno)left join product on PurchaseLabourDetail.pno1=product.pno1 where PurchaseLabourDetail.labourName in (" & Rpt_Marks(lc) & ") and purchase.sdate between  ? and ?  group by PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,purchase.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty ,PurchaseLabourDetail.unloadingrate order by sdate,val(PurchaseLabourDetail.sno),product.pname "
                    tmpsql = psql
                End If
            Else

                If curtype2 = 1 Then
                    If cbox = 1 Then

                        pesql = "Select 'CHALAN' AS typee,PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,challan.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty as quantity,PurchaseLabourDetail.unloadingrate as ucharge,sum(PurchaseLabourDetail.unloadingToPay) as amt from (PurchaseLabourDetail left join challan on PurchaseLabourDetail.sno = challan.sno)left join product on PurchaseLabourDetail.pno1=product.pno1 where PurchaseLabourDetail.labourName in (" & Rpt_Marks(lc) & ") and challan.sdate between  ? and ? group by PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,challan.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty ,PurchaseLabourDetail.unloadingrate order by PurchaseLabourDetail.labourName,sdate,val(PurchaseLabourDetail.sno),product.pname "
                        tmpsql = pesql
                    Else
                        pesql = "Select 'CHALAN' AS typee,PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,challan.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty as quantity,PurchaseLabourDetail.unloadingrate as ucharge,sum(PurchaseLabourDetail.unloadingToPay) as amt from (PurchaseLabourDetail left join challan on PurchaseLabourDetail.sno = challan.sno)left join product on PurchaseLabourDetail.pno1=product.pno1 where PurchaseLabourDetail.labourName in (" & Rpt_Marks(lc) & ") and challan.sdate between  ? and ?  group by PurchaseLabourDetail.labourName,PurchaseLabourDetail.sno,challan.sdate,product.pname,PurchaseLabourDetail.batchno,PurchaseLabourDetail.qty ,PurchaseLabourDetail.unloadingrate order by sdate,val(PurchaseLabourDetail.sno),product.pname "
                        tmpsql = pesql
                    End If
                End If

            End If

        End If
        If rs.State = 1 Then rs.Close()
        ' The union repeats the name list and date pair in each half, so lv is passed a second
        ' time for those extra placeholders. Single-source queries pass an empty second array.
        rs.Open(Rpt_CmdT(pub_Conn, tmpsql, lv, If(curtype1 = 1 And curtype2 = 1, lv, New Object() {})), , ADODB.CursorTypeEnum.adOpenStatic)
        If rs.RecordCount > 0 Then rs.MoveFirst()

        curstk = ""
        tempt = ""
        totalqty = 0.0
        totpurin = 0.0
        totalsales = 0.0
        totCurrRate = 0.0
        pnameBal = 0.0
        totalrw = 0.0

        Dim Count As Long
        Dim nId As Integer

        ' Testing State guards the case where the open failed and the recordset is still closed.
        While rs.State = 1 AndAlso rs.EOF = False

            col = 0

            ' AbsolutePosition is 1 only on the first record, which is when the wait dialog is
            ' opened and its id kept in nId.
            Count = rs.AbsolutePosition
            Dim msg, Capt As String

            msg = "Debit Note Register " & cdt1 & " To " & cdt2
            If Val(Count) = 1 Then
                nId = pmsSetProcess("Please Wait !!! Preparing Report.....", msg)
            Else
                ' On every later record, the dialog's status is polled. When it returns True, the
                ' recordset and connection are closed and the method leaves with the grid as
                ' filled so far, skipping totals and the user log.
                If pmsProcessStatus(nId, "") Then
                    If rs.State = 1 Then rs.Close()
                    If pub_Conn.State = 1 Then pub_Conn.Close()
                    Exit Sub
                End If
            End If
            Capt = "Gathering Information....."
            If cbox = 1 Then


                ' A change of labourName starts a new group. The comparison ignores case, and
                ' because tempt starts empty, the first record always opens a group.
                curstk = rs.Fields("labourName").Value
                If UCase(curstk) <> UCase(tempt) Then
                    ' The subtotal row is written only when the finished group had two or more
                    ' detail rows. A single-row group already shows its own figures.
                    If pnameBal > 1 Then
                        myform.MSHFlexGrid1.Row = Flexi
                        myform.MSHFlexGrid1.Col = 3

                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(Flexi, 3, "Total:")

                        myform.MSHFlexGrid1.Row = Flexi
                        myform.MSHFlexGrid1.Col = 5

                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(Flexi, 5, Format(totalqty, "########0.00"))

                        myform.MSHFlexGrid1.Row = Flexi
                        myform.MSHFlexGrid1.Col = 7

                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(Flexi, 7, Format(totalsales, "########0.00"))
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        Flexi = Flexi + 1
                    End If

                    ' The group's totals roll into the grand totals on every change, even when no
                    ' subtotal row was written. On the first record they are still zero.
                    totCurrRate = totCurrRate + totalsales

                    totpurin = totpurin + totalqty
                    totalsales = 0.0
                    totalqty = 0.0
                    pnameBal = 0.0

                    myform.MSHFlexGrid1.Row = Flexi
                    myform.MSHFlexGrid1.Col = 3

                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    ' The name row uses column 3, the product-name column in this layout, and is
                    ' counted in totalrw for the grand-total test.
                    myform.MSHFlexGrid1.set_TextMatrix(Flexi, 3, rs.Fields("labourName").Value)
                    totalrw = totalrw + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    Flexi = Flexi + 1
                End If

                tempt = rs.Fields("labourName").Value
            End If
            ' Column 2 is read by position because it is asno in the union query but sno in the
            ' single-source ones.
            myform.MSHFlexGrid1.set_TextMatrix(Flexi, col, rs.Fields(2).Value)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(Flexi, col, rs.Fields("sdate").Value)
            col = col + 1
            ' For challan rows in the union this still works, since the field takes its name,
            ' typee, from the first SELECT.
            myform.MSHFlexGrid1.set_TextMatrix(Flexi, col, rs.Fields("typee").Value)
            col = col + 1
            If cbox = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, col, rs.Fields("labourName").Value)
                col = col + 1
            End If

            myform.MSHFlexGrid1.set_TextMatrix(Flexi, col, rs.Fields("pname").Value)

            col = col + 1

            myform.MSHFlexGrid1.set_TextMatrix(Flexi, col, rs.Fields("batchno").Value)
            col = col + 1
            ' Detail cells get the raw field values, while totals accumulate Val of those values
            ' and are formatted only in the total rows.
            myform.MSHFlexGrid1.set_TextMatrix(Flexi, col, rs.Fields("quantity").Value)
            col = col + 1
            totalqty = totalqty + Val(rs.Fields("quantity").Value)

            myform.MSHFlexGrid1.set_TextMatrix(Flexi, col, rs.Fields("ucharge").Value)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(Flexi, col, rs.Fields("amt").Value)
            totalsales = totalsales + Val(rs.Fields("amt").Value)

            ' Adding a row and advancing Flexi keeps the pointer on a fresh blank last row for the
            ' next write.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            Flexi = Flexi + 1
            ' pnameBal counts detail rows since the last name row, or since the start in the flat
            ' view.
            pnameBal = pnameBal + 1

            rs.MoveNext()
        End While
        ' Count is still 0 when no record was read, so no dialog was opened and none is closed.
        If Count > 0 Then pmsCloseProcess(nId)
        ' In the flat view, QTY and AMOUNT sit at columns 6 and 8 because the Name column is
        ' present. In detail view they sit at 5 and 7.
        If cbox = 0 Then
            If pnameBal > 1 Then
                myform.MSHFlexGrid1.Row = Flexi
                myform.MSHFlexGrid1.Col = 3

                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, 3, "Total:")

                myform.MSHFlexGrid1.Row = Flexi
                myform.MSHFlexGrid1.Col = 6

                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, 6, Format(totalqty, "########0.00"))

                myform.MSHFlexGrid1.Row = Flexi
                myform.MSHFlexGrid1.Col = 8

                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, 8, Format(totalsales, "########0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Flexi = Flexi + 1
            End If

        Else
            ' This closes the last labourer's group, which the name-change test never reaches.
            If pnameBal > 1 Then
                myform.MSHFlexGrid1.Row = Flexi
                myform.MSHFlexGrid1.Col = 3

                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, 3, "Total:")

                myform.MSHFlexGrid1.Row = Flexi
                myform.MSHFlexGrid1.Col = 5

                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, 5, Format(totalqty, "########0.00"))

                myform.MSHFlexGrid1.Row = Flexi
                myform.MSHFlexGrid1.Col = 7

                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, 7, Format(totalsales, "########0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Flexi = Flexi + 1
            End If

        End If

        ' The last group's totals have not yet been rolled up, so they are added here. For
        ' example, A has quantities 5, 5 and 10, and B has 4. A gets a subtotal of 20, B gets none
        ' because it has one row, and GTotal shows 24.
        If cbox = 1 Then
            ' A grand total appears only when more than one labourer was listed.
            If totalrw > 1 Then
                totCurrRate = totCurrRate + totalsales
                totpurin = totpurin + totalqty

                ' Adding a row before writing leaves one blank row between the last line and
                ' GTotal.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Flexi = Flexi + 1

                myform.MSHFlexGrid1.Row = Flexi
                myform.MSHFlexGrid1.Col = 3

                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, 3, "GTotal:")

                myform.MSHFlexGrid1.Row = Flexi
                myform.MSHFlexGrid1.Col = 5

                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, 5, Format(totpurin, "########0.00"))

                myform.MSHFlexGrid1.Row = Flexi
                myform.MSHFlexGrid1.Col = 7

                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Flexi, 7, Format(totCurrRate, "########0.00"))
            End If

        End If

        ' The log gets the form title and at most the first 200 characters of the report caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If pub_Conn.State = 1 Then pub_Conn.Close()
    End Sub
End Class
