' Builds a day-by-day ledger for one party in the form's MSHFlexGrid1 from a Jet/Access database.
' It writes an opening balance row first. Then, for each date in the range, it writes any
' stock-value movement rows and every posting for the party from the money, journal, voucher,
' footer and mjournal detail tables, each with the other party, a running Dr/Cr balance and a
' narration, and it ends with a bold totals row. The detail recordsets are opened once, already
' filtered by party and date range, and are then rescanned from the start for every day, so the
' work grows with days times postings. The caller passes the first grid row to fill in I, while OS
' carries the running balance and C_brs and CROs carry the debit and credit totals through the
' whole walk.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports System
Imports vb = Microsoft.VisualBasic
Imports System.Drawing
Partial Public Class EvneVex
	
    Public Function V6Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)
        ' Any failing statement is skipped and execution moves to the next one, so a missing field
        ' or an empty recordset leaves cells blank instead of raising an exception.
        On Error Resume Next

        Dim oSysError As clsPmsErrorLog = New clsPmsErrorLog()
        Dim A_Rs As New ADODB.Recordset
        Dim B_Rs As New ADODB.Recordset
        Dim c_Rs As New ADODB.Recordset
        Dim D_Rs As New ADODB.Recordset
        Dim M_pcn As New ADODB.Connection

        ' The connection string is stored in ADOStrcnn before the ReturnOpeningStockValueTotal_p
        ' calls below, which are all handed that same value.
        ADOStrcnn = Constring
        M_pcn.Open(Constring)

        Dim strSQL As String, PcName As String, AccountType As String, TMPstring As String
        Dim Rno As Integer, J As Integer, No As Integer, C As Integer
        Dim Dt3 As Date, Dt4 As Date
        Dim Rs_Para As New ADODB.Recordset
        Dim Rs_js As New ADODB.Recordset

        Dim DoY As Double, CROs As Double, DOs As Double, C_brs As Double, DT As Double
        Dim Rsmoney As New ADODB.Recordset
        Dim Rsvoucher As New ADODB.Recordset
        Dim Rsjournal As New ADODB.Recordset
        Dim RsJournalFooter As New ADODB.Recordset
        Dim rsmjournal As New ADODB.Recordset
        Dim RS_p1 As New ADODB.Recordset
        Dim rs_pp As New ADODB.Recordset
        Dim rs_mdetail As New ADODB.Recordset
        Dim rs_hdetail As New ADODB.Recordset
        Dim Rsdetail1 As New ADODB.Recordset
        Dim rs_co As New ADODB.Recordset
        Dim TransactionType As String, CHQNo As String, Tablename As String, HTablename As String

        strSQL = "SELECT * FROM PARAMETER"
        Rs_Para = Nothing
        Rs_Para = New ADODB.Recordset
        Rs_Para.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)

        strSQL = "Select * from Party Where party.pcode= " & PC & ""
        rs_pp = Nothing
        rs_pp = New ADODB.Recordset
        rs_pp.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
        ' An unknown party code shows a message, closes the connection and returns before the grid
        ' is touched.
        If rs_pp.RecordCount > 0 Then
            PcName = rs_pp.Fields("pname").Value
            AccountType = rs_pp.Fields("accounttype").Value
        Else
            MsgBox("party Not Found")
            M_pcn.Close()
            Exit Function
        End If

        strSQL = "SELECT * FROM Party"
        RS_p1 = Nothing
        RS_p1 = New ADODB.Recordset
        RS_p1.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)

        strSQL = "SELECT * FROM [money]"
        Rsmoney = Nothing
        Rsmoney = New ADODB.Recordset
        Rsmoney.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)

        strSQL = "SELECT * FROM voucher"
        Rsvoucher = Nothing
        Rsvoucher = New ADODB.Recordset
        Rsvoucher.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
        strSQL = "SELECT * FROM journal"
        Rsjournal = Nothing
        Rsjournal = New ADODB.Recordset
        Rsjournal.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)


        rs_co = Nothing
        rs_co = New ADODB.Recordset
        rs_co.Open("select * from company", M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
        ' cdt1 and cdt2 receive the year bounds from the first company row, so code that reads
        ' them later sees this company's financial year.
        Dt3 = rs_co.Fields("yearfrom").Value
        cdt1 = rs_co.Fields("yearfrom").Value
        cdt2 = rs_co.Fields("yearto").Value

        Dim OS As Double
        ' The opening balance is computed in mode 1 over the span from the financial year start to
        ' p_dt11. A positive result is read as a debit and a negative one as a credit, as the
        ' display below shows.
        OS = ReturnOpeningStockValueTotal_p(rs_co.Fields("yearfrom").Value, p_dt11, 1, , ADOStrcnn)

        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True

        C = 0

        ' Any # delimiters are stripped so that each date can be wrapped in Jet # delimiters
        ' exactly once in the queries below, whether or not the caller already added them.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' Rows are ordered by date and then by the numeric value of mno, and this is the order in
        ' which a day's postings from one source reach the grid.
        strSQL = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        rs_mdetail = Nothing
        rs_mdetail = New ADODB.Recordset
        rs_mdetail.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
        If (rs_mdetail.RecordCount > 0) Then
            rs_mdetail.MoveFirst()
            Do Until rs_mdetail.EOF
                C = C + 1
                rs_mdetail.MoveNext()
            Loop
        End If

        Rno = 0
        ' The left join to voucher is used only to order the rows by voucher.mno.
        strSQL = "select voucherdetail.* from  (voucherdetail left join voucher on voucher.mno=voucherdetail.mno ) where voucherdetail.pcode in ( " & LTrim(Val(PC)) & ") and  voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by voucherdetail.[mdate],val(voucher.mno)"
        B_Rs = Nothing
        B_Rs = New ADODB.Recordset
        B_Rs.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
        If (B_Rs.RecordCount > 0) Then
            B_Rs.MoveFirst()
            Do Until B_Rs.EOF
                Rno = Rno + 1
                B_Rs.MoveNext()
            Loop
        End If

        No = 0


        strSQL = "select journaldetail.* from  (journaldetail left join journal on journal.mno=journaldetail.mno) where journaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by journaldetail.[mdate],val(journaldetail.mno)"
        rs_hdetail = Nothing
        rs_hdetail = New ADODB.Recordset
        rs_hdetail.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
        If (rs_hdetail.RecordCount > 0) Then
            rs_hdetail.MoveFirst()
            Do While Not rs_hdetail.EOF
                Rno = Rno + 1
                rs_hdetail.MoveNext()
            Loop
        End If

        strSQL = "select footerdetail.* from  footerdetail where  footerdetail.pcode in (" & LTrim(Val(PC)) & ") and  footerdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by footerdetail.[mdate],val(footerdetail.mno)"
        RsJournalFooter = Nothing
        RsJournalFooter = New ADODB.Recordset
        RsJournalFooter.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
        If RsJournalFooter.RecordCount > 0 Then RsJournalFooter.MoveFirst()


        strSQL = "select mjournaldetail.* from  (mjournaldetail left join mjournal on mjournal.mno = mjournaldetail.mno) where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by mjournaldetail.[mdate],val(mjournaldetail.mno)"

        rsmjournal = Nothing
        rsmjournal = New ADODB.Recordset
        rsmjournal.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsmjournal.RecordCount > 0 Then rsmjournal.MoveFirst()


        ' Dt4 steps one day at a time from p_dt11 through p_dt22 inclusive. If p_dt11 is later
        ' than p_dt22, only the opening and totals rows are written.
        Dt4 = p_dt11
        DT = 0
        C_brs = 0
        CROs = 0

        myform.MSHFlexGrid1.Rows = I + 2
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        ' An opening balance of exactly zero leaves the balance cell blank.
        If OS > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(OS), "########0.00") & " Dr.")
        ElseIf OS < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(OS * -1), "########0.00") & " Cr.")
        End If

        I = I + 1

        While Dt4 <= p_dt22
            DoY = 0
            DOs = 0
            ' Modes 2 and 3 are asked for the single day Dt4, and a stock row is written only when
            ' either result is nonzero. A non-negative DoY is a debit in column 3 and raises OS. A
            ' negative DoY, or any DOs, goes to the credit column 4 and lowers OS by its absolute
            ' value.
            DoY = ReturnOpeningStockValueTotal_p(Dt4, Dt4, 2, , ADOStrcnn)
            DOs = ReturnOpeningStockValueTotal_p(Dt4, Dt4, 3, , ADOStrcnn)
            If DoY <> 0 Or DOs <> 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Dt4, "dd/MM/yy"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                If DoY >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, Format(DoY, "########0.00"))
                    OS = OS + DoY
                    C_brs = C_brs + DoY
                ElseIf DoY < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(DoY * -1, "########0.00"))
                    OS = OS - (DoY * -1)
                    CROs = CROs + (DoY * -1)
                End If
                If DOs >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(DOs, "########0.00"))
                    OS = OS - DOs
                    CROs = CROs + DOs
                ElseIf DOs < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(DOs * -1, "########0.00"))
                    OS = OS - (DOs * -1)
                    CROs = CROs + (DOs * -1)
                End If

                ' Here a zero balance shows as Dr.; the posting rows below show zero as Cr.
                If OS >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(OS), "########0.00") & " Dr.")
                ElseIf OS < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(OS * -1), "########0.00") & " Cr.")
                End If
                I = I + 1
            End If

            Tablename = " "
            TMPstring = " "
            HTablename = " "
            ' J picks the source for this day: 1 money, 2 journal, 3 voucher, 4 footer, 5
            ' mjournal. A day's postings are therefore grouped by source in that order, not
            ' interleaved by number.
            J = 1


            Do
                If J = 1 Then
                    Rsdetail1 = rs_mdetail
                    c_Rs = Rsmoney
                    Tablename = "moneydetail"
                    HTablename = "[Money]"
                    TMPstring = "MRT-"
                ElseIf J = 2 Then
                    Rsdetail1 = rs_hdetail
                    c_Rs = Rsjournal
                    Tablename = "journaldetail"
                    HTablename = "Journal"
                    TMPstring = "JRL-"
                ElseIf J = 3 Then
                    Rsdetail1 = B_Rs
                    c_Rs = Rsvoucher
                    Tablename = "voucherdetail"
                    HTablename = "Voucher"
                    TMPstring = "VHR-"
                ElseIf J = 4 Then
                    Rsdetail1 = RsJournalFooter
                    c_Rs = Nothing
                    Tablename = "footerdetail"
                    HTablename = ""
                    TMPstring = ""
                ElseIf J = 5 Then
                    Rsdetail1 = rsmjournal
                    c_Rs = Nothing
                    Tablename = "mjournaldetail"
                    HTablename = "Mjournal"
                    TMPstring = ""
                End If

                ' Each source is rewound because the previous day's scan left it at EOF. Matching
                ' compares the whole mdate value with Dt4, so only rows whose date equals that day
                ' exactly are picked up.
                If Rsdetail1.RecordCount > 0 Then Rsdetail1.MoveFirst()
                Do Until Rsdetail1.EOF
                    If Rsdetail1.Fields("mdate").Value = Dt4 Then
                        ' This repeats the query's pcode filter for each row.
                        If Rsdetail1.Fields("pcode").Value = PC Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Dt4, "dd/MM/yy"))

                            If J <> 4 Then
                                ' Column 2 shows the source prefix plus the trimmed mno; for
                                ' example, a journal mno of " 12" shows as "JRL-12". Mjournal has
                                ' an empty prefix, and footer rows use their own type field in its
                                ' place.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, TMPstring & LTrim(Rsdetail1.Fields("mno").Value))
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, Rsdetail1.Fields("type").Value & "-" & LTrim(Rsdetail1.Fields("mno").Value))
                            End If
                            TransactionType = LTrim(Rsdetail1.Fields("mno").Value)
                            ' The side is compared case-insensitively. A row that is neither DR
                            ' nor CR still gets its date, number, balance and narration, but no
                            ' amount and no other party.
                            If UCase(Rsdetail1.Fields("acctype").Value) = "DR" Then
                                If J <> 4 Then
                                    ' The other party is taken from the rows of the same table
                                    ' that share this mno and sit on the opposite side, and only
                                    ' the first by autoinc is shown. Footerdetail links through
                                    ' partycode and looks on the same side instead. Quotes in mno
                                    ' are doubled to keep the string literal intact.
                                    strSQL = "select " & Tablename & ".pcode,party.pname as p2str from  " & Tablename & " inner join party on " & Tablename & ".pcode = party.pcode where mno ='" & Replace(LTrim(TransactionType), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    strSQL = "select " & Tablename & ".partycode,party.pname as p2str from  " & Tablename & " inner join party on " & Tablename & ".partycode = party.pcode where mno ='" & Replace(LTrim(TransactionType), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                End If
                                rs_pp = Nothing
                                rs_pp = New ADODB.Recordset
                                rs_pp.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
                                ' If no matching row exists, reading p2str fails and the statement
                                ' is skipped, which leaves column 1 blank.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & rs_pp.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                ' The raw debit amount is written unformatted to column 3 and is
                                ' added to both the debit total and the running balance.
                                C_brs = C_brs + (Rsdetail1.Fields("dramount").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, Rsdetail1.Fields("dramount").Value)

                                OS = OS + Rsdetail1.Fields("dramount").Value
                                ' The lookup recordset is closed and released for every posting;
                                ' the party row it first held was already copied into PcName and
                                ' AccountType.
                                If IsNothing(rs_pp) = False Then
                                    If (rs_pp.State = 1) Then
                                        rs_pp.Close()
                                    End If
                                    rs_pp = Nothing
                                End If
                            ElseIf UCase(Rsdetail1.Fields("acctype").Value) = "CR" Then
                                If J <> 4 Then
                                    strSQL = "select " & Tablename & ".pcode,party.pname as p2str from  " & Tablename & " inner join party on " & Tablename & ".pcode = party.pcode where mno ='" & Replace(LTrim(TransactionType), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                Else
                                    strSQL = "select " & Tablename & ".partycode,party.pname as p2str from  " & Tablename & " inner join party on " & Tablename & ".partycode = party.pcode where mno ='" & Replace(LTrim(TransactionType), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                End If
                                rs_pp = Nothing
                                rs_pp = New ADODB.Recordset
                                rs_pp.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & rs_pp.Fields("p2str").Value)

                                ' The credit side mirrors the debit side: the amount goes to
                                ' column 4, is added to CROs and is subtracted from OS.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, Rsdetail1.Fields("cramount").Value)
                                CROs = CROs + (Rsdetail1.Fields("cramount").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                OS = OS - Rsdetail1.Fields("cramount").Value
                                If IsNothing(rs_pp) = False Then
                                    If (rs_pp.State = 1) Then
                                        rs_pp.Close()
                                    End If
                                    rs_pp = Nothing
                                End If
                            End If
                            ' For example, an OS of -250.5 shows as "250.50 Cr.", and exactly zero
                            ' shows as "0.00 Cr.".
                            If OS > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(OS), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(OS * -1), "########0.00") & " Cr.")
                            End If
                            If J <> 4 Then
                                ' The header row sharing this mno in the table named by HTablename
                                ' supplies the narration in column 6. When its mop is not "C",
                                ' column 8 gets the payment instrument number, date, payee, bank
                                ' and clearing date.
                                strSQL = "select " & HTablename & ".* from  " & HTablename & " where mno='" & Replace(LTrim(Rsdetail1.Fields("mno").Value), "'", "''") & "'"
                                D_Rs = Nothing
                                D_Rs = New ADODB.Recordset
                                D_Rs.Open(strSQL, M_pcn, ADODB.CursorTypeEnum.adOpenStatic)
                                If D_Rs.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, D_Rs.Fields("narration").Value)
                                    If D_Rs.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, "No. " & LTrim(RTrim(D_Rs.Fields("mopno").Value)) & " Dt." & Format(D_Rs.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(D_Rs.Fields("moppay").Value)) & ", " & LTrim(RTrim(D_Rs.Fields("mopbank").Value)) & " C. Dt." & Format(D_Rs.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                ' Footer rows have no header table, so their own remarks field
                                ' fills the narration column.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rsdetail1.Fields("remarks").Value)
                            End If
                            If IsNothing(D_Rs) = False Then
                                If (D_Rs.State = 1) Then
                                    D_Rs.Close()
                                End If
                                D_Rs = Nothing
                            End If

                            I = I + 1
                        End If
                    End If
                    Rsdetail1.MoveNext()
                Loop

                J = J + 1
            Loop While J <= 5
            Dt4 = Dt4.AddDays(1)
        End While

        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue

        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        ' The debit and credit totals are written as raw numbers, while the closing balance gets
        ' the same Dr/Cr formatting as the running balance.
        myform.MSHFlexGrid1.set_TextMatrix(I, 4, CROs)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 3, C_brs)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        If OS > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(OS), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(OS * -1), "########0.00") & " Cr.")
        End If

        ' The form caption and up to the first 200 characters of Label3 are logged before the
        ' connection is closed.
        WriteUserlog(myform.text, Mid(myform.Label3.text, 1, 200), "", "")
        M_pcn.Close()
    End Function
End Class
