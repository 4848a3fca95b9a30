' Fills a grid on a caller-supplied form with a money receipt register for a date range, read
' through ADODB from the money, moneydetail and party tables. P_Rt1 picks the layout: 1 gives a
' compact three-column grid with one row per group and its debit and credit totals; 2 gives one
' row per receipt line with description, narration and cheque detail. P_Rt2 picks the grouping: 1
' groups by receipt date, 2 by month. The form is used late-bound, so it must expose MSHFlexGrid1,
' Label3 and Text. Rows are appended one at a time while the recordset is walked in date order.
Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.IO.Path
Partial Public Class EvneVex
    ''' <summary>
    ''' Reads only the form, connection string, date strings and dates, the two mode selectors,
    ''' h_cdt1 and letterformat; cdt1 and cdt2 feed the heading, while p_Dt1 and p_Dt2 go into the
    ''' SQL filter.
    ''' </summary>
    Public Sub Sk_MoneyReceiptRegister_NOV2009_g311218(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_BL As Object, ByVal P_Rt1 As Object, ByVal P_Rt2 As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors are never raised to the caller; each failing statement is skipped and the
        ' procedure carries on, so a failed open or bad field leaves whatever rows were already
        ' written in the grid.
        On Error Resume Next
        Dim ClsCn As ADODB.Connection
        ClsCn = New ADODB.Connection
        ' The connection stays open until the end of the procedure and is closed only if its State
        ' reports open.
        ClsCn.Open(constring)
        Dim varyingBL As Object
        Dim FPath As String
        Dim MDbSac0 As String
        Dim MCmpNme As String
        Dim MCmpAdd1 As String
        Dim MCmpAdd2 As String
        Dim MCmpAdd3 As String
        Dim MCmpPANNo As String
        Dim MCmpCSTNo As String
        Dim MCmpTINNo As String
        Dim MReportName As String
        Dim MReportName1 As String
        Dim MProgressMsg As String
        Dim MProgressMsg1 As String
        Dim mCrAmount As Double
        Dim mDrAmount As Double
        Dim mMnoP As String
        Dim mMnoC As String
        Dim I As Integer
        Dim mj As Integer
        Dim mk As Integer
        Dim ptr As Integer
        Dim mPname As String
        Dim mMdateP As String
        Dim mMdateC As String
        Dim CrAmount As Double
        Dim DrAmount As Double
        Dim GDrAmount As Double
        Dim GCrAmount As Double
        Dim mFDrAmount As Double
        Dim mFCrAmount As Double
        Dim TCrAmount As Double
        Dim TDrAmount As Double
        Dim efdate As String
        Dim MNarr As String
        Dim IncCount As Boolean
        Dim FCnt As Integer

        Dim MPCode As String
        Dim MPname1 As String
        Dim moparty As String
        Dim cnt1 As Integer
        Dim cnt2 As Integer
        Dim cnt3 As Integer
        Dim rstbl As ADODB.Recordset
        Dim rstbl1 As ADODB.Recordset
        Dim Rcnt As Integer
        Dim vBl1 As Long
        Dim vBl2 As Long
        Dim c_Arr() As Object
        Dim C_Arrlen() As Object
        Dim c_Arratt() As Object
        Dim C_Arrdec() As Object

        Dim MSqlStr As String
        Dim MOp As String
        Dim MOpDate As String
        Dim MOpNo As String
        Dim MOpBank As String
        Dim MOpPayee As String

        ' The form is held as Object, so every grid and label call below is resolved at run time
        ' and needs Option Strict Off.
        varyingBL = myform
        P_BL = 1

        rstbl = New ADODB.Recordset
        rstbl1 = New ADODB.Recordset
        vBl2 = 200
        vBl1 = 1

        MReportName = "Money Receipt Register From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        MReportName1 = "Gathering Information"


        ' Summary layout: column 0 holds the group key, and columns 1 and 2 hold that group's
        ' debit and credit totals.
        If Val(P_Rt1) = 1 Then
            ' This is Access/Jet SQL, which wraps dates in # marks; any # already in p_Dt1 or
            ' p_Dt2 is stripped first, so callers may pass either form. Sorting by Len(mno) before
            ' mno makes numeric receipt numbers within one date come out in natural order, for
            ' example 9 before 10.
            MSqlStr = "SELECT 'MRT-' + [money].mno As Mno, [money].mdate As Mdate, Format([money].mdate,'MMM YY') As MMonth, party.pname As Party, moneydetail.dramount AS dramount, moneydetail.cramount AS cramount, moneydetail.acctype As Acctype, money.narration As Remarks,[Money].mop As mop,[Money].mopno As mopno,[Money].mopdate As mopdate,[Money].mopbank As mopbank,[Money].moppay As moppay FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN party ON moneydetail.pcode = party.pcode Where [money].mdate Between #" & Replace(p_Dt1, "#", "") & "# And #" & Replace(p_Dt2, "#", "") & "# Order By [money].mdate,Len([money].mno),[money].mno"
            varyingBL.MSHFlexGrid1.Clear()
            ' Only the header row exists at first; every data row is appended by growing Rows.
            varyingBL.MSHFlexGrid1.Rows = 1
            varyingBL.MSHFlexGrid1.set_Cols(3)
            If Val(P_Rt2) = 1 Then
                varyingBL.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
                varyingBL.MSHFlexGrid1.set_ColWidth(0, 1700)
                ' In the flex grid, alignment 1 is left-centre and 7 (used for amounts) is
                ' right-centre.
                varyingBL.MSHFlexGrid1.set_ColAlignment(0, 1)
                varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            End If
            If Val(P_Rt2) = 2 Then
                varyingBL.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
                varyingBL.MSHFlexGrid1.set_ColWidth(0, 1700)
                varyingBL.MSHFlexGrid1.set_ColAlignment(0, 1)
                varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            End If
            I = 1
            varyingBL.MSHFlexGrid1.set_TextMatrix(0, 1, "DR AMOUNT")
            varyingBL.MSHFlexGrid1.set_ColWidth(1, 1500)
            varyingBL.MSHFlexGrid1.set_ColAlignment(1, 7)
            varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            mj = 2
            varyingBL.MSHFlexGrid1.set_TextMatrix(0, 2, "CR AMOUNT")
            varyingBL.MSHFlexGrid1.set_ColWidth(2, 1500)
            varyingBL.MSHFlexGrid1.set_ColAlignment(2, 7)
            varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        ElseIf Val(P_Rt1) = 2 Then
            ' Detailed layout uses the same query. The seven columns are key/receipt no, date,
            ' description (party), debit, credit, narration and cheque/draft detail.
            MSqlStr = "SELECT 'MRT-' + [money].mno As Mno, [money].mdate As Mdate, Format([money].mdate,'MMM YY') As MMonth, party.pname As Party, moneydetail.dramount AS dramount, moneydetail.cramount AS cramount, moneydetail.acctype As Acctype, money.narration As Remarks,[Money].mop As mop,[Money].mopno As mopno,[Money].mopdate As mopdate,[Money].mopbank As mopbank,[Money].moppay As moppay FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN party ON moneydetail.pcode = party.pcode Where [money].mdate Between #" & Replace(p_Dt1, "#", "") & "# And #" & Replace(p_Dt2, "#", "") & "# Order By [money].mdate,Len([money].mno),[money].mno"
            varyingBL.MSHFlexGrid1.Clear()
            ' Starts with one blank row under the header, so the first group header lands at row
            ' 2.
            varyingBL.MSHFlexGrid1.Rows = 2
            varyingBL.MSHFlexGrid1.set_Cols(7)
            If Val(P_Rt2) = 1 Then
                varyingBL.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE/RCP NO")
                varyingBL.MSHFlexGrid1.set_ColWidth(0, 2000)
                varyingBL.MSHFlexGrid1.set_ColAlignment(0, 1)
                varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            End If
            If Val(P_Rt2) = 2 Then
                varyingBL.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH/RCP NO")
                varyingBL.MSHFlexGrid1.set_ColWidth(0, 2000)
                varyingBL.MSHFlexGrid1.set_ColAlignment(0, 1)
                varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            End If
            varyingBL.MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
            varyingBL.MSHFlexGrid1.set_ColWidth(1, 1200)
            varyingBL.MSHFlexGrid1.set_ColAlignment(1, 1)
            varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            varyingBL.MSHFlexGrid1.set_TextMatrix(0, 2, "DESCRIPTION")
            varyingBL.MSHFlexGrid1.set_ColWidth(2, 3500)
            varyingBL.MSHFlexGrid1.set_ColAlignment(2, 1)
            varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            varyingBL.MSHFlexGrid1.set_TextMatrix(0, 3, "DR AMOUNT")
            varyingBL.MSHFlexGrid1.set_ColWidth(3, 1500)
            varyingBL.MSHFlexGrid1.set_ColAlignment(3, 7)
            varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            varyingBL.MSHFlexGrid1.set_TextMatrix(0, 4, "CR AMOUNT")
            varyingBL.MSHFlexGrid1.set_ColWidth(4, 1500)
            varyingBL.MSHFlexGrid1.set_ColAlignment(4, 7)
            varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
            varyingBL.MSHFlexGrid1.set_TextMatrix(0, 5, "NARRATION")
            varyingBL.MSHFlexGrid1.set_ColWidth(5, 4000)
            varyingBL.MSHFlexGrid1.set_ColAlignment(5, 1)
            varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
            varyingBL.MSHFlexGrid1.set_TextMatrix(0, 6, "CH/DD DETAIL")
            varyingBL.MSHFlexGrid1.set_ColWidth(6, 4000)
            varyingBL.MSHFlexGrid1.set_ColAlignment(6, 1)
            varyingBL.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
        End If

        mk = varyingBL.MSHFlexGrid1.get_Cols()
        ReDim c_Arr(mk)
        ReDim C_Arrlen(mk)
        ReDim c_Arratt(mk)
        ReDim C_Arrdec(mk)

        ' A static cursor is used so that RecordCount returns the real number of rows and does not
        ' report it as unknown.
        rstbl.Open(MSqlStr, ClsCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Rcnt = rstbl.RecordCount
        vBl2 = Rcnt + 5
        vBl1 = 1
        ' With no matching rows the loop and all total rows are skipped, and only the header and
        ' trailing rows remain.
        If Rcnt > 0 Then
            While rstbl.EOF = False
                ' The group key is either the receipt date as text or the upper-cased 'MMM YY'
                ' month. Because mMdateC starts empty, the first record always opens a group.
                If P_Rt2 = 1 Then
                    mMdateP = rstbl.Fields("Mdate").Value
                End If
                If P_Rt2 = 2 Then mMdateP = UCase(rstbl.Fields("MMonth").Value)
                ' A key change closes the previous group and opens a new one. The order of steps
                ' below matters: the total row comes first, then the spacer, then the new header.
                If mMdateP <> mMdateC Then
                    ' In detailed mode, a group gets a TOTAL row only when it held two or more
                    ' receipts. A single receipt's own row already shows the same amounts.
                    If P_Rt1 = 2 And cnt2 > 1 Then
                        ptr = varyingBL.MSHFlexGrid1.Rows
                        varyingBL.MSHFlexGrid1.Rows = ptr + 1
                        varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 0, "TOTAL")
                        varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 3, Format(Val(mFDrAmount), "########0.00"))
                        varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 4, Format(Val(mFCrAmount), "########0.00"))
                    End If

                    ' In detailed mode, a blank spacer row goes between groups. The first group is
                    ' skipped because cnt2 is still 0.
                    If P_Rt1 = 2 And cnt2 > 0 Then
                        ptr = varyingBL.MSHFlexGrid1.Rows
                        varyingBL.MSHFlexGrid1.Rows = ptr + 1
                    End If

                    ' The group header row. In summary mode ptr stays here for the whole group, so
                    ' the running totals below are written onto this row.
                    ptr = varyingBL.MSHFlexGrid1.Rows
                    varyingBL.MSHFlexGrid1.Rows = ptr + 1
                    varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 0, mMdateP)
                    ' Per-group counters reset. cnt3 counts groups so the grand total appears only
                    ' when there is more than one. Clearing mMnoC forces the group's first receipt
                    ' to start a fresh row.
                    cnt2 = 0
                    mFDrAmount = 0
                    mFCrAmount = 0
                    cnt3 = cnt3 + 1
                    mMnoP = ""
                    mMnoC = ""
                    ' In detailed mode, the group header cell is highlighted in yellow to set it
                    ' apart from receipt rows.
                    If P_Rt1 = 2 Then
                        varyingBL.MSHFlexGrid1.Row = ptr
                        varyingBL.MSHFlexGrid1.Col = 0
                        varyingBL.MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If
                End If
                If P_Rt2 = 1 Then
                    mMdateC = rstbl.Fields("Mdate").Value
                End If
                If P_Rt2 = 2 Then mMdateC = UCase(rstbl.Fields("MMonth").Value)

                ' Detailed mode only: one money record can join to several moneydetail lines. The
                ' first line writes the full receipt row, and each later line writes a row with
                ' just the party.
                If P_Rt1 = 2 Then
                    mMnoP = rstbl.Fields("Mno").Value
                    mPname = rstbl.Fields("Party").Value
                    ' A new receipt number counts toward cnt2, which decides whether this group
                    ' gets a TOTAL row.
                    If mMnoP <> mMnoC Then
                        ptr = varyingBL.MSHFlexGrid1.Rows
                        varyingBL.MSHFlexGrid1.Rows = ptr + 1
                        varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 0, rstbl.Fields("Mno").Value)
                        cnt2 = cnt2 + 1
                        varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 1, Format(rstbl.Fields("Mdate").Value, "dd/MM/yy"))
                        varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 2, rstbl.Fields("Party").Value)
                        If rstbl.Fields("Remarks").Value <> "" Then
                            varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 5, rstbl.Fields("Remarks").Value)
                        End If
                        ' Cheque detail is written for any mode of payment other than C. Null or
                        ' empty parts become blanks, giving text such as NO-,DT-,,.
                        If rstbl.Fields("Mop").Value <> "C" Then
                            If Not IsDBNull(rstbl.Fields("Mopno").Value) AndAlso rstbl.Fields("Mopno").Value <> "" Then
                                MOpNo = rstbl.Fields("Mopno").Value
                            Else
                                MOpNo = ""
                            End If
                            If Not IsDBNull(rstbl.Fields("Mopdate").Value) AndAlso rstbl.Fields("Mopdate").Value <> "" Then
                                MOpDate = Format(rstbl.Fields("Mopdate").Value, "dd/MM/yy")
                            Else
                                MOpDate = ""
                            End If
                            If Not IsDBNull(rstbl.Fields("Mopbank").Value) AndAlso rstbl.Fields("Mopbank").Value <> "" Then
                                MOpBank = rstbl.Fields("Mopbank").Value
                            Else
                                MOpBank = ""
                            End If
                            If Not IsDBNull(rstbl.Fields("Moppay").Value) AndAlso rstbl.Fields("Moppay").Value <> "" Then
                                MOpPayee = rstbl.Fields("Moppay").Value
                            Else
                                MOpPayee = ""
                            End If
                            varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 6, "NO-" & MOpNo & ",DT-" & MOpDate & "," & MOpBank & "," & MOpPayee)
                        End If
                    Else
                        ' A continuation line for the same receipt; its amounts go on this new row
                        ' through the shared ptr.
                        ptr = varyingBL.MSHFlexGrid1.Rows
                        varyingBL.MSHFlexGrid1.Rows = ptr + 1
                        varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 2, rstbl.Fields("Party").Value)
                    End If
                    mMnoC = rstbl.Fields("Mno").Value
                    mPname = rstbl.Fields("Party").Value
                End If

                ' A null or empty amount counts as 0, so a line that has only a debit or only a
                ' credit adds nothing to the other side.
                If Not IsDBNull(rstbl.Fields("Cramount").Value) AndAlso rstbl.Fields("Cramount").Value <> "" Then
                    CrAmount = rstbl.Fields("Cramount").Value
                Else
                    CrAmount = 0
                End If
                If Not IsDBNull(rstbl.Fields("dramount").Value) AndAlso rstbl.Fields("dramount").Value <> "" Then
                    DrAmount = rstbl.Fields("Dramount").Value
                Else
                    DrAmount = 0
                End If
                ' Each running total is rounded to two decimals after every addition by formatting
                ' it and storing it back into a Double. For example, 0.1 plus 0.2 gives
                ' 0.30000000000000004, which becomes "0.30" and then 0.3. This keeps floating
                ' error from building up over many lines.
                mFDrAmount = Val(mFDrAmount) + Val(DrAmount)
                mFDrAmount = Format(Val(mFDrAmount), "########0.00")
                mFCrAmount = Val(mFCrAmount) + Val(CrAmount)
                mFCrAmount = Format(Val(mFCrAmount), "########0.00")
                GDrAmount = Val(GDrAmount) + Val(DrAmount)
                GDrAmount = Format(Val(GDrAmount), "########0.00")
                GCrAmount = Val(GCrAmount) + Val(CrAmount)
                GCrAmount = Format(Val(GCrAmount), "########0.00")

                ' Summary mode overwrites columns 1 and 2 of the group header row with the group's
                ' running totals, so after the group's last line they hold its full totals.
                If P_Rt1 = 1 Then
                    varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 1, Format(Val(mFDrAmount), "########0.00"))
                    varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 2, Format(Val(mFCrAmount), "########0.00"))
                Else
                    If P_Rt1 = 2 Then
                        ' Detailed mode shows this line's own amounts and not the running totals.
                        varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 3, Format(Val(DrAmount), "########0.00"))
                        varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 4, Format(Val(CrAmount), "########0.00"))
                    End If
                End If
                MReportName1 = rstbl.Fields("Mno").Value

                rstbl.MoveNext()
            End While
            ' The loop closes a group only when the next key appears, so the last group's TOTAL
            ' row has to be written here.
            If P_Rt1 = 2 And cnt2 > 1 Then
                ptr = varyingBL.MSHFlexGrid1.Rows
                varyingBL.MSHFlexGrid1.Rows = ptr + 1
                varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 0, "TOTAL")
                varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 3, Format(Val(mFDrAmount), "########0.00"))
                varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 4, Format(Val(mFCrAmount), "########0.00"))
            End If

            ' A blank row followed by a GRAND TOTAL row, added only when more than one group was
            ' printed. With a single group, its own figures already equal the grand total.
            If P_Rt1 = 2 And cnt3 > 1 Then
                ptr = varyingBL.MSHFlexGrid1.Rows
                varyingBL.MSHFlexGrid1.Rows = ptr + 1

                ptr = varyingBL.MSHFlexGrid1.Rows
                varyingBL.MSHFlexGrid1.Rows = ptr + 1
                varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 0, "GRAND TOTAL")
                varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 3, Format(Val(GDrAmount), "########0.00"))
                varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 4, Format(Val(GCrAmount), "########0.00"))
            ElseIf P_Rt1 = 1 And cnt3 > 1 Then
                ' The summary grand total uses columns 1 and 2, matching the three-column layout.
                ptr = varyingBL.MSHFlexGrid1.Rows
                varyingBL.MSHFlexGrid1.Rows = ptr + 1

                ptr = varyingBL.MSHFlexGrid1.Rows
                varyingBL.MSHFlexGrid1.Rows = ptr + 1
                varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 0, "GRAND TOTAL")
                varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 1, Format(Val(GDrAmount), "########0.00"))
                varyingBL.MSHFlexGrid1.set_TextMatrix(ptr, 2, Format(Val(GCrAmount), "########0.00"))
            End If
        End If

        rstbl.Close()

        ' In detailed mode grouped by date, the DATE column repeats the group header. It is moved
        ' to the last position and then dropped by shrinking Cols from 7 to 6.
        If P_Rt1 = 2 And P_Rt2 = 1 Then
            varyingBL.MSHFlexGrid1.set_ColPosition(1, varyingBL.MSHFlexGrid1.get_Cols() - 1)
            varyingBL.MSHFlexGrid1.set_Cols(varyingBL.MSHFlexGrid1.get_Cols() - 1)
        End If

        ' The trailing blank row makes sure at least one non-fixed row exists before FixedRows is
        ' set to 1. In summary mode with no data this takes Rows from 1 to 2.
        varyingBL.MSHFlexGrid1.Rows = varyingBL.MSHFlexGrid1.Rows + 1
        varyingBL.MSHFlexGrid1.FixedRows = 1
        varyingBL.MSHFlexGrid1.Row = 1
        varyingBL.MSHFlexGrid1.Col = 0
        ' When cdt1 equals h_cdt1, the heading starts one day after cdt1. For example, if both are
        ' the first of a month, the label shows the second. Otherwise it shows cdt1 as given.
        If cdt1 = h_cdt1 Then
            varyingBL.Label3.Font = New Font(varyingBL.Label3.Font.name.ToString, CSng(varyingBL.Label3.Font.size), FontStyle.Bold)
            varyingBL.Label3.Text = "Money Receipt Register From " & Format(cdt1.AddDays(1), "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        Else
            varyingBL.Label3.Font = New Font(varyingBL.Label3.Font.name.ToString, CSng(varyingBL.Label3.Font.size), FontStyle.Bold)
            varyingBL.Label3.Text = "Money Receipt Register From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        End If
        varyingBL.Text = "Money Receipt Register"
        ' A letterformat of 0 displays the filled form. Any other value fills the grid but hides
        ' the form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' A State of 1 is adStateOpen; the check stops Close from running on a connection that
        ' never opened.
        If ClsCn.State = 1 Then
            ClsCn.Close()
        End If

        varyingBL = Nothing
    End Sub
End Class
