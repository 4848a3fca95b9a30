' Fills a two-column flex grid on the passed-in form with monthly debit totals per party of
' account type 30, taken from both voucher and journal detail rows within a date range. One query
' unions the two sources and regroups them by name, month and year, sorted so each name's months
' arrive together in calendar order. A single pass over that recordset writes a highlighted name
' row whenever the name changes, one row per month, and a bold subtotal before the next name and
' after the last. A gross row follows when more than one name appeared. A progress window opened
' on the first record is polled on later ones, and the run ends by writing a user log entry and
' closing that window.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Math
Imports System.Object

Partial Public Class EvneVex

    ''' <summary>
    ''' SMName is placed directly inside an SQL IN list, so it must already be a comma-separated
    ''' list of quoted names. p_Dt1 and p_Dt2 go between # delimiters, so they must be date text the
    ''' database engine accepts.
    ''' </summary>
    Public Sub as_Report2_SummaryEXP(ByVal myform As Object, ByVal constring As String, ByVal SMName As String, ByVal SMCode As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Runtime errors are passed over and execution continues at the next statement, so a
        ' failure is neither raised nor reported to the caller.
        On Error Resume Next
        Dim L_clsPmsErrorLog As New clsPmsErrorLog
        Dim CnnString As New ADODB.Connection
        CnnString.Open(constring)
        Dim rsTempDynamic As New ADODB.Recordset
        Dim strSNmae As String
        Dim BillTotal As Double
        Dim ISR As Integer
        Dim BNO As Integer
        Dim Billtotalg As Double
        Dim ProcKey As Integer
        Dim ProcCount As Integer
        Dim RecPos As Integer
        Dim strDTFrom As String = ""
        Dim strDTTo As String = ""
        Dim strSqlRep As String
        Dim slc As String

        With myform
            With .MSHFlexGrid1
                strDTFrom = p_Dt1
                strDTTo = p_Dt2

                myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
                myform.Label3.Text = "Executive Group Sales Summary-TE " & " From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                myform.Text = "|| EXECUTIVE GROUP SALES SUMMARY-TE (Special Report) ||"
                myform.Show()

                ' Clearing columns and rows and then setting two rows leaves header row 0 plus an
                ' empty row 1; data rows are appended after it, so row 1 stays blank.
                .set_Cols(0)
                .Rows = 0
                .Rows = 2
                .set_Cols(2)

                Dim iCol As Integer = 0
                .set_TextMatrix(0, iCol, "SALESMAN")
                .set_ColWidth(iCol, 3000)
                .set_ColAlignment(iCol, 1)
                .set_ColAlignmentFixed(iCol, 1)

                iCol = iCol + 1
                .set_TextMatrix(0, iCol, "TE")
                .set_ColWidth(iCol, 1500)
                .set_ColAlignment(iCol, 7)
                .set_ColAlignmentFixed(iCol, 7)

                ' Keeps the header row fixed while the month rows scroll.
                .FixedRows = 1

                ' Grouping also by the raw mdate yields one row per distinct date, and iif turns a
                ' null sum into 0; the outer query re-sums these rows into months.
                strSqlRep = "SELECT party.pname as sName,format(voucherdetail.mdate,'MMM yy') as MonthNm, voucherdetail.mdate,val(format(voucherdetail.mdate,'MM')) as MonthNo,val(format(voucherdetail.mdate,'yyyy')) as MonthYear, iif(Sum(voucherdetail.dramount) is null,0,Sum(voucherdetail.dramount)) AS ExpAmt,0 as TarAmt,0 as RemBill,0 as RemAmt FROM ((voucher INNER JOIN voucherdetail ON voucher.mno = voucherdetail.mno) Left join party on voucherdetail.pcode=party.pcode) WHERE party.pname in (" & SMName & ") AND voucherdetail.acctype='DR' and voucherdetail.mdate between #" & strDTFrom & "# and #" & strDTTo & "# and party.accounttype=30  group by party.pname, format(voucherdetail.mdate,'MMM yy'),val(format(voucherdetail.mdate,'MM')) ,val(format(voucherdetail.mdate,'yyyy')),voucherdetail.mdate "

                Dim SCM As String
                Dim SCM2 As String
                ' Same column layout as the voucher query, so the two can be joined column by
                ' column under the union below.
                SCM = "SELECT party.pname as sName,format(journaldetail.mdate,'MMM yy') as MonthNm,journaldetail.mdate,format(journaldetail.mdate,'MM') as MonthNo,format(journaldetail.mdate,'yyyy') as MonthYear, iif(Sum(journaldetail.dramount) is null,0,Sum(journaldetail.dramount)) AS ExpAmt,0 as TarAmt,0 as RemBill,0 as RemAmt FROM ((journal INNER JOIN journaldetail ON journal.mno = journaldetail.mno) left join party on journaldetail.pcode=party.pcode) WHERE party.pname in (" & SMName & ") AND journaldetail.acctype='DR' and journal.mdate between #" & strDTFrom & "# and #" & strDTTo & "# and party.accounttype=30  group by party.pname,format(journaldetail.mdate,'MMM yy'),format(journaldetail.mdate,'MM') ,format(journaldetail.mdate,'yyyy'),journaldetail.mdate,journal.mdate"
                ' UNION ALL keeps rows that are identical in both sources, so their amounts still
                ' add. For example, a voucher row of 100 on 3 Jan and a journal row of 50 on 20
                ' Jan both fall under the same month and give ExpAmount 150. Sorting by year and
                ' then month number gives calendar order rather than alphabetical month names.
                SCM2 = "select sname,monthnm,sum(ExpAmt) as ExpAmount,monthno,monthyear from (" & strSqlRep & " union all " & SCM & ") group by sname,monthnm,monthno,monthyear order by SNAME asc,monthyear asc,monthno asc"

                rsTempDynamic = Nothing
                rsTempDynamic = New ADODB.Recordset
                ' A static cursor is opened so AbsolutePosition reports the current record number
                ' used below.
                rsTempDynamic.Open(SCM2, CnnString, CursorTypeEnum.adOpenStatic)

                strSNmae = ""

                Do While rsTempDynamic.EOF = False
                    RecPos = rsTempDynamic.AbsolutePosition
                    ProcCount = RecPos
                    slc = "Executive Group Sales Summary-TE From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                    ' The first record, at position 1, creates the progress window; every later
                    ' record polls it.
                    If VB.Val(ProcCount) = 1 Then
                        ProcKey = pmsSetProcess("Please Wait !!! Preparing Report.....", slc)
                    Else
                        ' A True result closes the recordset and connection and leaves at once,
                        ' keeping the rows written so far but skipping the user log and
                        ' pmsCloseProcess.
                        If pmsProcessStatus(ProcKey, "") = True Then
                            rsTempDynamic.Close()
                            CnnString.Close()
                            Exit Sub
                        End If
                    End If

                    ' An empty strSNmae marks the first record; otherwise the sort guarantees a
                    ' changed name starts a new group.
                    If strSNmae = "" Or rsTempDynamic.Fields("sname").Value <> strSNmae Then
                        ' A subtotal is written only for names with two or more months, because a
                        ' single month row already shows the total; three months give "MONTH TOTAL
                        ' : 3".
                        If ISR > 1 Then
                            'TOTAL ROW TLT
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "MONTH TOTAL : " & ISR)
                            .set_TextMatrix(.Rows - 1, 1, VB.Format(BillTotal, "########0.00"))
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontBold = True

                            .Col = 1
                            .CellFontBold = True

                        End If

                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, rsTempDynamic.Fields("sname").Value)
                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontBold = True
                        .CellBackColor = Color.Yellow
                        strSNmae = rsTempDynamic.Fields("sname").Value

                        ' BNO counts names for the gross row, while ISR and BillTotal restart for
                        ' the new name.
                        BNO = BNO + 1
                        ISR = 0
                        BillTotal = 0


                    End If
                    'monthlywise

                    ISR = ISR + 1

                    ' BillTotal accumulates per name and Billtotalg across all names.
                    BillTotal = BillTotal + rsTempDynamic.Fields("expamount").Value
                    Billtotalg = Billtotalg + rsTempDynamic.Fields("expamount").Value
                    .Rows = .Rows + 1
                    .set_TextMatrix(.Rows - 1, 0, rsTempDynamic.Fields("monthnm").Value)


                    .set_TextMatrix(.Rows - 1, 1, VB.Format(rsTempDynamic.Fields("expamount").Value, "########0.00"))
                    rsTempDynamic.MoveNext()
                Loop


                ' The loop writes a subtotal only when the name changes, so the last name's
                ' subtotal is written here.
                If ISR > 1 Then
                    'TOTAL ROW TLT
                    .Rows = .Rows + 1
                    .set_TextMatrix(.Rows - 1, 0, "MONTH TOTAL : " & ISR)
                    .set_TextMatrix(.Rows - 1, 1, VB.Format(BillTotal, "########0.00"))
                    .Row = .Rows - 1
                    .Col = 0
                    .CellFontBold = True

                    .Col = 1
                    .CellFontBold = True
                End If
                If BNO > 1 Then

                    ' Adding three rows and writing to the middle one leaves a blank row above and
                    ' below the gross row.
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 0, "GROSS : " & BNO)
                    .set_TextMatrix(.Rows - 2, 1, VB.Format(Billtotalg, "########0.00"))
                    .Row = .Rows - 2
                    .Col = 0
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow

                    .Col = 1
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                End If

                ' Moves the current cell back to the top of the data area.
                .Col = 1
                .Row = 1

            End With
            ' State 1 means the recordset is still open; it is closed only then.
            If Not IsNothing(rsTempDynamic) Then
                If rsTempDynamic.State = 1 Then rsTempDynamic.Close()
                rsTempDynamic = Nothing
            End If
            ' Logs the window title and at most the first 200 characters of the heading.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(ProcKey)
        End With
        CnnString.Close()
        rsTempDynamic = Nothing
        GC.Collect()



    End Sub

  
End Class
