' Fills a flex grid on the given form with loyalty-party rows whose sdate lies in a date range,
' then appends a totals row. The sub opens its own ADO connection from constring and lays out a
' 17-column header. It then reads the matching rows through a static recordset and copies each
' field into the grid, summing card fees and total points along the way. Progress starts with
' pmsSetProcess on the first record and is checked with pmsProcessStatus on each later one. After
' the loop, pmscloseProcess and WriteUserlog run whether or not rows were found.
Partial Public Class EvneVex

    Public Sub LoyaltyCardType(ByVal myform As Object, ByVal constring As String, ByVal p_dt1 As String, ByVal p_dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal Loginoperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal letterformat As Integer = 0)

        ' With this in force, a failing statement such as a bad cell conversion skips only that
        ' statement; later steps, including closing the connection, still run.
        On Error Resume Next
        Dim pmserrlog As New clsPmsErrorLog

        Dim cnn3 As ADODB.Connection
        cnn3 = New ADODB.Connection
        cnn3.Open(constring)
        ' Preccqty and prec both count the rows copied: Preccqty feeds the total caption and prec
        ' decides whether a totals row is written. Preccords holds the value returned by
        ' pmsSetProcess and passed to the later progress calls.
        Dim Preccqty As Double, Precdqty As Integer, Precmqty As Integer
        Dim Precaqty As Integer, Preccamt As Double, Precdamt As Double
        Dim Preccmst As Double, cpara As String, rptname As String
        Dim i As Integer, k As Integer, Preccords As Integer, prectcpt As Double
        Dim xSNO As Integer, tamt As Double, prec As Integer
        Dim prep As ADODB.Recordset
        prep = New ADODB.Recordset
        Dim flg As Long, pi As Integer

        ' A letterformat of 0 shows the form; any other value hides it, but the grid is still
        ' filled and the log still written.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rebuilds the caption font with its current name and size so that only the style changes,
        ' to bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString(), myform.Label3.Font.Size, Drawing.FontStyle.Bold)
        myform.text = "|| LoyaltyProgram, Loyalty CardType Wise ||"
        ' The date range appears in the captions and the log, and the query below filters on
        ' it.
        myform.label3.text = "Loyalty CardType Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        With myform
            ' One fixed header row plus one empty row to start; the row count grows as records are
            ' read, and index 16 is the last of the 17 columns set below.
            .mshflexgrid1.fixedrows = 1
            .mshflexgrid1.rows = 2
            .mshflexgrid1.set_Cols(17)


            .mshFlexgrid1.set_TextMatrix(0, 0, "SNO")
            .mshFlexgrid1.set_ColWidth(0, 800)
            .mshflexgrid1.set_ColAlignment(0, 1)
            .mshflexgrid1.set_ColAlignmentFixed(0, 1)


            .mshFlexgrid1.set_TextMatrix(0, 1, "Issue Date")
            .mshFlexgrid1.set_ColWidth(1, 1500)
            .mshflexgrid1.set_ColAlignment(1, 1)
            .mshflexgrid1.set_ColAlignmentFixed(1, 1)

            .mshFlexgrid1.set_TextMatrix(0, 2, "PARTY NAME")
            .mshFlexgrid1.set_ColWidth(2, 3000)
            .mshflexgrid1.set_ColAlignment(2, 1)
            .mshflexgrid1.set_ColAlignmentFixed(2, 1)

            .mshFlexgrid1.set_TextMatrix(0, 3, "DOB")
            .mshFlexgrid1.set_ColWidth(3, 1200)
            .mshflexgrid1.set_ColAlignment(3, 1)
            .mshflexgrid1.set_ColAlignmentFixed(3, 1)


            .mshFlexgrid1.set_TextMatrix(0, 4, "F-M-H NAME")
            .mshFlexgrid1.set_ColWidth(4, 1500)
            .mshflexgrid1.set_ColAlignment(4, 1)
            .mshflexgrid1.set_ColAlignmentFixed(4, 1)

            .mshFlexgrid1.set_TextMatrix(0, 5, "SEX")
            .mshFlexgrid1.set_ColWidth(5, 1000)
            .mshflexgrid1.set_ColAlignment(5, 1)
            .mshflexgrid1.set_ColAlignmentFixed(5, 1)

            .mshFlexgrid1.set_TextMatrix(0, 6, "DESIGNATION")
            .mshFlexgrid1.set_ColWidth(6, 2000)
            .mshflexgrid1.set_ColAlignment(6, 1)
            .mshflexgrid1.set_ColAlignmentFixed(6, 1)

            .mshFlexgrid1.set_TextMatrix(0, 7, "MOBILE NO")
            .mshFlexgrid1.set_ColWidth(7, 1500)
            .mshflexgrid1.set_ColAlignment(7, 7)
            .mshflexgrid1.set_ColAlignmentFixed(7, 7)

            .mshFlexgrid1.set_TextMatrix(0, 8, "CARD TYPE")
            .mshFlexgrid1.set_ColWidth(8, 1200)
            .mshflexgrid1.set_ColAlignment(8, 7)
            .mshflexgrid1.set_ColAlignmentFixed(8, 7)

            .mshFlexgrid1.set_TextMatrix(0, 9, "VALID DATE")
            .mshFlexgrid1.set_ColWidth(9, 1300)
            .mshflexgrid1.set_ColAlignment(9, 1)
            .mshflexgrid1.set_ColAlignmentFixed(9, 1)

            .mshFlexgrid1.set_TextMatrix(0, 10, "CARD NO")
            .mshFlexgrid1.set_ColWidth(10, 1500)
            .mshflexgrid1.set_ColAlignment(10, 7)
            .mshflexgrid1.set_ColAlignmentFixed(10, 7)

            .mshFlexgrid1.set_TextMatrix(0, 11, "CARD FEE")
            .mshFlexgrid1.set_ColWidth(11, 1200)
            .mshflexgrid1.set_ColAlignment(11, 7)
            .mshflexgrid1.set_ColAlignmentFixed(11, 7)


            .mshFlexgrid1.set_TextMatrix(0, 12, "EMAIL ID")
            .mshFlexgrid1.set_ColWidth(12, 2000)
            .mshflexgrid1.set_ColAlignment(12, 1)
            .mshflexgrid1.set_ColAlignmentFixed(12, 1)


            .mshFlexgrid1.set_TextMatrix(0, 13, "CHOICE")
            .mshFlexgrid1.set_ColWidth(13, 1200)
            .mshflexgrid1.set_ColAlignment(13, 7)
            .mshflexgrid1.set_ColAlignmentFixed(13, 7)

            .mshFlexgrid1.set_TextMatrix(0, 14, "TOTAL POINTS")
            .mshFlexgrid1.set_ColWidth(14, 1800)
            .mshflexgrid1.set_ColAlignment(14, 7)
            .mshflexgrid1.set_ColAlignmentFixed(14, 7)

            .mshFlexgrid1.set_TextMatrix(0, 15, "CURRENT ADDRESS")
            .mshFlexgrid1.set_ColWidth(15, 2000)
            .mshflexgrid1.set_ColAlignment(15, 1)
            .mshflexgrid1.set_ColAlignmentFixed(15, 1)

            .mshFlexgrid1.set_TextMatrix(0, 16, "LOCAL ADDRESS")
            .mshFlexgrid1.set_ColWidth(16, 2000)
            .mshflexgrid1.set_ColAlignment(16, 1)
            .mshflexgrid1.set_ColAlignmentFixed(16, 1)

            prep = Nothing
            prep = New ADODB.Recordset
            ' Rpt_CmdT receives the connection, the query with its two ? placeholders, and cdt1
            ' and cdt2 in that order; Between includes both ends of the range. A static cursor
            ' lets RecordCount on the next line give the real row count.
            prep.Open(Rpt_CmdT(cnn3, "Select sno,sdate,cname,dob,fmhname,caste,designation,mobileno,cardtype,cvaliddate,cardno,cardfee,email,choice,totalpoint,curradds,locadds From loyaltyparty Where sdate Between ? And ?", cdt1, cdt2), , ADODB.CursorTypeEnum.adOpenStatic)
            xSNO = prep.RecordCount
            ' With no rows the grid keeps only its header and one empty row, and no totals row is
            ' added.
            If xSNO > 0 Then
                ' k is still 0 here, so the first data row is index 1, just below the header.
                ' Trace for two records: rows 1 and 2 take data, k ends at 3, and the totals go
                ' one row lower at 4, leaving row 3 blank as a separator.
                .mshflexgrid1.rows = .mshflexgrid1.rows + 1

                k = k + 1
                prep.MoveFirst()
                Dim vSno As String
                Do While prep.EOF = False
                    ' AbsolutePosition is 1 only on the first record, which starts the progress
                    ' display; each later record checks for a cancel instead.
                    pi = prep.AbsolutePosition
                    flg = pi
                    cpara = "LoyaltyProgram, Loyalty Card Type From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(flg) = 1 Then
                        Preccords = pmsSetProcess("Please Wait !!! Preparing Report.....", cpara)
                    Else
                        ' A cancel stops reading rows; the rows read so far are totalled and
                        ' the process, user log and connection are closed out as usual.
                        If pmsProcessStatus(Preccords, "") Then
                            Exit Do
                        End If
                    End If
                    vSno = "Gathering Information....."
                    .mshFlexgrid1.set_TextMatrix(k, 0, prep.Fields("sno").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 1, Format(prep.Fields("sdate").Value, "dd/MM/yy"))
                    .mshFlexgrid1.set_TextMatrix(k, 2, prep.Fields("cname").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 3, Format(prep.Fields("dob").Value, "dd/MM/yy"))
                    .mshFlexgrid1.set_TextMatrix(k, 4, prep.Fields("fmhname").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 5, prep.Fields("caste").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 6, prep.Fields("designation").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 7, prep.Fields("mobileno").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 8, prep.Fields("cardtype").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 9, Format(prep.Fields("cvaliddate").Value, "dd/MM/yy"))
                    .mshFlexgrid1.set_TextMatrix(k, 10, prep.Fields("cardno").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 11, prep.Fields("cardfee").Value)
                    ' The fee total is a Double, so fractional fees are kept;
                    ' a blank or non-numeric cell leaves the total unchanged.
                    tamt = tamt + .mshFlexgrid1.get_TextMatrix(k, 11)
                    .mshFlexgrid1.set_TextMatrix(k, 12, prep.Fields("email").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 13, prep.Fields("choice").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 14, prep.Fields("totalpoint").Value)
                    ' Points are summed the same way as fees, from the cell text just written
                    ' rather than from the field value.
                    prectcpt = prectcpt + .mshFlexgrid1.get_TextMatrix(k, 14)
                    .mshFlexgrid1.set_TextMatrix(k, 15, prep.Fields("curradds").Value)
                    .mshFlexgrid1.set_TextMatrix(k, 16, prep.Fields("locadds").Value)

                    Preccqty = Preccqty + 1
                    prep.MoveNext()

                    prec = prec + 1
                    ' One new row per record keeps a row ready at index k for the next record.
                    .mshflexgrid1.rows = .mshflexgrid1.rows + 1
                    k = k + 1
                Loop
                If prec > 0 Then
                    .mshflexgrid1.rows = .mshflexgrid1.rows + 1
                    k = k + 1
                    ' CellBackColor applies to the grid's current cell, so Row and Col are set
                    ' before each colour change. The totals row holds the record count under the
                    ' party name, the fee sum under the fee column and the points sum under the
                    ' points column.
                    .mshflexgrid1.row = k
                    .mshflexgrid1.col = 2
                    .mshflexgrid1.CellBackColor = Color.Yellow
                    .mshFlexgrid1.set_TextMatrix(k, 2, "Total : " & Preccqty)
                    .mshflexgrid1.row = k
                    .mshflexgrid1.col = 11
                    .mshflexgrid1.CellBackColor = Color.Yellow
                    .mshFlexgrid1.set_TextMatrix(k, 11, tamt)
                    .mshflexgrid1.row = k
                    .mshflexgrid1.col = 14
                    .mshflexgrid1.CellBackColor = Color.Yellow
                    .mshFlexgrid1.set_TextMatrix(k, 14, prectcpt)
                End If
            End If


            ' Runs even when no rows were found or the loop was cancelled; Preccords is still 0 if
            ' pmsSetProcess never ran.
            Call pmscloseProcess(Preccords)
            ' Logs the window caption and at most the first 200 characters of the range caption,
            ' together with the operator who ran the report.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, Loginoperator)

            If Not IsNothing(prep) Then
                ' 1 is the ADO open state, so only an open recordset is closed before the variable
                ' is cleared.
                If prep.State = 1 Then
                    prep.Close()
                End If
                prep = Nothing
            End If

        End With

        ' The connection opened at the start is closed here on every path, since nothing in the
        ' sub returns early.
        cnn3.Close()
        prep = Nothing
        GC.Collect()

    End Sub

End Class
