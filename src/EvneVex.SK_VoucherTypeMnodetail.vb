' Fills a six-column grid on the given form with a voucher register for the period, one block per
' voucher type with its journal lines, an optional subtotal and a grand total at the end. The
' outer recordset lists the distinct types in the period. For each type, the Entype value of its
' Vchtype row decides which journal lines are fetched. Each line is written to the grid, and its
' amounts are summed back from the grid text. A progress handle is opened on the first type and
' polled on each later one, so the run can stop early.
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' cdt1 and cdt2 feed only the captions, while p_Dt1 and p_Dt2 go into the queries; acnt is
    ''' pasted as it is into an IN list, so it must already be a comma-separated list of values.
    ''' </summary>
    Public Sub SK_VoucherTypeMnodetail(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_TSalesman As String, ByVal acnt As String, ByVal LoginOperator As String)


        ' Every failing statement is skipped, so a failed open or query leaves later steps running
        ' on empty objects; only the type-list open checks Err itself.
        On Error Resume Next


        Dim ovchtype As ADODB.Field


        Dim mbu1 As clsPmsErrorLog


        Dim cn As ADODB.Connection

        mbu1 = New clsPmsErrorLog

        Dim rsTbl As ADODB.Recordset
        Dim rsms As ADODB.Recordset


        Dim vProcessStatus As Integer

        Dim ProcessStep As Integer

        Dim mRowCount As Integer

        Dim j As Integer

        Dim cnt As Integer

        Dim n As Integer

        Dim m As Integer

        Dim vouchertype As Integer

        Dim Sql, Sql1, sql2 As String

        Dim stype As String
        Dim progstr As String
        Dim mymsg As String
        Dim rsnarr As String

        Dim l_i As Integer
        Dim L_j As Integer


        Dim d_Krg As Double
        Dim D_LTR As Double
        Dim total As Double
        Dim gtotal As Double

        cn = New ADODB.Connection

        cn.Open(constring)

        rsms = New ADODB.Recordset

        rsTbl = New ADODB.Recordset

        ' ProcessStep has not been assigned yet and is 0, so this branch shows the form before it
        ' is filled.
        If ProcessStep = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Text = "|| Multi Type Voucher (Other Report) ||"

        ' Label3 keeps its font name and size but becomes bold; the caption shows both dates as
        ' day/month/two-digit year.
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Label3.Text = "Multi Type Voucher Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            ' Row 0 becomes the header and row 1 stays blank, so lines are appended from row 2 by
            ' growing Rows one at a time; alignment 1 is left-centred and 7 right-centred for the
            ' two amount columns.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(6)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "VOUCHER TYPE / NO")
            .MSHFlexGrid1.set_ColWidth(0, 2200)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(2, 2700)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "CR AMT")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_ColAlignment(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "DR AMT")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_ColAlignment(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(5, 3000)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 1)

        End With

        ' The selected types reach the IN list through Rpt_Items and Rpt_Marks on P_TSalesman, and
        ' p_Dt1 and p_Dt2 sit between # marks as date literals, so they must be in a form the
        ' database reads as dates.
        Sql = "Select Distinct Type As vchtype From Mjournal Where Type in (" & Rpt_Marks(Rpt_Items(P_TSalesman)) & ") and  mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        rsms = Nothing
        rsms = New ADODB.Recordset
        ' Err is cleared first so the check below reflects only this open; on failure the message
        ' is shown, the connection is closed and nothing more is drawn.
        Err.Clear()
        rsms.Open(Rpt_CmdT(cn, Sql, Rpt_Items(P_TSalesman)), , ADODB.CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If cn.State = 1 Then cn.Close()
            Exit Sub
        End If

        Do While rsms.EOF = False

            ' AbsolutePosition is 1 for the first type, which opens the progress display and keeps
            ' its handle; from the second type on, the handle is polled, and a True result closes
            ' the recordset and connection and ends with the grid as filled so far.
            cnt = rsms.AbsolutePosition

            vProcessStatus = Val(cnt)
            progstr = "Multi Type Voucher Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(vProcessStatus) = 1 Then
                mymsg = "Please Wait !!! Preparing Report....."
                ProcessStep = pmsSetProcess(mymsg, progstr)
            Else
                If pmsProcessStatus(ProcessStep, "") = True Then
                    If rsms.State = 1 Then rsms.Close()
                    cn.Close()
                    Exit Sub
                End If
            End If



            mymsg = "Gathering Information....."

            rsTbl = Nothing
            rsTbl = New ADODB.Recordset
            ' Single quotes in the type name are doubled so a name containing an apostrophe stays
            ' inside the string literal.
            rsTbl.Open("Select * From Vchtype Where VchName = '" & Replace(rsms.Fields("vchtype").Value & "", "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsTbl.Fields("type").Value) = False Then
                stype = rsTbl.Fields("type").Value
            Else
                stype = ""
            End If
            ' A null Entype leaves 0, which matches no branch below, so the query stays empty and
            ' that type gets no block.
            vouchertype = 0
            If IsDBNull(rsTbl.Fields("entype").Value) = False Then
                vouchertype = rsTbl.Fields("Entype").Value
            End If
            If IsNothing(rsTbl) = False Then
                If rsTbl.State = 1 Then rsTbl.Close()
                rsTbl = Nothing
            End If
            ' Entype 1 keeps lines whose debit is zero, 2 lines whose credit is zero, and 3 both
            ' sets joined with UNION, which also merges identical rows; only parties whose
            ' accounttype is in acnt are listed.
            If vouchertype = 1 Then
                Sql = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Dramount As DrAmount , Mjournaldetail.Cramount As CrAmount, mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.Dramount) = '0' And Mjournaldetail.Type = '" & Replace(rsms.Fields("vchtype").Value & "", "'", "''") & "' and party.accounttype in (" & acnt & ") And  Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# order By Mjournal.Mdate,Mjournal.Mno"

            ElseIf vouchertype = 2 Then
                Sql = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Cramount As CrAmount,Mjournaldetail.dramount As DrAmount, mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.cramount) = '0' And  Mjournaldetail.Type = '" & Replace(rsms.Fields("vchtype").Value & "", "'", "''") & "' and party.accounttype in (" & acnt & ") And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# order By Mjournal.Mdate,Mjournal.Mno"
            ElseIf vouchertype = 3 Then
                Sql1 = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Cramount As CrAmount ,Mjournaldetail.Dramount As DrAmount , mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.Dramount) = '0' And  Mjournaldetail.Type = '" & Replace(rsms.Fields("vchtype").Value & "", "'", "''") & "' and party.accounttype in (" & acnt & ") And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"


                sql2 = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate , Party.Pname As Party,Mjournaldetail.Cramount As CrAmount,Mjournaldetail.dramount As DrAmount, mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.cramount) = '0' And  Mjournaldetail.Type = '" & Replace(rsms.Fields("vchtype").Value & "", "'", "''") & "' and party.accounttype in (" & acnt & ") And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                ' The ORDER BY applies once to the whole union and uses the output names, so both
                ' halves are sorted together by date and voucher number.
                Sql = Sql1 & " Union " & sql2 & " Order By mdate,Mno"
            Else
                Sql = ""
            End If
            rsTbl = Nothing
            rsTbl = New ADODB.Recordset
            l_i = 0
            If Sql <> "" Then
                rsTbl.Open(Sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
                ' The static cursor makes RecordCount the real line count; l_i stays 0 when no
                ' query was built, which skips the block.
                l_i = rsTbl.RecordCount
            End If
            If l_i > 0 Then
                ' The type name goes in a yellow cell on its own row above that type's lines.
                j = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = j + 1
                myform.MSHFlexGrid1.set_TextMatrix(j, 0, rsms.Fields("vchtype").Value)
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                L_j = L_j + 1
                ' m, total and d_Krg restart for each type, while n, D_LTR and gtotal carry across
                ' all types for the grand total.
                m = 0
                total = 0
                d_Krg = 0
                rsnarr = ""
                Do While rsTbl.EOF = False
                    j = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = j + 1

                    ' Fields are read by name, so the different column order of the Entype 1 query
                    ' does not matter; a null value leaves its cell empty.
                    If IsDBNull(rsTbl.Fields("Mno").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, 0, rsTbl.Fields("Mno").Value)
                    End If

                    If IsDBNull(rsTbl.Fields("Mdate").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, 1, Format(rsTbl.Fields("Mdate").Value, "dd/MM/yy"))
                    End If


                    If IsDBNull(rsTbl.Fields("Party").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, 2, rsTbl.Fields("Party").Value)
                    End If


                    If IsDBNull(rsTbl.Fields("CrAmount").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, 3, Format(rsTbl.Fields("CrAmount").Value, "########0.00"))
                    End If

                    If IsDBNull(rsTbl.Fields("DrAmount").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(rsTbl.Fields("DrAmount").Value, "########0.00"))
                    End If


                    If IsDBNull(rsTbl.Fields("remarks").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, 5, rsTbl.Fields("remarks").Value)
                    End If

                    ' Sums are read back from the formatted cell text: a credit of 1234.5 is
                    ' written as 1234.50 and Val turns it back into 1234.5, while an empty cell
                    ' adds 0.
                    d_Krg = Val(d_Krg) + Val(myform.MSHFlexGrid1.get_TextMatrix(j, 3))

                    D_LTR = Val(D_LTR) + Val(myform.MSHFlexGrid1.get_TextMatrix(j, 3))

                    total = Val(total) + Val(myform.MSHFlexGrid1.get_TextMatrix(j, 4))

                    gtotal = Val(gtotal) + Val(myform.MSHFlexGrid1.get_TextMatrix(j, 4))
                    m = m + 1
                    n = n + 1

                    rsTbl.MoveNext()

                Loop
                ' A type with a single line gets no TOTAL row; with two or more, a bold row holds
                ' that type's credit and debit subtotals.
                If m > 1 Then
                    j = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = j + 1
                    myform.MSHFlexGrid1.Row = j
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(j, 0, "TOTAL : ")

                    myform.MSHFlexGrid1.Row = j
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(j, 3, Format(Val(d_Krg), "########0.00"))

                    myform.MSHFlexGrid1.Row = j
                    myform.MSHFlexGrid1.Col = 4
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(total), "########0.00"))

                End If

            End If

            If IsNothing(rsTbl) = False Then
                If rsTbl.State = 1 Then rsTbl.Close()
                rsTbl = Nothing
            End If
            rsms.MoveNext()
        Loop

        ' n counts lines over all types, so the grand total appears once at least two lines were
        ' listed, even if they share one type; the first added row is left blank as a spacer.
        If n > 1 Then

            j = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = j + 1
            j = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = j + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 0, "G TOTAL : ")
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(j, 3, Format(Val(D_LTR), "########0.00"))

            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(gtotal), "########0.00"))

            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        End If
        If IsNothing(rsms) = False Then
            If rsms.State = 1 Then rsms.Close()
            rsms = Nothing
        End If

        ' One more empty row is appended and row 0 is fixed as the header.
        j = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = j + 1
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If


        ' The log receives the window title and at most the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' The progress display is closed, the local form reference and recordsets are released and
        ' a collection is forced.
        pmsCloseProcess(ProcessStep)
        myform = Nothing
        cn.Close()
        rsms = Nothing
        rsTbl = Nothing

        GC.Collect()

    End Sub


End Class
