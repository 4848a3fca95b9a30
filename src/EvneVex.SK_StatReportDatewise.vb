' Produces a record-count report for a date range over many transaction tables and shows it in a
' grid on the form passed in. One UNION query returns one row per table with three values: the
' rows dated inside the range, the Last formatted date among them, and the count of all rows in
' that table. The placeholders are bound from two date strings, and the query runs on a static
' ADODB recordset that is bound to MSHFlexGrid1. After that the grid columns are reshaped and
' given headers, the run is written to the user log, the progress display is closed and the
' connection is closed. Because On Error Resume Next is in force, a failing step is skipped and
' the remaining steps still run.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
    Public Sub SK_StatReportDatewise(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String) 'SK08
        ' Every later failure is silently passed over, including a failed connection or query, so
        ' the grid can be left cleared with no rows and no message is shown.
        On Error Resume Next

        Dim g As New clsPmsErrorLog
        Dim qcn As New ADODB.Connection
        ' The connection stays open for the whole method and is closed only at the end of the
        ' method.
        qcn.Open(constring)
        Dim rs As ADODB.Recordset
        Dim RecCount As Integer
        Dim QryStr As String
        Dim nRows As Integer, progstr As String
        Dim pgs As Integer
        Dim t As Long
        Dim sql, q1, q2, q3, q4, q5, Qry1, Qry2, Qry3, Qry4, Qry5 As String
        Dim q11, q22, q33, q44, q55, Qry11, Qry22, Qry33, Qry44, Qry55 As String
        Dim Qry1a, Qry1b, Qryb1, Qryb3, Qryb5 As String
        Dim Qryc1, Qryc3, Qryc4, Qryc5 As String
        Dim qryd1, qryd3, qryd4, qryd5 As String
        Dim qrye1, qrye3, qrye5 As String
        Dim qryf1, qryf3, qryf5 As String
        Dim Qryf1a, Qryf1b, Qryo1a, Qryo1b, qryn1a, qryn1b, qrym1a, qrym1b As String
        Dim qryh1, qryh3, qryh5 As String
        Dim qryi1, qryi3, qryi4, qryi5 As String
        Dim qryj1, qryj3, qryj5 As String
        Dim qryk1, qryk3, qryk5 As String
        Dim qryl1, qryl3, qryl5 As String
        Dim qrym1, qrym3, qrym5 As String
        Dim qryn1, qryn3, qryn4, qryn5 As String
        Dim qryo1, qryo3, qryo5 As String
        Dim qryp1, qryp3, qryp5 As String
        Dim qryq1, qryq3, qryq5 As String
        Dim qryr1, qryr3, qryr5 As String
        Dim qrys1, qrys3, qrys5 As String
        Dim qryt1, qryt3, qryt5 As String
        Dim qryu1, qryu3, qryu5 As String
        Dim qryv1, qryv3, qryv5 As String
        Dim qryw1, qryw5, qryx1, qryx5 As String

        Dim rec1, rec3, rec4, rec5, rec11, rec33, rec44, rec55 As Long
        Dim rb1, rb3, rb5, rc1, rc2, rc3, rc4, rc5, rd1, rd3, rd4, rd5, re1, re3, re5 As Long
        Dim rf1, rf3, rf5, rg1, rg3, rg5, rh1, rh3, rh4, rh5, ri1, ri3, ri4, ri5 As Long
        Dim rj1, rj3, rj5, rk1, rk3, rk5, rl1, rl3, rl5, rm1, rm3, rm4, rm5 As Long
        Dim rn1, rn3, rn4, rn5, ro1, ro3, ro5, rp1, rp3, rp5, rs1, rs3, rs5 As Long
        Dim rt1, rt3, rt5, ru1, ru3, ru4, ru5 As Long
        Dim Msg As String
        Dim apos As Integer, apos1 As Integer
        Dim matrx As Integer
        Dim rn As Object
        Dim report As String
        Dim a, b, c, d, e As String
        rs = New ADODB.Recordset
        ' The caption uses the Date arguments cdt1 and cdt2, but the query is filtered by the
        ' string arguments p_Dt1 and p_Dt2. The caller must pass the same range in both forms or
        ' the label will not match the figures.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Record Statistics Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Record Statistics Accounts Special ||"
        With myform
            '######################## Sale
            Qry1a = "Select count(Sale.Invno) From Sale"
            ' Count and Last with no GROUP BY make each part return exactly one row, even when
            ' nothing matches. In that case BDNEntry is 0 and Lastentrydate is Null. The
            ' uncorrelated subquery supplies the unfiltered table total. For example, 500 Sale
            ' rows with 40 in range give BDNEntry 40 and Totalentry 500. Last takes the value from
            ' the last row the engine reads, not the latest date.
            Qry1 = "Select 'A' As Type1,'SALE' As Type ,count(Sale.Invno) As BDNEntry,Last(format(Sale.Invdate,'dd/MM/yy')) As Lastentrydate, (" & Qry1a & ") " & "As Totalentry From Sale Where Sale.Invdate Between ? And ?"
            '###################### transferout
            Qryb5 = "Select count(Transferout.Invno) From Transferout"
            Qryb1 = "Select 'B' As Type1,'TRANSFER OUT' As Type,count(Transferout.Invno) As BDNEntry,Last(format(Transferout.Invdate,'dd/MM/yy')) As Lastentrydate, (" & Qryb5 & ") As Totalentry From Transferout Where Transferout.Invdate Between ? And ?"
            '###################### Purchase
            Qryc5 = "Select count(Purchase.Sno) From Purchase"
            Qryc1 = "Select 'C' As Type1,'PURCHASE' As Type,count(Purchase.Sno) As BDNEntry,Last(format(Purchase.Sdate,'dd/MM/yy')) As Lastentrydate, (" & Qryc5 & ") " & "As Totalentry From PURCHASE Where Purchase.Sdate Between ? And ?"
            '##################### Transferin
            Qryd5 = "Select count(TransferIn.Sno) From TransferIn"
            qryd1 = "Select 'D' As Type1,'TRANSFER IN' As Type,count(TransferIn.Sno) As BDNEntry,Last(format(TransferIn.Sdate,'dd/MM/yy')) As Lastentrydate, (" & Qryd5 & ") " & "As Totalentry From TransferIn Where TransferIn.Sdate Between ? And ?"
            '###################### Credit
            qryh5 = "Select count(Credit.Creditno) From Credit"
            qryh1 = "Select 'J' As Type1,'CREDIT' As Type,count(Credit.Creditno) As BDNEntry,Last(format(Credit.Creditdate,'dd/MM/yy')) As Lastentrydate, (" & qryh5 & ") As Totalentry From Credit Where Credit.Creditdate Between ? And ?"
            '###################### Debit
            qryi5 = "Select count(Debit.Creditno) From Debit"
            qryi1 = "Select 'K' As Type1,'DEBIT' As Type,count(Debit.Creditno) As BDNEntry,Last(format(Debit.Creditdate,'dd/MM/yy')) As Lastentrydate, (" & qryi5 & ") " & "As Totalentry From Debit Where Debit.Creditdate Between ? And ?"
            '###################### Sample
            qrye5 = "Select count(Sample.Invno) From Sample"
            qrye1 = "Select 'E' As Type1,'SAMPLE' As Type,count(Sample.Invno) As BDNEntry,Last(format(Sample.Invdate,'dd/MM/yy')) As Lastentrydate, (" & qrye5 & ") " & "As Totalentry From Sample Where Sample.Invdate Between ? And ?"
            '###################### Money
            Qryf1a = "Select count([Money].Mno) From [Money]"
            Qryf1b = "Select Mno From moneydetail Where Mdate Between ? And ?"
            Qryf5 = "Select count(Mno) From [Money] Where Mdate Between ? And ?"
            ' In the Money, Voucher, Journal and Multi Voucher parts, BDNEntry is a scalar
            ' subquery that counts header rows by their own Mdate. The join only decides which
            ' detail row supplies Lastentrydate, and it is limited to Mno values that have a
            ' detail row dated in the range. Each of these parts therefore has two Between pairs,
            ' one in the count subquery and one in the IN list.
            Qryf1 = "Select 'F' As Type1,'MONEY' As Type,(" & Qryf5 & ") As BDNEntry,Last(format(Moneydetail.Mdate,'dd/MM/yy')) As Lastentrydate, (" & Qryf1a & ") As Totalentry  From [Money] INNER Join Moneydetail On [Money].Mno = Moneydetail.Mno Where Moneydetail.Mno In (" & Qryf1b & ")"
            '################### VOUCHER
            Qryo1a = "Select count(Voucher.Mno) From Voucher"
            Qryo1b = "Select Mno From Voucherdetail Where Mdate Between ? And ?"
            Qryo5 = "Select count(Mno) From Voucher Where Mdate Between ? And ?"
            Qryo1 = "Select 'G' As Type1,'VOUCHER' As Type,(" & Qryo5 & ") As BDNEntry,Last(format(Voucherdetail.Mdate,'dd/MM/yy')) As Lastentrydate, (" & Qryo1a & ") As Totalentry From Voucher Inner Join Voucherdetail On Voucher.Mno = Voucherdetail.Mno Where Voucherdetail.Mno In (" & Qryo1b & ")"
            '################### JOURNAL
            qryn1a = "Select count(Journal.Mno) From Journal"
            qryn1b = "Select Mno From Journaldetail Where Mdate Between ? And ?"
            qryn5 = "Select count(Mno) From Journal Where Mdate Between ? And ?"
            qryn1 = "Select 'H' As Type1,'JOURNAL' As Type,(" & qryn5 & ") As BDNEntry,Last(format(Journaldetail.Mdate,'dd/MM/yy')) As Lastentrydate, (" & qryn1a & ") As Totalentry From Journal INNER Join Journaldetail On Journal.Mno = Journaldetail.Mno Where Journaldetail.Mno In (" & qryn1b & ")"
            '#################### MULTI VOUCHER
            qrym1a = "Select count(Mjournal.Mno) From Mjournal"
            qrym1b = "Select Mno From Mjournaldetail Where Mdate Between ? And ?"
            qrym5 = "Select count(Mno) From Mjournal Where Mdate Between ? And ?"
            qrym1 = "Select 'I' As Type1,'MULTI VOUCHER' As Type,(" & qrym5 & ") As BDNEntry,Last(format(Mjournaldetail.Mdate,'dd/MM/yy')) As Lastentrydate, (" & qrym1a & ") As Totalentry From Mjournal INNER Join Mjournaldetail On Mjournal.Mno = Mjournaldetail.Mno Where Mjournaldetail.Mno In (" & qrym1b & ")"

            ' The blocks from here on follow the single-table pattern used for Sale. The Type1
            ' letters are assigned independently of the order in which the parts are written.
            qryt5 = "Select count(Breakage.Invno) From Breakage"
            qryt1 = "Select 'T' As Type1,'STOCK BREAKAGE/EXPIRY' As Type ,count(Breakage.Invno) As BDNEntry,Last(format(Breakage.Invdate,'dd/MM/yy')) As Lastentrydate, (" & qryt5 & ") " & "As Totalentry From Breakage Where Breakage.Invdate Between ? And ?"
            qryu5 = "Select count(hold.Invno) From hold"
            qryu1 = "Select 'V' As Type1,'STOCK HOLD' As Type ,count(hold.Invno) As BDNEntry,Last(format(hold.Invdate,'dd/MM/yy')) As Lastentrydate, (" & qryu5 & ") " & "As Totalentry From hold Where hold.Invdate Between ? And ?"
            qryj5 = "Select count(Pack.Invno) From Pack"
            qryj1 = "Select 'L' As Type1,'PACKING SLIP' As Type ,count(Pack.Invno) As BDNEntry,Last(format(Pack.Invdate,'dd/MM/yy')) As Lastentrydate, (" & qryj5 & ") " & "As Totalentry From Pack Where Pack.Invdate Between ? And ?"
            qryk5 = "Select count(Quotation.Invno) From Quotation"
            qryk1 = "Select 'U' As Type1,'QUOTATION' As Type ,count(Quotation.Invno) As BDNEntry,Last(format(Quotation.Invdate,'dd/MM/yy')) As Lastentrydate, (" & qryk5 & ") " & "As Totalentry From Quotation Where Quotation.Invdate Between ? And ?"
            qryl5 = "Select count(Release.Invno) From Release"
            qryl1 = "Select 'W' As Type1,'STOCK RELEASE' As Type ,count(Release.Invno) As BDNEntry,Last(format(Release.Invdate,'dd/MM/yy')) As Lastentrydate, (" & qryl5 & ") " & "As Totalentry From Release Where Release.Invdate Between ? And ?"
            qryp5 = "Select count(Shortage.Invno) From Shortage"
            qryp1 = "Select 'R' As Type1,'STOCK SHORTAGE' As Type ,count(Shortage.Invno) As BDNEntry,Last(format(Shortage.Invdate,'dd/MM/yy')) As Lastentrydate, (" & qryp5 & ") " & "As Totalentry From Shortage Where Shortage.Invdate Between ? And ?"
            qrys5 = "Select count(Surplus.Invno) From Surplus"
            qrys1 = "Select 'S' As Type1,'STOCK SURPLUS' As Type ,count(Surplus.Invno) As BDNEntry,Last(format(Surplus.Invdate,'dd/MM/yy')) As Lastentrydate, (" & qrys5 & ") " & "As Totalentry From Surplus Where Surplus.Invdate Between ? And ?"
            qryv5 = "Select count(Replaceout.Invno) From Replaceout"
            qryv1 = "Select 'Q' As Type1,'REPLACE OUT' As Type ,count(Replaceout.Invno) As BDNEntry,Last(format(Replaceout.Invdate,'dd/MM/yy')) As Lastentrydate, (" & qryv5 & ") " & "As Totalentry From Replaceout Where Replaceout.Invdate Between ? And ?"
            qryw5 = "Select count(Replacein.Creditno) From Replacein"
            qryw1 = "Select 'P' As Type1,'REPLACE IN' As Type,count(Replacein.Creditno) As BDNEntry,Last(format(Replacein.Creditdate,'dd/MM/yy')) As Lastentrydate, (" & qryw5 & ") " & "As Totalentry From Replacein Where Replacein.Creditdate Between ? And ?"
            qryx5 = "Select count(Challan.Sno) From Challan"
            qryx1 = "Select 'N' As Type1,'PURCHASE CHALLAN' As Type,count(Challan.Sno) As BDNEntry,Last(format(Challan.Sdate,'dd/MM/yy')) As Lastentrydate, (" & qryx5 & ") " & "As Totalentry From Challan Where Challan.Sdate Between ? And ?"
            qryr5 = "Select count(Companyorder.Sno) From Companyorder"
            qryr1 = "Select 'O' As Type1,'ORDER FORM' As Type,count(Companyorder.Sno) As BDNEntry,Last(format(Companyorder.date,'dd/MM/yy')) As Lastentrydate, (" & qryr5 & ") " & "As Totalentry From Companyorder Where Companyorder.date Between ? And ?"
            qryq5 = "Select count(Orderin.Sno) From Orderin"
            qryq1 = "Select 'M' As Type1,'ORDER IN' As Type,count(Orderin.Sno) As BDNEntry,Last(format(Orderin.date,'dd/MM/yy')) As Lastentrydate, (" & qryq5 & ") " & "As Totalentry From Orderin Where Orderin.date Between ? And ?"

            ' UNION joins the 23 one-row parts. Every part has a different Type1 letter, so no
            ' rows merge. Order By Type1 sorts the grid by letter, not by the order written, so
            ' SALE (A) comes first and STOCK RELEASE (W) comes last.
            sql = Qry1 & " UNION " & Qryb1 & " UNION " & Qryc1 & " UNION " & qryd1 & " UNION " & qryh1 & " UNION " & qryi1 & " UNION " & qrye1 & " UNION " & qryf1 & " UNION  " & Qryo1 & " UNION  " & qryn1 & " UNION " & qrym1 & " UNION " & qryt1 & " UNION " & qryu1 & " UNION " & qryj1 & " UNION " & qryk1 & " UNION " & qryl1 & " UNION " & qryp1 & " UNION " & qrys1 & " UNION " & qryv1 & " UNION " & qryw1 & " UNION " & qryx1 & " UNION " & qryr1 & " UNION " & qryq1 & " Order By Type1"

            ' Resets the grid before binding, so a run that fails later does not leave the
            ' previous figures on display.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.FixedRows = 1
            rs = Nothing
            rs = New ADODB.Recordset
            Dim cmd As New ADODB.Command
            cmd.ActiveConnection = qcn
            cmd.CommandType = CommandTypeEnum.adCmdText
            cmd.CommandText = sql
            Dim np As Integer
            ' The number of "?" marks is found by comparing the length of the SQL with and without
            ' them. Here that is 19 single-table parts at 2 each plus 4 joined parts at 4 each,
            ' which gives 54, so np runs from 0 to 53. Even positions get p_Dt1 and odd positions
            ' get p_Dt2. This works only because every placeholder is written as a "Between ? And
            ' ?" pair in left-to-right order. A lone "?" or a "?" inside a literal would shift
            ' every later binding.
            For np = 0 To sql.Length - sql.Replace("?", "").Length - 1
                cmd.Parameters.Append(cmd.CreateParameter("p" & np, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, IIf(np Mod 2 = 0, p_Dt1, p_Dt2)))
            Next
            ' A static cursor is used so that RecordCount and AbsolutePosition return real values
            ' instead of an unknown marker.
            rs.Open(cmd, , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            nRows = rs.RecordCount
            ' On a freshly opened recordset the cursor sits on record 1 when there is at least one
            ' row. That value chooses between starting a new progress display and polling an
            ' existing one.
            RecCount = rs.AbsolutePosition
            t = RecCount
            report = "Record Statics Accounts Special" & " " & "From : " + Format(cdt1, "dd/MM/yy") & " " & "To" & " " & Format(cdt2, "dd/MM/yy")

            If Val(t) = 1 Then
                pgs = pmsSetProcess("Please Wait !!! Preparing Report.....", report)
            Else
                ' On this branch pgs has not been assigned and is still 0. A True result ends the
                ' method at once, which skips the grid setup, the logging and the connection
                ' close.
                If pmsProcessStatus(pgs, "") Then Exit Sub
            End If
            progstr = "Gathering Information....."
            If (nRows > 0) Then
                ' The grid is bound only when rows exist. Otherwise it keeps the two empty rows
                ' set up above.
                .MSHFlexGrid1.Recordset = rs
            End If
            ' The recordset is closed and released straight after binding, so every later step
            ' works only on the grid's own cells.
            If Not IsNothing(rs) Then
                If rs.State = ObjectStateEnum.adStateOpen Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            ' The query returns five fields, with Type1 first. When the bound grid ends up with
            ' five columns, the first column is moved to the end and then cut off, which leaves
            ' the four columns that receive headers below.
            If .MSHFlexGrid1.get_Cols = 5 Then
                .MSHFlexGrid1.set_ColPosition(0, .MSHFlexGrid1.get_Cols - 1)
                .MSHFlexGrid1.set_Cols(4)
            End If
            ' Writes the header text into fixed row 0 and sets each column's width and its cell
            ' and header alignment. Column 3 is given a different alignment value from columns 0
            ' to 2.
            .MSHFlexGrid1.set_TextMatrix(0, 0, "ENTRY TYPE")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "NO OF ENTRIES")
            .MSHFlexGrid1.set_ColWidth(1, 1700)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "LAST ENTRY DATE")
            .MSHFlexGrid1.set_ColWidth(2, 1900)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "TOTAL ENTRIES")
            .MSHFlexGrid1.set_ColWidth(3, 1700)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            ' Adds one more row after the bound data has been loaded.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

            ' The log entry records the form caption and at most the first 200 characters of the
            ' date-range label, as extracted by Mid.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' The progress handle is closed even when it was never set on this run, in which case
            ' it is 0.
            pmsCloseProcess(pgs)
        End With

        ' The connection is closed here, after the With block. The early exit at the progress
        ' check bypasses this line.
        qcn.Close()
        rs = Nothing

        GC.Collect()
    End Sub
End Class
