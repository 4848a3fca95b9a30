' Fills the form's MSHFlexGrid1 with a debit register. One grouped query reads debit-note lines,
' and purchase-return and transfer-in-return lines can be unioned in. The rows are read once in
' party order. The loop keeps the last party and the last note number to decide when to start a
' party row or a note and where to insert bill, company and grand totals, which it sums from the
' formatted amount cells. The form is shown or hidden before the query runs, progress is tracked
' only when letterformat is 0, and a normal finish writes a user-log entry from the caption and
' label.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' p_tprod is spliced into an IN list compared with party.pname, so it must be a ready
    ''' comma-separated list of quoted names. P_Status goes into the status IN list the same way.
    ''' p_Dt1 and p_Dt2 sit between # delimiters. STYPE = 1 adds purchase-return lines and qtype = 1
    ''' adds transfer-in-return lines.
    ''' </summary>
    Public Sub Sk_PartyProdDebitRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, _
ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, _
ByVal P_TPROD1 As String, ByVal P_Status As Object, ByVal STYPE As Integer, ByVal qtype As Integer, _
ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim rcount As Integer
        Dim rcountp As Long
        Dim rcountp1 As Integer
        Dim rcountp2 As Integer
        Dim rcountp3 As Integer
        Dim h_rcount As Long
        Dim total_in As Double
        Dim grand_in As Double
        Dim comp_in As Double
        Dim pctr As Integer
        Dim last_pname As String
        Dim last_pno As String
        Dim stockdate As String
        Dim pno1 As String

        ' Any run-time error below is skipped and execution continues with the next statement. A
        ' failed query therefore yields an empty or partial grid rather than an exception.
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog                               '*** Declare Class

        Dim serverdbsmconn As New ADODB.Connection

        serverdbsmconn.Open((constring))

        Dim strsearch As String
        Dim rcount1 As Integer
        Dim LastRtype As String

        Dim pctr1 As Integer
        Dim pworks As String

        Dim rs12 As New ADODB.Recordset

        ' The form is shown or hidden before any data is read. With letterformat 0 it is therefore
        ' visible while the grid is being filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "|| Debit Note Register Price Diff Accounts ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "Company/Product Wise Debit Register[Price Diff] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Company/Product Wise Debit Register[Price Diff] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If

        With myform
            ' The set_ and get_ calls are the interop accessor forms of the indexed grid
            ' properties. Rows = 2 leaves row 0 for headers and row 1 empty, and data rows are
            ' appended from row 2.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(10)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY NAME")
            .MSHFlexGrid1.set_ColWidth(0, 2300)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "DEBIT NO")
            .MSHFlexGrid1.set_ColWidth(1, 1200)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "DDT DATE")
            .MSHFlexGrid1.set_ColWidth(2, 1200)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(3, 2500)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "QTY")
            .MSHFlexGrid1.set_ColWidth(4, 1000)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "INV RATE")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "CURR RATE")
            .MSHFlexGrid1.set_ColWidth(6, 1300)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "DIFF")
            .MSHFlexGrid1.set_ColWidth(7, 1300)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "AMT")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "STATUS")
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
        End With

        strsearch = "SELECT party.pname As Party, 'DDT-' + debit.creditno As Sno, debit.creditdate As Sdate, " _
        & "product.pname As Product, debitdetail.rate2 As Invrate, debitdetail.rate1 As Currate, " _
        & "Sum(debitdetail.quantity) AS Qty,(debitdetail.rate2-debitdetail.rate1) As Diff, " _
        & "Sum(debitdetail.Amount-debitdetail.discount) As Amount,DEBITDETAIL.STATUS "

        ' The INNER JOINs keep only debit lines with a matching debit header, party and product.
        ' Unlike the credit register, this query filters on party name rather than party code and
        ' has no company filter.
        strsearch = strsearch & "FROM ((debit INNER JOIN debitdetail ON debit.creditno = debitdetail.creditno) " _
        & "INNER JOIN party ON debit.pcode = party.pcode) INNER JOIN product ON debitdetail.pno1 = product.pno1 " _
        & "Where debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And party.pname In (" & p_tprod & ") " _
        & "And debitdetail.Status In (" & P_Status & ")"

        strsearch = strsearch & " GROUP BY party.pname, debit.creditno, debit.creditdate, product.pname, " _
        & "debitdetail.rate2, debitdetail.rate1,DEBITDETAIL.STATUS"

        Dim ORDERSTR As String
        ' Without a UNION, the sort can name the table column. With one, only output names are
        ' allowed, so the branches below switch to PARTY,SNO.
        ORDERSTR = " ORDER BY PARTY.PNAME "

        If STYPE = 1 Then

            strsearch = strsearch & " UNION SELECT party.pname AS PARTY, 'PUR R-' + PURRETURNDETAIL.creditno AS SNO, " _
            & "PURCHASE.SDATE AS SDATE, product.pname AS PRODUCT, PURRETURNDETAIL.rate2 AS INVRATE, " _
            & "PURRETURNDETAIL.rate1 AS CURRATE, SUM(PURRETURNDETAIL.quantity) AS QTY, " _
            & "(PURRETURNDETAIL.rate2-PURRETURNDETAIL.rate1) AS DIFF, " _
            & "SUM(PURRETURNDETAIL.amount-PURRETURNDETAIL.discount) AS AMOUNT,PURRETURNDETAIL.STATUS "

            ' Purchase-return lines are tied to PURCHASE through SNO = creditno and filtered on
            ' the purchase date. The WHERE conditions discard any rows the LEFT JOINs could not
            ' match.
            strsearch = strsearch & "FROM ((PURRETURNDETAIL LEFT JOIN PURCHASE " _
            & "ON PURCHASE.SNO=PURRETURNDETAIL.creditno) LEFT JOIN product " _
            & "ON product.pno1=PURRETURNDETAIL.pno1) LEFT JOIN party ON party.pcode=PURCHASE.pcode " _
            & "Where PURCHASE.Sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " _
            & " And party.pNAME In (" & p_tprod & ") And PURRETURNDETAIL.Status In (" & P_Status & ")"

            strsearch = strsearch & " GROUP BY party.pname, PURRETURNDETAIL.creditno, PURCHASE.Sdate, " _
            & "product.pname, PURRETURNDETAIL.rate2, PURRETURNDETAIL.rate1, PURRETURNDETAIL.STATUS"

            ORDERSTR = " ORDER BY PARTY,SNO "

        End If

        If qtype = 1 Then
            strsearch = strsearch & " UNION SELECT party.pname AS PARTY,'TIN R-' + TINRETURNDETAIL.creditno AS SNO,TRANSFERIN.SDATE AS SDATE," _
            & "product.pname AS PRODUCT,TINRETURNDETAIL.rate2 AS INVRATE,TINRETURNDETAIL.rate1 AS CURRATE, " _
            & "SUM(TINRETURNDETAIL.quantity) AS QTY, (TINRETURNDETAIL.rate2-TINRETURNDETAIL.rate1) AS DIFF, " _
            & "SUM(TINRETURNDETAIL.amount-TINRETURNDETAIL.discount) AS AMOUNT,TINRETURNDETAIL.STATUS "

            ' Transfer-in return lines are tied to TRANSFERIN through SNO = creditno and filtered
            ' on its Sdate. They use the 'TIN R-' prefix so their numbers never equal a 'DDT-' or
            ' 'PUR R-' number.
            strsearch = strsearch & "FROM ((TINRETURNDETAIL LEFT JOIN TRANSFERIN " _
            & "ON TRANSFERIN.SNO=TINRETURNDETAIL.creditno) LEFT JOIN product " _
            & "ON product.pno1=TINRETURNDETAIL.pno1)LEFT JOIN party " _
            & "ON party.pcode=TRANSFERIN.pcode " _
            & "Where TRANSFERIN.Sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " _
            & " And party.pNAME In (" & p_tprod & ") And TINRETURNDETAIL.Status In (" & P_Status & ")"

            strsearch = strsearch & " GROUP BY party.pname, TINRETURNDETAIL.creditno, TRANSFERIN.SDATE, " _
            & "product.pname, TINRETURNDETAIL.rate2, TINRETURNDETAIL.rate1 , TINRETURNDETAIL.STATUS"

            ORDERSTR = " ORDER BY PARTY,SNO "

        End If

        rs12 = Nothing
        rs12 = New ADODB.Recordset
        ' A static cursor is needed so that RecordCount below returns the real count rather than
        ' -1.
        rs12.Open(strsearch + ORDERSTR, serverdbsmconn, ADODB.CursorTypeEnum.adOpenStatic)

        rcount = rs12.RecordCount

        h_rcount = rcount + 5
        rcountp = 1

        ' With no rows, the loop and all totals are skipped, and only the header row plus the
        ' trailing rows remain.
        If rcount > 0 Then
            Do While rs12.EOF = False
                ' Progress is tracked only when the form is shown. When letterformat is not 0,
                ' pctr stays 0 and there is no polling.
                If letterformat = 0 Then
                    pctr1 = rs12.AbsolutePosition()
                    rcountp = pctr1
                    pworks = "Company/Product Wise Debit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(rcountp) = 1 Then
                        pctr = pmsSetProcess("Please Wait !!! Preparing Report.....", pworks)
                    Else
                        ' A True result closes the recordset and connection and leaves at once.
                        ' The remaining totals, the user log and pmsCloseProcess are all skipped.
                        If pmsProcessStatus(pctr, "") = True Then
                            rs12.Close()
                            serverdbsmconn.Close()
                            Exit Sub
                        End If
                    End If
                    stockdate = "Gathering Information....."

                End If

                Dim Pname1 As String
                Pname1 = rs12.Fields("Party").Value
                ' On a change of party, totals from the previous party are flushed first. The bill
                ' total needs more than one line in the last note (rcountp1), and the company
                ' total needs more than one note in that party (rcountp3). A party-name row is
                ' then appended, and the party's first line is written on it. rcountp2 counts
                ' parties for the grand-total test.
                If Pname1 <> last_pname Then

                    If Val(rcountp1) > 1 Then
                        rcount1 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rcount1 + 1
                        myform.MSHFlexGrid1.Row = rcount1
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rcount1, 0, "BILL TOTAL : ")
                        myform.MSHFlexGrid1.Row = rcount1
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rcount1, 8, Format(Val(total_in), "########0.00"))
                    End If

                    If Val(rcountp3) > 1 Then
                        rcount1 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rcount1 + 1
                        myform.MSHFlexGrid1.Row = rcount1
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rcount1, 0, "COMPANY TOTAL : ")
                        myform.MSHFlexGrid1.Row = rcount1
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rcount1, 8, Format(Val(comp_in), "########0.00"))
                    End If

                    rcount1 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rcount1 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rcount1, 0, rs12.Fields("Party").Value)
                    rcountp3 = 0
                    rcountp2 = rcountp2 + 1
                    total_in = 0
                    rcountp1 = 0
                    comp_in = 0
                Else
                    ' Same party: a fresh row is appended for this line.
                    rcount1 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rcount1 + 1
                End If
                last_pname = rs12.Fields("Party").Value
                pno1 = rs12.Fields("Sno").Value

                ' A different note number starts a new note. The party branch has already reset
                ' rcountp1, so the bill total here fires only for a note change inside one party.
                ' Example: DDT-1 with two lines and then DDT-2 appends a row, writes the bill
                ' total on the next row, and moves DDT-2 to the row after that, leaving the first
                ' appended row empty.
                If pno1 <> LastRtype Then

                    If Val(rcountp1) > 1 Then
                        rcount1 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rcount1 + 1
                        myform.MSHFlexGrid1.Row = rcount1
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rcount1, 0, "BILL TOTAL : ")
                        myform.MSHFlexGrid1.Row = rcount1
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rcount1, 8, Format(Val(total_in), "########0.00"))
                        rcount1 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rcount1 + 1
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(rcount1, 1, rs12.Fields("Sno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(rcount1, 2, Format(rs12.Fields("Sdate").Value, "dd/MM/yy"))

                    rcountp3 = rcountp3 + 1
                    rcountp1 = 0
                    total_in = 0

                End If
                LastRtype = rs12.Fields("Sno").Value
                ' The number and date are written again on every line, so each line of a note
                ' repeats them.
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 1, rs12.Fields("Sno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 2, Format(rs12.Fields("Sdate").Value, "dd/MM/yy"))
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 3, rs12.Fields("Product").Value)
                If rs12.Fields("Qty").Value <> Int(rs12.Fields("Qty").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(rcount1, 4, Format(rs12.Fields("Qty").Value, "########0.0###"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rcount1, 4, rs12.Fields("Qty").Value)
                End If
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 5, Format(rs12.Fields("Invrate").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 6, Format(rs12.Fields("Currate").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 7, Format(rs12.Fields("Diff").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 8, Format(rs12.Fields("Amount").Value, "########0.00"))

                ' The three sums re-read the two-decimal AMT text with Val, so totals match the
                ' displayed amounts. The format uses no grouping separators, which Val would stop
                ' at.
                total_in = Val(total_in) + Val(myform.MSHFlexGrid1.get_TextMatrix(rcount1, 8))
                comp_in = Val(comp_in) + Val(myform.MSHFlexGrid1.get_TextMatrix(rcount1, 8))
                grand_in = Val(grand_in) + Val(myform.MSHFlexGrid1.get_TextMatrix(rcount1, 8))

                ' Here F is shown as PUR RET. Codes other than E, P, B and F leave the cell empty.
                If rs12.Fields("STATUS").Value = "E" Then
                    myform.MSHFlexGrid1.set_TextMatrix(rcount1, 9, "EXPIRY")
                ElseIf rs12.Fields("STATUS").Value = "P" Then
                    myform.MSHFlexGrid1.set_TextMatrix(rcount1, 9, "PRICE DIFF")
                ElseIf rs12.Fields("STATUS").Value = "B" Then
                    myform.MSHFlexGrid1.set_TextMatrix(rcount1, 9, "BREAKAGE")
                ElseIf rs12.Fields("STATUS").Value = "F" Then
                    myform.MSHFlexGrid1.set_TextMatrix(rcount1, 9, "PUR RET")
                End If

                rcountp1 = rcountp1 + 1
                last_pno = Pname1
                rs12.MoveNext()
            Loop

            ' After the last row, the pending bill and company totals are flushed under the same
            ' conditions as at a party change.
            If Val(rcountp1) > 1 Then
                rcount1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rcount1 + 1
                myform.MSHFlexGrid1.Row = rcount1
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 0, "BILL TOTAL : ")
                myform.MSHFlexGrid1.Row = rcount1
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 8, Format(Val(total_in), "########0.00"))
            End If

            If Val(rcountp3) > 1 Then
                rcount1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rcount1 + 1
                myform.MSHFlexGrid1.Row = rcount1
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 0, "COMPANY TOTAL : ")
                myform.MSHFlexGrid1.Row = rcount1
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 8, Format(Val(comp_in), "########0.00"))
            End If
            ' A grand total appears only when more than one party was listed. One empty spacer row
            ' goes before it, and it is highlighted yellow, unlike the bold subtotals.
            If Val(rcountp2) > 1 Then

                rcount1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rcount1 + 1
                rcount1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rcount1 + 1
                myform.MSHFlexGrid1.Row = rcount1
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 0, "GRAND TOTAL : ")
                myform.MSHFlexGrid1.Row = rcount1
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rcount1, 8, Format(Val(grand_in), "########0.00"))
            End If
        End If

        ' State 1 means the recordset is open, so it is closed before the reference is released.
        If Not IsNothing(rs12) Then
            If rs12.State = 1 Then
                rs12.Close()
            End If
            rs12 = Nothing
        End If

        ' One trailing empty row is added, row 0 stays fixed as the header, and the current cell
        ' is reset to row 1, column 0.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0

        ' The log entry takes the form caption and the first 200 characters of the label, together
        ' with the connection string and operator name.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(pctr)

        ' myform was passed ByVal, so this clears only the local reference. The caller's form
        ' stays alive, and pmsCloseProcess has already run with pctr, which is 0 when progress was
        ' never opened.
        myform = Nothing
        serverdbsmconn.Close()
        rs12 = Nothing

        GC.Collect()

    End Sub

End Class
