' Lists invoices with no LR number (LR number null, or blank after trimming) dated within a
' period, fills them into the caller's form grid with grand totals, and writes a user log entry.
' SK_SaleWithoutLrnoReport_Main supplies the month-first date strings and a type code: 1 reads
' Sale, 2 reads Transferout, and 3 reads both. Rows stream from one static recordset into
' MSHFlexGrid1 while a progress display, started on the first record, can cancel the run.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class EvneVex
    Public Sub SK_SaleWithoutLrnoReport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, _
                                        ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Integer, ByVal LoginOperator As String)
        Dim bExcl As Object
        Dim bOptPrt1 As Object
        ' Every failing statement is skipped, so a bad query leaves the grid with only its header
        ' and setup rows rather than raising an error.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog

        Dim vconn As ADODB.Connection
        vconn = New ADODB.Connection
        ' This connection stays open until the end of the routine, or until the progress display
        ' cancels the run.
        vconn.Open(constring)
        Dim bType, bSelect2 As String

        Dim bSr As Integer
        Dim bCnt As Long

        Dim bSql1, bSql2, bSql3, bSql4, bBrDt, bPrDt, bSql5 As String

        Dim bRow, bRow1 As Integer
        Dim bCno, bDes, bPty As String

        Dim bkname As String

        Dim PercentCount As Integer
        Dim brr As Integer

        Dim bLedger1 As String, bLedger2 As String, bLedger3 As Double, bLedger4 As String

        Dim brecset As ADODB.Recordset
        brecset = New ADODB.Recordset


        If bExcl = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        ' Keeps the caption's current font face and size and only makes it bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)

        myform.Text = "|| Not Having LR No Other Report ||"
        myform.Label3.Text = "Bill Wise Report For Not Having LR No From :" & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

        ' Rows = 2 gives a header row plus one empty row, and data rows are appended after it, so
        ' row 1 stays blank.
        With myform.MSHFlexGrid1
            .Rows = 2
            .set_Cols(12)
            .set_TextMatrix(0, 0, "INV NO")
            .set_ColWidth(0, 2000)
            ' Alignment code 1 is left-centre and 7 is right-centre; the challan number, case
            ' count and gross columns use 7.
            .set_ColAlignmentFixed(0, 1)
            .set_ColAlignment(0, 1)

            .set_TextMatrix(0, 1, "INV DATE")
            .set_ColWidth(1, 1100)
            .set_ColAlignmentFixed(1, 1)
            .set_ColAlignment(1, 1)

            .set_TextMatrix(0, 2, "PARTY NAME")
            .set_ColWidth(2, 3000)
            .set_ColAlignmentFixed(2, 1)
            .set_ColAlignment(2, 1)

            .set_TextMatrix(0, 3, "CITY")
            .set_ColWidth(3, 1500)
            .set_ColAlignmentFixed(3, 1)
            .set_ColAlignment(3, 1)

            .set_TextMatrix(0, 4, "HQtr")
            .set_ColWidth(4, 1500)
            .set_ColAlignmentFixed(4, 1)
            .set_ColAlignment(4, 1)

            .set_TextMatrix(0, 5, "CHALLAN NO ")
            .set_ColWidth(5, 1500)
            .set_ColAlignmentFixed(5, 7)
            .set_ColAlignment(5, 7)

            .set_TextMatrix(0, 6, "CH DATE")
            .set_ColWidth(6, 1100)
            .set_ColAlignmentFixed(6, 1)
            .set_ColAlignment(6, 1)

            .set_TextMatrix(0, 7, "N CASES")
            .set_ColWidth(7, 1100)
            .set_ColAlignmentFixed(7, 7)
            .set_ColAlignment(7, 7)

            .set_TextMatrix(0, 8, "ROAD PERMIT")
            .set_ColWidth(8, 2000)
            .set_ColAlignmentFixed(8, 1)
            .set_ColAlignment(8, 1)

            .set_TextMatrix(0, 9, "TRANSPORT")
            .set_ColWidth(9, 2000)
            .set_ColAlignmentFixed(9, 1)
            .set_ColAlignment(9, 1)

            .set_TextMatrix(0, 10, "PVT MARK")
            .set_ColWidth(10, 2000)
            .set_ColAlignmentFixed(10, 1)
            .set_ColAlignment(10, 1)

            .set_TextMatrix(0, 11, "GROSS")
            .set_ColWidth(11, 1500)
            .set_ColAlignmentFixed(11, 7)
            .set_ColAlignment(11, 7)
        End With

        ' The queries wrap each date in # as a date literal, so any # already in the text is
        ' removed first.
        p_Dt1 = VB.Replace(p_Dt1, "#", "")
        p_Dt2 = VB.Replace(p_Dt2, "#", "")

        If P_RTYPE = 1 Then
            ' A null LR number fails the len comparison in the second query, so it needs this IS
            ' NULL query of its own.
            bSql2 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , " & _
                     "Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As " & _
                     "Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross " & _
                     " From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode " & _
                     "Where Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Sale.Lrno is Null "

            ' Catches LR numbers that are present but empty or only spaces.
            bSql3 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , " & _
                     "Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As " & _
                     "Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross " & _
                     " From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode " & _
                     "Where Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And len(ltrim(rtrim(Sale.Lrno))) = '0'"

            ' Union merges both result sets and drops exact duplicate rows before sorting by date,
            ' then invoice number.
            bSql1 = bSql2 & " Union " & bSql3 & " Order By Invdate,invno"
        ElseIf P_RTYPE = 2 Then

            bSql2 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , " & _
             "Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As " & _
             "Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross " & _
             " From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode " & _
             "Where Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.Lrno is Null"

            bSql3 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , " & _
                     "Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As " & _
                     "Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross " & _
                     " From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode " & _
                     "Where Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And len(ltrim(rtrim(Transferout.Lrno))) = '0'"

            bSql1 = bSql2 & " Union " & bSql3 & " Order By Invdate,invno"
        ElseIf P_RTYPE = 3 Then
            bSql2 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , " & _
                     "Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As " & _
                     "Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross " & _
                     " From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode " & _
                     "Where Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Sale.Lrno is Null "

            bSql3 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , " & _
                   "Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As " & _
                   "Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross " & _
                   " From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode " & _
                   "Where Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And len(ltrim(rtrim(Sale.Lrno))) = '0'"

            bSql4 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , " & _
                     "Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As " & _
                     "Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross " & _
                     " From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode " & _
                     "Where Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.Lrno is Null"


            bSql5 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , " & _
                 "Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As " & _
                 "Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross " & _
                 " From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode " & _
                 "Where Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And len(ltrim(rtrim(Transferout.Lrno))) = '0'"

            ' With all four sets combined, the rows are ordered by date only, so Sale and
            ' Transferout rows for the same day can come in any order.
            bSql1 = bSql2 & " Union " & bSql3 & " Union " & bSql4 & " Union " & bSql5 & " Order By Invdate"
        End If

        brecset = Nothing
        brecset = New ADODB.Recordset
        ' A static cursor makes RecordCount return the real row count. For a type code outside 1
        ' to 3 no query is built, brr stays 0, and no data rows are added.
        brecset.Open(bSql1, vconn, ADODB.CursorTypeEnum.adOpenStatic)
        brr = brecset.RecordCount
        If brr > 0 Then
            While brecset.EOF = False
                ' AbsolutePosition is 1-based, so the first record gives 1.
                bSr = brecset.AbsolutePosition

                bCnt = bSr

                bBrDt = "Bill Wise Report For Not Having LR No From :" & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

                If (VB.Val(bCnt) = 1) Then
                    ' The first record starts the progress display, and its handle is kept for the
                    ' status checks and the final close.
                    PercentCount = pmsSetProcess("Please Wait !!! Preparing Report.....", bBrDt)
                Else
                    ' A True status ends the report at once, so the user log and progress close at
                    ' the end do not run.
                    If pmsProcessStatus(PercentCount, "") = True Then
                        brecset.Close()
                        vconn.Close()
                        Exit Sub
                    End If
                End If

                bPrDt = "Gathering Information....."
                ' The current row count is the index of the new last row, e.g. Rows = 2 writes row
                ' 2 and grows the grid to 3.
                bRow1 = myform.MSHFlexGrid1.Rows

                myform.MSHFlexGrid1.Rows = bRow1 + 1

                bCno = brecset("Invno").Value
                bDes = brecset("Type").Value
                ' The first column joins type and number, e.g. type A and invoice 12 give "A-12".
                bSelect2 = bDes & "-" & bCno

                myform.MSHFlexGrid1.set_TextMatrix(bRow1, 0, bSelect2)

                myform.MSHFlexGrid1.set_TextMatrix(bRow1, 1, VB.Format(brecset("Invdate").Value, "dd/MM/yy"))

                ' A null field leaves its cell blank instead of writing anything.
                If IsDBNull(brecset("Party").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 2, brecset("Party").Value)
                End If

                If IsDBNull(brecset("City").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 3, brecset("City").Value)
                End If

                If IsDBNull(brecset("HQR").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 4, brecset("HQR").Value)
                End If


                If IsDBNull(brecset("Challanno").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 5, brecset("Challanno").Value)
                End If

                If IsDBNull(brecset("Challandate").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 6, VB.Format(brecset("Challandate").Value, "dd/MM/yy"))
                End If

                If IsDBNull(brecset("nofcases").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 7, brecset("nofcases").Value)
                End If

                ' The case count is read back from the cell, so a blank cell adds 0, e.g. 5 then 3
                ' leaves "8".
                bLedger1 = VB.Val(bLedger1) + VB.Val(myform.MSHFlexGrid1.get_TextMatrix(bRow1, 7))

                If IsDBNull(brecset("rdpermit").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 8, brecset("rdpermit").Value)
                End If

                If IsDBNull(brecset("transport").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 9, brecset("transport").Value)
                End If

                If IsDBNull(brecset("Privatemark").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 10, brecset("Privatemark").Value)
                End If

                If IsDBNull(brecset("gross").Value) = False Then
                    ' Gross is shown with two decimals, e.g. 1234.5 becomes "1234.50".
                    myform.MSHFlexGrid1.set_TextMatrix(bRow1, 11, VB.Format(brecset("gross").Value, "########0.00"))
                End If

                ' The running gross is summed from the formatted cell text, so it matches the
                ' figures on screen.
                bLedger3 = VB.Val(bLedger3) + VB.Val(myform.MSHFlexGrid1.get_TextMatrix(bRow1, 11))

                ' bRow counts the records written, starting from 0.
                bRow = bRow + 1
                brecset.MoveNext()
            End While

            ' The totals block is added only when at least two records were written; a single
            ' record gets no total row.
            If VB.Val(bRow) > 1 Then
                ' The first added row is a blank spacer, and the second holds the totals.
                bRow1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = bRow1 + 1

                bRow1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = bRow1 + 1

                myform.MSHFlexGrid1.set_TextMatrix(bRow1, 0, "GRAND TOTAL : ")
                ' Row and Col pick the cell that the colour and bold settings apply to, so they
                ' must be set before each cell is styled.
                myform.MSHFlexGrid1.Row = bRow1
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(bRow1, 7, VB.Val(bLedger1))
                myform.MSHFlexGrid1.Row = bRow1
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(bRow1, 11, VB.Format(VB.Val(bLedger3), "########0.00"))
                myform.MSHFlexGrid1.Row = bRow1
                myform.MSHFlexGrid1.Col = 11
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True

            End If

        End If

        ' State 1 means the recordset is open, so it is closed only in that case.
        If Not IsNothing(brecset) Then
            If brecset.State = 1 Then
                brecset.Close()
            End If
            brecset = Nothing
        End If


        Dim bRowFg As Integer
        bRowFg = myform.MSHFlexGrid1.Rows
        ' One more blank row is appended at the bottom, and FixedRows = 1 keeps the header row
        ' fixed while the data scrolls.
        myform.MSHFlexGrid1.Rows = bRowFg + 1
        If (myform.MSHFlexGrid1.Rows > 1) Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If
        ' The log records the form title and at most the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' If no records were read, PercentCount is still 0 here, because the progress display was
        ' never started.
        Call pmsCloseProcess(PercentCount)

        myform = Nothing

        ' Closes the connection opened at the top; the early cancel path closed it already.
        vconn.Close()
        brecset = Nothing
        GC.Collect()
    End Sub

End Class
