' Builds a comparative party summary grid on myform for a list of party codes and a date range,
' from sales, transfer-outs, credit notes and money receipts. Report-word prefixes come from the
' Parameter table and are joined onto document numbers in SQL. The selected document sets are
' combined with UNION ALL and sorted by party. One pass over the rows then writes a yellow party
' header, one line per document, a bold TOTAL row for parties with more than one line, and a GRAND
' TOTAL row when more than one party appears. Per-party sums are reset at each party change, while
' the report-wide sums keep growing across parties.
Option Strict Off
Option Explicit On
Imports System.Drawing.Text
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.io
Imports System.data
Imports System.data.OleDb
Imports System.Data.SqlClient
Imports System
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are put between # delimiters as date literals, and P_TPROD1 goes straight
    ''' inside IN (...), so it must already be a comma-separated code list. qtype 1 takes sales, 2
    ''' takes transfer-outs and 3 takes both; credit notes and receipts are included in all three.
    ''' </summary>
    Public Sub SK_PartySummaryReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal qtype As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        Dim i As Integer
        Dim j As Long
        Dim strmain, strpname As String
        Dim dblsalegross As Double
        Dim dbltou As Double
        Dim dblcramt As Double
        Dim dblnetamt As Double
        Dim RecRowINDEX As Integer
        Dim tmpstring, tmpsale, PurchWordPrefix, TinWordPrefix, SaleWordPrefix, ToutWordPrefix, tmp As String

        Dim dblCommoditytax As Double

        Dim intpsub As Integer
        Dim intp As Integer
        Dim elapsedTime As Long
        Dim ProcessNo As Integer
        Dim dblBookTotalFre As Double
        Dim dblDamageAmt2 As Double
        Dim dblTotalTCSamt As Double

        ' Any failing statement is skipped and the next one runs, so a bad query leaves the grid
        ' with headers only instead of raising an error.
        On Error Resume Next
        Dim lgf As New clsPmsErrorLog
        Dim dbcom As New ADODB.Connection
        Dim rssell As ADODB.Recordset
        Dim pname As String
        dbcom.Open(constring)
        rssell = New ADODB.Recordset
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
        myform.Label3.Text = "Comparative Analysis Party Summary Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Party Summary Comparative Analysis Report ||"

        ' letterformat also gates the progress dialog in the loop below, so a hidden form runs
        ' without progress or cancel.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The grid is reset to a header row 0 plus one body row, with six columns: party or
        ' document number, date, and four amount columns.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(6)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY / NO")
        myform.MSHFlexGrid1.set_ColWidth(0, 2000)
        ' Column alignment 1 is left-centre for the text columns, and 7 is right-centre for the
        ' amount columns.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "GROSS")
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "TOUT AMT")
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "CREDIT NOTE")
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "COLLECTION")
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        ' This leaves Rows at 3 and RecRowINDEX at 1, which is the starting point the first party
        ' header builds on.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        RecRowINDEX = RecRowINDEX + 1
        ' Hiding is done by setting the width to 0. Sales only hides TOUT AMT, transfer-out only
        ' hides GROSS, and qtype 3 keeps both visible.
        If qtype = 1 Then
            myform.MSHFlexGrid1.set_ColWidth(3, 0)
        Else
            If qtype = 2 Then
                myform.MSHFlexGrid1.set_ColWidth(2, 0)

            Else
                If qtype = 3 Then

                End If
            End If

        End If

        rssell = Nothing
        rssell = New ADODB.Recordset
        ' Only the first Parameter row is read for the four report words.
        rssell.Open("Select * From Parameter", dbcom, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Each non-empty word becomes a quoted SQL literal with its own quotes doubled and a
        ' hyphen added, for example INV gives 'INV-', so the number shows as INV-1234. An empty
        ' word gives '', which adds nothing to the number.
        If rssell.Fields("PurchaseReportWord").Value <> "" Then
            PurchWordPrefix = "'" & Replace(rssell.Fields("PurchaseReportWord").Value & "", "'", "''") & "-'"
        Else
            PurchWordPrefix = "''"
        End If
        If rssell.Fields("TinReportWord").Value <> "" Then
            TinWordPrefix = "'" & Replace(rssell.Fields("TinReportWord").Value & "", "'", "''") & "-'"
        Else
            TinWordPrefix = "''"
        End If
        If rssell.Fields("SaleReportWord").Value <> "" Then
            SaleWordPrefix = "'" & Replace(rssell.Fields("SaleReportWord").Value & "", "'", "''") & "-'"
        Else
            SaleWordPrefix = "''"
        End If
        If rssell.Fields("ToutReportWord").Value <> "" Then
            ToutWordPrefix = "'" & Replace(rssell.Fields("ToutReportWord").Value & "", "'", "''") & "-'"
        Else
            ToutWordPrefix = "''"
        End If

        ' The Parameter recordset is closed before the same variable is reused for the report
        ' query.
        If Not IsNothing(rssell) Then
            If rssell.State = 1 Then rssell.Close()
            rssell = Nothing
        End If

        ' Every SELECT returns the same seven columns in the same order, which UNION ALL needs. A
        ' source fills only its own amount column, and the others are the text '0'.
        tmpsale = "Select Party.Pname As Party," & SaleWordPrefix & " + Sale.Invno As Sno,Sale.Invdate As Sdate, Sale.Gross As Gross,'0' As TGross,'0' As CGross,'0' As Coll From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Party.PCODE In (" & P_TPROD1 & ") And Sale.invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        tmp = "Select Party.Pname As Party," & ToutWordPrefix & " + + Transferout.Invno As Sno,Transferout.Invdate As Sdate, '0' As Gross,Transferout.Gross As TGross,'0' As CGross,'0' As Coll From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Party.PCODE In (" & P_TPROD1 & ") And Transferout.invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        ' Both prefix variables are reused here to hold the credit-note and money-receipt queries,
        ' which have fixed CDT- and MRT- number prefixes. Receipts are included only when Cramount
        ' is above 0.
        PurchWordPrefix = "Select Party.Pname As Party,'CDT-' + Credit.Creditno As Sno,Credit.Creditdate As Sdate, '0' As Gross,'0' As TGross,Credit.Gross As CGross,'0' As Coll From Credit INNER JOIN Party On Credit.Pcode = Party.Pcode Where Party.PCODE In (" & P_TPROD1 & ") And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        TinWordPrefix = "Select Party.Pname As Party,'MRT-' + Moneydetail.Mno As Sno,Moneydetail.Mdate As Sdate, '0' As Gross,'0' As TGross,'0' As CGross,Moneydetail.Cramount As Coll From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Party.PCODE In (" & P_TPROD1 & ") And Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Moneydetail.Cramount > (0)"

        ' Sorting by Party first keeps each party's rows together, and the party-break logic in
        ' the loop relies on that.
        If qtype = 3 Then
            tmpstring = tmpsale & " UNION ALL " & tmp & " UNION ALL " & PurchWordPrefix & " UNION ALL " & TinWordPrefix & " Order By Party,Sdate,Sno"
        Else
            If qtype = 1 Then
                tmpstring = tmpsale & " UNION ALL " & PurchWordPrefix & " UNION ALL " & TinWordPrefix & " Order By Party,Sdate,Sno"
            Else
                If qtype = 2 Then
                    tmpstring = tmp & " UNION ALL " & PurchWordPrefix & " UNION ALL " & TinWordPrefix & " Order By Party,Sdate,Sno"
                End If
            End If
        End If

        rssell = Nothing
        rssell = New ADODB.Recordset
        ' A static cursor gives a usable RecordCount and AbsolutePosition, which the count check
        ' and the progress step depend on.
        rssell.Open(tmpstring, dbcom, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim intRec As Integer
        intRec = rssell.RecordCount
        If intRec > 0 Then
            elapsedTime = rssell.RecordCount

            While Not (rssell.EOF)

                ' On the first record a progress dialog is opened. On later records, a true result
                ' from pmsProcessStatus closes the recordset and the connection and leaves the
                ' grid partly filled.
                If letterformat = 0 Then
                    i = rssell.AbsolutePosition
                    j = i
                    strmain = "Party Summary Comparative Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(j) = 1 Then
                        ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", strmain)
                    Else
                        If pmsProcessStatus(ProcessNo, strmain) Then
                            If rssell.State = 1 Then rssell.Close()
                            rssell = Nothing
                            dbcom.Close()
                            Exit Sub
                        End If
                    End If
                End If

                pname = rssell.Fields("Party").Value

                ' strpname starts empty, so the first record opens a header unless its party name
                ' is blank. Names are compared after trimming both ends.
                If LTrim(RTrim(pname)) <> LTrim(RTrim(strpname)) Then

                    ' intp is the number of detail lines written for the previous party. Its TOTAL
                    ' row is added only when it had two or more lines, directly under its last
                    ' line.
                    If intp > 1 Then
                        RecRowINDEX = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = RecRowINDEX + 1
                        myform.MSHFlexGrid1.Row = RecRowINDEX
                        myform.MSHFlexGrid1.col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 0, "TOTAL : ")

                        myform.MSHFlexGrid1.Row = RecRowINDEX

                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 2, Format(Val((dblsalegross)), "########0.00"))

                        myform.MSHFlexGrid1.Row = RecRowINDEX

                        myform.MSHFlexGrid1.col = 3
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 3, Format(Val((dbltou)), "########0.00"))

                        myform.MSHFlexGrid1.Row = RecRowINDEX

                        myform.MSHFlexGrid1.col = 4
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 4, Format(Val((dblcramt)), "########0.00"))

                        myform.MSHFlexGrid1.Row = RecRowINDEX

                        myform.MSHFlexGrid1.col = 5
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 5, Format(Val((dblnetamt)), "########0.00"))

                    End If

                    ' For the first party intp is 0, so RecRowINDEX is still 1. Rows drops to 2,
                    ' then grows to 3, and the header lands in row 2, which leaves row 1 blank.
                    ' For later parties, the old last row plus one stays blank as a spacer, and
                    ' the header goes one row below it.
                    If intp > 0 Then
                        RecRowINDEX = myform.MSHFlexGrid1.Rows
                    End If

                    myform.MSHFlexGrid1.Rows = RecRowINDEX + 1
                    RecRowINDEX = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = RecRowINDEX + 1

                    myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 0, rssell.Fields("Party").Value)

                    myform.MSHFlexGrid1.Row = RecRowINDEX

                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' intpsub counts parties seen, and it decides the final TOTAL placement and
                    ' whether a grand total is written.
                    intpsub = intpsub + 1

                    dblsalegross = 0
                    dbltou = 0
                    dblcramt = 0
                    dblnetamt = 0
                    intp = 0

                End If

                ' The name is stored after the header step, so the next record is compared with
                ' this party.
                strpname = rssell.Fields("Party").Value

                ' Each document gets a new row appended at the end of the grid.
                RecRowINDEX = myform.MSHFlexGrid1.Rows

                myform.MSHFlexGrid1.Rows = RecRowINDEX + 1
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 0, rssell.Fields("Sno").Value)

                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 1, Format(rssell.Fields("Sdate").Value, "dd/MM/yy"))

                ' Amounts are written only when positive, so the '0' placeholders and non-positive
                ' values leave the cell blank.
                If rssell.Fields("Gross").Value > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 2, Format(Val(rssell.Fields("Gross").Value), "########0.00"))
                End If

                ' Both the party sum and the report-wide sum read the value back from the cell,
                ' and a blank cell adds 0 through Val. For example, cells 100.00, blank and 50.00
                ' add up to 150 in both sums.
                dblsalegross = Val(dblsalegross) + Val(myform.MSHFlexGrid1.get_TextMatrix(RecRowINDEX, 2))
                dblBookTotalFre = Val(dblBookTotalFre) + Val(myform.MSHFlexGrid1.get_TextMatrix(RecRowINDEX, 2))

                If rssell.Fields("TGross").Value > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 3, Format(Val(rssell.Fields("TGross").Value), "########0.00"))
                End If

                dbltou = Val(dbltou) + Val(myform.MSHFlexGrid1.get_TextMatrix(RecRowINDEX, 3))

                ' dblDamageAmt2, dblCommoditytax and dblTotalTCSamt keep report-wide sums of the
                ' TOUT AMT, CREDIT NOTE and COLLECTION cells, and dblBookTotalFre keeps the sum
                ' for GROSS.
                dblDamageAmt2 = Val(dblDamageAmt2) + Val(myform.MSHFlexGrid1.get_TextMatrix(RecRowINDEX, 3))

                If rssell.Fields("CGross").Value > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 4, Format(Val(rssell.Fields("CGross").Value), "########0.00"))
                End If

                dblcramt = Val(dblcramt) + Val(myform.MSHFlexGrid1.get_TextMatrix(RecRowINDEX, 4))

                dblCommoditytax = Val(dblCommoditytax) + Val(myform.MSHFlexGrid1.get_TextMatrix(RecRowINDEX, 4))

                If rssell.Fields("Coll").Value > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 5, Format(Val(rssell.Fields("Coll").Value), "########0.00"))
                End If
                dblnetamt = Val(dblnetamt) + Val(myform.MSHFlexGrid1.get_TextMatrix(RecRowINDEX, 5))

                dblTotalTCSamt = Val(dblTotalTCSamt) + Val(myform.MSHFlexGrid1.get_TextMatrix(RecRowINDEX, 5))

                intp = intp + 1

                rssell.MoveNext()

            End While

            ' This writes the last party's TOTAL, which the loop cannot reach because no later
            ' party triggers a break. RecRowINDEX holds the last detail row here. With a single
            ' party it is first moved to Rows, so one blank row precedes TOTAL. With several
            ' parties, TOTAL goes directly under the last line.
            If intp > 1 Then
                If intpsub = 1 Then
                    RecRowINDEX = myform.MSHFlexGrid1.Rows
                End If

                myform.MSHFlexGrid1.Rows = RecRowINDEX + 1
                RecRowINDEX = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = RecRowINDEX + 1
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 0, "TOTAL : ")
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 2, Format(Val((dblsalegross)), "########0.00"))
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 3, Format(Val((dbltou)), "########0.00"))
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 4, Format(Val((dblcramt)), "########0.00"))
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 5, Format(Val((dblnetamt)), "########0.00"))

            End If

            ' A grand total is written only when more than one party appeared. It goes after one
            ' blank row and uses the report-wide sums. Columns 0, 2, 3, 4 and 5 are shaded yellow
            ' one cell at a time by moving Row and Col.
            If intpsub > 1 Then

                RecRowINDEX = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = RecRowINDEX + 1
                RecRowINDEX = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = RecRowINDEX + 1
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 0, "GRAND TOTAL : ")
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 2, Format(Val((dblBookTotalFre)), "########0.00"))
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 3, Format(Val((dblDamageAmt2)), "########0.00"))
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 4, Format(Val((dblCommoditytax)), "########0.00"))
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(RecRowINDEX, 5, Format(Val((dblTotalTCSamt)), "########0.00"))
                myform.MSHFlexGrid1.Row = RecRowINDEX
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            End If

            ' The progress dialog is closed and a user log entry is written with the form title
            ' and the first 200 characters of the label. Both happen only when at least one record
            ' was found.
            SK_ModGlobal.pmsCloseProcess(ProcessNo)
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        End If

        If Not IsNothing(rssell) Then

            If rssell.State = 1 Then rssell.Close()
            rssell = Nothing

        End If

        ' One extra blank row is added at the end. FixedRows of 1 keeps header row 0 in place
        ' while scrolling, and the current cell is moved to row 1, column 0.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1

        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0

        dbcom.Close()
        rssell = Nothing
        GC.Collect()

    End Sub

End Class
