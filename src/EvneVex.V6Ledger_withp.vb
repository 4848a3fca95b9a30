' Builds a day-by-day ledger for one party code into the form's MSHFlexGrid1, starting at grid row
' I. It reads the party and the first company row, then writes an opening balance from
' ReturnOpeningStockValueTotal_p. It then walks each day from cdt1 to cdt2, adding that day's mode
' 2 and mode 3 totals, followed by the party's moneydetail, journaldetail, voucherdetail,
' footerdetail and mjournaldetail lines dated that day. Openingstockvalue carries the running
' balance and tdrsum and tcrsum carry the debit and credit totals into a closing TOTAL row. The
' shared ADOStrcnn, cdt1 and cdt2 are set here before they are used.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
    Public Function V6Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object
        ' Any runtime error below, such as a failed Open or a field read on an empty recordset,
        ' continues at the next statement instead of stopping the report, so a missing row leaves
        ' its grid cell unchanged.
        On Error Resume Next
        Dim clsPmsErrorLog As New clsPmsErrorLog
        Dim Partyrec As New ADODB.Recordset
        Dim Mrec As New ADODB.Recordset
        Dim Vrec As New ADODB.Recordset
        Dim Jrec As New ADODB.Recordset
        Dim con As New ADODB.Connection
        ' ADOStrcnn is assigned before any helper call because ReturnOpeningStockValueTotal_p is
        ' given ADOStrcnn rather than Constring.
        ADOStrcnn = Constring
        con.Open(Constring)
        ' Callers may pass dates already wrapped in '#'. They are stripped here because every date
        ' filter below adds its own # delimiters around the value.
        p_Dt1 = Replace(Convert.ToString(p_Dt1), "#", "")
        p_Dt2 = Replace(Convert.ToString(p_Dt2), "#", "")

        Dim sStr As String
        Dim Mcaption As String
        Dim Vcaption As String
        Dim Jcaption As String

        Dim strAccountType As String

        'variables used in Datagrid part
        Dim pdt As Date
        Dim prevdrsum As Double, prevcrsum As Double, tcrsum As Double, tdrsum As Double, drcrsum As Double
        Dim j As Integer

        Dim tname As String
        Dim pname As String

        Dim xrec As New ADODB.Recordset
        Dim yrec As New ADODB.Recordset
        Dim prec1 As New ADODB.Recordset
        Dim Orec As New ADODB.Recordset
        Dim Drec As New ADODB.Recordset
        Dim Dtrec As New ADODB.Recordset
        Dim DDtrec As New ADODB.Recordset
        Dim Frec As New ADODB.Recordset
        Dim Jdrec As New ADODB.Recordset
        Dim Orec2 As New ADODB.Recordset
        Dim rec4 As New ADODB.Recordset
        Dim subcalrec As New ADODB.Recordset
        Dim prec As New ADODB.Recordset

        sStr = "SELECT * FROM Party"

        Partyrec = Nothing
        Partyrec = New ADODB.Recordset
        Partyrec.Open(sStr, con, CursorTypeEnum.adOpenStatic)
        'open on money table
        sStr = "SELECT * FROM [money]"

        Mrec = Nothing
        Mrec = New ADODB.Recordset
        Mrec.Open(sStr, con, CursorTypeEnum.adOpenStatic)
        'open on voucher table
        sStr = "SELECT * FROM voucher"

        Vrec = Nothing
        Vrec = New ADODB.Recordset
        Vrec.Open(sStr, con, CursorTypeEnum.adOpenStatic)
        'open on journal table
        sStr = "SELECT * FROM journal"

        Jrec = Nothing
        Jrec = New ADODB.Recordset
        Jrec.Open(sStr, con, CursorTypeEnum.adOpenStatic)

        sStr = "SELECT * FROM PARAMETER"

        If Not IsNothing(prec) Then
            If prec.State = ADODB.ObjectStateEnum.adStateOpen Then
                prec.Close()
            End If
            prec = Nothing
        End If
        prec = Nothing
        prec = New ADODB.Recordset
        prec.Open(sStr, con, CursorTypeEnum.adOpenStatic)

        ' The first matching party row supplies pname and accounttype. With no match the user is
        ' told, the connection is closed, and the function returns Nothing before the grid is
        ' touched.
        sStr = "Select * from Party Where party.pcode= " & PC & ""

        xrec.Open(sStr, con, CursorTypeEnum.adOpenStatic)

        If xrec.RecordCount > 0 Then
            pname = xrec.Fields("pname").Value
            strAccountType = xrec.Fields("accounttype").Value
        Else
            MsgBox("party Not Found")
            con.Close()
            Exit Function
        End If


        yrec = Nothing
        yrec = New ADODB.Recordset
        yrec.Open("select * from company", con, CursorTypeEnum.adOpenStatic)

        Dim Flddt As Date
        Flddt = yrec.Fields("yearfrom").Value

        ' cdt1 and cdt2 widen the company year by one day on each side, and they become the bounds
        ' of the day loop below. Only the first row of company is read.
        cdt1 = yrec.Fields("yearfrom").Value - 1
        cdt2 = yrec.Fields("yearto").Value + 1
        Dim Openingstockvalue As Double
        Openingstockvalue = ReturnOpeningStockValueTotal_p(yrec.Fields("yearfrom").Value, p_dt11, 1, Nothing, ADOStrcnn)


        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If


        Dim I1 As Integer
        I1 = 0

        ' Each detail query keeps only this party's lines dated inside p_Dt1..p_Dt2, sorted by
        ' date and then by numeric mno. The day loop rescans them by date, so lines outside
        ' cdt1..cdt2 never reach the grid.
        sStr = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        Drec = Nothing
        Drec = New ADODB.Recordset
        Drec.Open(sStr, con, CursorTypeEnum.adOpenStatic)
        If Drec.RecordCount > 0 Then
            Drec.MoveFirst()
            Do While Drec.EOF = False
                I1 = I1 + 1
                Drec.MoveNext()
            Loop
        End If

        Dim I2 As Integer
        I2 = 0

        ' The left join to voucher is used only for ordering by voucher.mno. Filtering is on the
        ' detail line's own pcode and mdate.
        sStr = "select voucherdetail.* from  (voucherdetail left join voucher on voucher.mno=voucherdetail.mno ) where voucherdetail.pcode in ( " & LTrim(Val(PC)) & ") and  voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by voucherdetail.[mdate],val(voucher.mno)"

        Dtrec = Nothing
        Dtrec = New ADODB.Recordset
        Dtrec.Open(sStr, con, CursorTypeEnum.adOpenStatic)

        If Dtrec.RecordCount > 0 Then
            Dtrec.MoveFirst()
            Do While Dtrec.EOF = False
                I2 = I2 + 1
                Dtrec.MoveNext()

            Loop
        End If

        Dim I3 As Integer
        I3 = 0

        sStr = "select journaldetail.* from  (journaldetail left join journal on journal.mno=journaldetail.mno) where journaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by journaldetail.[mdate],val(journaldetail.mno)"

        DDtrec = Nothing
        DDtrec = New ADODB.Recordset
        DDtrec.Open(sStr, con, CursorTypeEnum.adOpenStatic)

        If DDtrec.RecordCount > 0 Then
            DDtrec.MoveFirst()
            Do While DDtrec.EOF = False
                I2 = I2 + 1
                DDtrec.MoveNext()

            Loop
        End If

        ' footerdetail has no header join. Frec, like Jdrec below, is only positioned here and is
        ' rewound again for every day of the loop.
        sStr = "select footerdetail.* from  footerdetail where  footerdetail.pcode in (" & LTrim(Val(PC)) & ") and  footerdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by footerdetail.[mdate],val(footerdetail.mno)"
        Frec = Nothing
        Frec = New ADODB.Recordset
        Frec.Open(sStr, con, CursorTypeEnum.adOpenStatic)

        If Frec.RecordCount > 0 Then
            Frec.MoveFirst()

        End If

        sStr = "select mjournaldetail.* from  (mjournaldetail left join mjournal on mjournal.mno = mjournaldetail.mno) where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by mjournaldetail.[mdate],val(mjournaldetail.mno)"


        Jdrec = Nothing
        Jdrec = New ADODB.Recordset
        Jdrec.Open(sStr, con, CursorTypeEnum.adOpenStatic)
        If Jdrec.RecordCount > 0 Then
            Jdrec.MoveFirst()

        End If
        ' pdt is the day cursor. It starts one day before the company year, not at p_Dt1.
        pdt = cdt1 'get previous date of our financial start date --20 sep

        drcrsum = 0
        tdrsum = 0
        tcrsum = 0

        ' Rows is set to I+2 so that the opening row and one spare row exist. Every later posting
        ' grows Rows by one before it writes at row I.
        myform.MSHFlexGrid1.Rows = I + 2
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        ' A zero opening value leaves column 8 blank. For example, -1500 is shown as '1500.00 Cr.'
        ' and 1500 as '1500.00 Dr.'.
        If Openingstockvalue > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Openingstockvalue), "########0.00") & " Dr.")
        ElseIf Openingstockvalue < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Openingstockvalue * -1), "########0.00") & " Cr.")
        End If


        I = I + 1
        ' One pass runs per calendar day. Both daily ReturnOpeningStockValueTotal_p calls are made
        ' for every day of the widened year, even outside p_Dt1..p_Dt2, so run time grows with the
        ' year length as well as with the number of rows.
        Do While (pdt <= cdt2)

            prevdrsum = 0
            prevcrsum = 0
            prevdrsum = ReturnOpeningStockValueTotal_p(pdt, pdt, 2, Nothing, ADOStrcnn)
            prevcrsum = ReturnOpeningStockValueTotal_p(pdt, pdt, 3, Nothing, ADOStrcnn)
            ' A daily row is written only when at least one of the two daily totals is nonzero.
            If (prevdrsum <> 0) Or (prevcrsum <> 0) Then
                myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(pdt, "dd/MM/yy"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                ' A non-negative mode 2 total is a debit in column 6 and raises the balance. A
                ' negative one is written as a positive credit in column 7 and lowers it; for
                ' example, balance 1000 with prevdrsum -200 gives 800.
                If (prevdrsum >= 0) Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, Format(prevdrsum, "########0.00"))
                    Openingstockvalue = Openingstockvalue + prevdrsum
                    tdrsum = tdrsum + prevdrsum


                ElseIf (prevdrsum < 0) Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, Format(prevdrsum * -1, "########0.00"))
                    Openingstockvalue = Openingstockvalue - prevdrsum * -1
                    tcrsum = tcrsum + prevdrsum * -1

                End If


                ' The mode 3 total always lands in column 7 and always lowers the balance by its
                ' magnitude, whatever its sign. For example, 300 and -300 both subtract 300 and
                ' both add 300 to tcrsum.
                If (prevcrsum >= 0) Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, Format(prevcrsum, "########0.00"))
                    Openingstockvalue = Openingstockvalue - prevcrsum
                    tcrsum = tcrsum + prevcrsum

                ElseIf (prevcrsum < 0) Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, Format(prevcrsum * -1, "########0.00"))
                    Openingstockvalue = Openingstockvalue - prevcrsum * -1
                    tcrsum = tcrsum + prevcrsum * -1


                End If

                ' On this daily row a zero balance prints as '0.00 Dr.', whereas the posting rows
                ' below print zero as Cr.
                If Openingstockvalue >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Openingstockvalue), "########0.00") & " Dr.")

                ElseIf Openingstockvalue < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Openingstockvalue * -1), "########0.00") & " Cr.")


                End If
                I = I + 1


            End If

            Vcaption = " "
            Mcaption = " "


            Jcaption = " "
            ' j selects one of five detail sources in a fixed order each day: money (MRT-),
            ' journal (JRL-), voucher (VHR-), footer, and mjournal. Vcaption is the detail table
            ' used for the counterpart query, Jcaption is the header table used for narration, and
            ' Mcaption is the reference prefix.
            j = 1
            Do While (j <= 5)
                If (j = 1) Then
                    rec4 = Drec
                    subcalrec = Mrec
                    Vcaption = "moneydetail"
                    Jcaption = "[Money]"
                    Mcaption = "MRT-"

                ElseIf (j = 2) Then
                    rec4 = DDtrec
                    subcalrec = Jrec
                    Vcaption = "journaldetail"
                    Jcaption = "Journal"
                    Mcaption = "JRL-"
                ElseIf (j = 3) Then
                    rec4 = Dtrec
                    subcalrec = Vrec
                    Vcaption = "voucherdetail"
                    Jcaption = "Voucher"
                    Mcaption = "VHR-"
                ElseIf (j = 4) Then
                    rec4 = Frec
                    subcalrec = Nothing
                    Vcaption = "footerdetail"
                    Jcaption = ""
                    Mcaption = ""
                ElseIf (j = 5) Then
                    rec4 = Jdrec
                    subcalrec = Nothing
                    Vcaption = "mjournaldetail"
                    Jcaption = "Mjournal"
                    Mcaption = ""
                End If

                ' Every source is rewound and scanned in full on every day. Only rows whose mdate
                ' equals pdt and whose pcode equals PC produce a grid row.
                If rec4.RecordCount > 0 Then
                    rec4.MoveFirst()
                End If
                Do While rec4.EOF = False

                    If (rec4.Fields("mdate").Value = pdt) Then
                        If (rec4.Fields("pcode").Value = PC) Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(pdt, "dd/MM/yy"))

                            ' Footer lines carry their own type, so their reference is built as
                            ' type-mno instead of using a fixed prefix.
                            If j <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, Mcaption & LTrim(rec4.Fields("mno").Value))
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, rec4.Fields("type").Value & "-" & LTrim(rec4.Fields("mno").Value))
                            End If


                            tname = LTrim(rec4.Fields("mno").Value)
                            ' A debit line names the party of the first CR line with the same mno,
                            ' ordered by autoinc, as 'To name'. Footer lines instead join on
                            ' partycode and look for DR lines. A line whose acctype is neither DR
                            ' nor CR still gets a row with date, reference and balance, but no
                            ' amount.
                            If VB.UCase(rec4.Fields("acctype").Value) = "DR" Then
                                If j <> 4 Then
                                    sStr = "select " & Vcaption & ".pcode,party.pname as p2str from  " & Vcaption & " inner join party on " & Vcaption & ".pcode = party.pcode" & " where mno ='" & Replace(VB.LTrim(tname), "'", "''") & "' and ucase(acctype) = 'CR' " & "order by autoinc "
                                Else
                                    sStr = "select " & Vcaption & ".partycode,party.pname as p2str from  " & Vcaption & " inner join party on " & Vcaption & ".partycode = party.pcode" & " where mno ='" & Replace(VB.LTrim(tname), "'", "''") & "' and ucase(acctype) = 'DR' " & "order by autoinc "
                                End If

                                prec1 = Nothing
                                prec1 = New ADODB.Recordset
                                prec1.Open(sStr, con, CursorTypeEnum.adOpenStatic)

                                ' If the counterpart query returns no row, reading p2str fails,
                                ' and under On Error Resume Next column 1 is simply left as it
                                ' was.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & Convert.ToString(prec1.Fields("p2str").Value))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                ' The debit amount adds to tdrsum and to the running balance. For
                                ' example, a balance of 500 Dr with dramount 200 gives 700 Dr.
                                tdrsum = tdrsum + rec4.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rec4.Fields("dramount").Value)
                                Openingstockvalue = Openingstockvalue + rec4.Fields("dramount").Value

                                If (Not (IsNothing(prec1))) Then
                                    If (prec1.State = ADODB.ObjectStateEnum.adStateOpen) Then
                                        prec1.Close()
                                    End If
                                    prec1 = Nothing
                                End If
                            Else
                                If VB.UCase(rec4.Fields("acctype").Value) = "CR" Then

                                    If j <> 4 Then
                                        sStr = "select " & Vcaption & ".pcode,party.pname as p2str from  " & Vcaption & " inner join party on " & Vcaption & ".pcode = party.pcode" & " where mno ='" & Replace(VB.LTrim(tname), "'", "''") & "' and ucase(acctype) = 'DR' " & "order by autoinc "
                                    Else
                                        sStr = "select " & Vcaption & ".partycode,party.pname as p2str from  " & Vcaption & " inner join party on " & Vcaption & ".partycode = party.pcode" & " where mno ='" & Replace(VB.LTrim(tname), "'", "''") & "' and ucase(acctype) = 'CR' " & "order by autoinc "
                                    End If

                                    prec1 = Nothing
                                    prec1 = New ADODB.Recordset
                                    prec1.Open(sStr, con, CursorTypeEnum.adOpenStatic)

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & Convert.ToString(prec1.Fields("p2str").Value))


                                    ' The credit amount goes to column 7 and tcrsum and lowers the
                                    ' balance. For example, balance 500 with cramount 800 gives
                                    ' -300, which is shown as '300.00 Cr.'.
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, rec4.Fields("cramount").Value)
                                    tcrsum = tcrsum + rec4.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                    Openingstockvalue = Openingstockvalue - rec4.Fields("cramount").Value

                                    If (Not (IsNothing(prec1))) Then
                                        If (prec1.State = ADODB.ObjectStateEnum.adStateOpen) Then
                                            prec1.Close()
                                        End If
                                        prec1 = Nothing
                                    End If

                                End If
                            End If


                            ' Only a positive balance is Dr here, so a zero balance prints as
                            ' '0.00 Cr.'.
                            If (Openingstockvalue > 0) Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Openingstockvalue), "########0.00") & " Dr.")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Openingstockvalue * -1), "########0.00") & " Cr.")

                            End If

                            ' For the non-footer sources, the first header row with this mno
                            ' supplies the narration in column 9. When mop is not 'C', column 11
                            ' also gets the instrument number, its date, payee, bank and clearing
                            ' date.
                            If (j <> 4) Then
                                sStr = "select " & Jcaption & ".* from  " & Jcaption & " where mno='" & Replace(VB.LTrim(rec4.Fields("mno").Value), "'", "''") & "'"
                                Orec = Nothing
                                Orec = New ADODB.Recordset
                                Orec.Open(sStr, con, CursorTypeEnum.adOpenStatic)
                                If Orec.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, Orec.Fields("narration").Value)

                                    If Orec.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(RTrim(Orec.Fields("mopno").Value)) & " Dt." & Format(Orec.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(Orec.Fields("moppay").Value)) & ", " & LTrim(RTrim(Orec.Fields("mopbank").Value)) & " C. Dt." & Format(Orec.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                ' Footer lines have no header lookup, so their own remarks fill
                                ' column 9.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, rec4.Fields("remarks").Value)

                            End If
                            If (Not (IsNothing(Orec))) Then
                                If (Orec.State = ADODB.ObjectStateEnum.adStateOpen) Then
                                    Orec.Close()
                                End If
                                Orec = Nothing
                            End If

                            I = I + 1

                        End If
                    End If
                    rec4.MoveNext()
                Loop
                j = j + 1
            Loop


            ' The loop condition is inclusive of cdt2, so the day after the company year end is
            ' also processed.
            pdt = pdt.AddDays(1)
        Loop
        ' This I+2 is overwritten at once. The totals always go on the newly added last row, Rows
        ' - 1.
        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        ' Only column 0 of the row just above the totals row is painted blue.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Blue
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        ' The credit and debit totals are written as raw numbers, unlike the balances, which use
        ' two decimals.
        myform.MSHFlexGrid1.set_TextMatrix(I, 7, tcrsum)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 6, tdrsum)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True


        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True

        ' The closing balance repeats the last running value and uses the same Dr/Cr rule as the
        ' posting rows.
        If Openingstockvalue > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Openingstockvalue), "########0.00") & " Dr.")

        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Openingstockvalue * -1), "########0.00") & " Cr.")

        End If
        ' The run is logged with the form caption and at most the first 200 characters of Label3's
        ' text. The function has no Return statement, so callers always receive Nothing.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")
        con.Close()


    End Function
End Class
