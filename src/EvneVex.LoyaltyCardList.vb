' Builds an on-screen list of loyalty cards issued between two dates. It opens an ADODB
' connection, lays out a nine-column flex grid on the passed form, and fills one grid row per
' record from a join of loyaltyparty and loyaltycardtype. A progress process is opened on the
' first record and polled on each later one, so filling can stop early. Both the normal end and an
' early stop reach FinishReport, which closes the process, writes a user-log entry and releases
' the recordset and connection. A yellow totals row is appended when at least one record was read.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Drawing

Partial Public Class EvneVex

    ''' <summary>
    ''' Only constring, cdt1, cdt2, LoginOperator and letterformat are read; p_dt1, p_dt2,
    ''' Rptmenupath and RptLegend have no effect here. myform is late-bound, so it must expose
    ''' Label3, Text and mshflexgrid1 with the members called below.
    ''' </summary>
    Public Sub LoyaltyCardList(ByVal myform As Object, ByVal constring As String, ByVal p_dt1 As String, _
            ByVal p_dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, _
            Optional ByVal Rptmenupath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement, including the connection open or the query, is skipped rather
        ' than raised; a failed query leaves RecCount at 0 and the grid holding only its header.
        On Error Resume Next
        Dim ErrObject As New clsPmsErrorLog
        Dim mCn As New ADODB.Connection
        mCn.Open(constring)
        Dim RecCount As Integer
        Dim mRow As Integer
        Dim mTotVoucher As Double
        Dim mTotCardFee As Double
        Dim mTotVoucherParty As Double
        Dim mTotEntryParty As Double
        Dim mProcess As String
        Dim mStatus As String
        Dim mProcessId As Integer
        Dim rcntr As Integer
        Dim mOption As Long

        Dim rsReport As ADODB.Recordset
        rsReport = New ADODB.Recordset

        ' A letterformat of 0 shows the form; any other value fills the grid while the form stays
        ' hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), Drawing.FontStyle.Bold)
        myform.text = "|| Loyalty Program Cardlist ||"


        myform.label3.Text = " CardList Loyalty Program From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            ' Row 0 becomes the fixed header; data rows are added on demand as records are read.
            myform.mshflexgrid1.rows = 2
            myform.mshflexgrid1.set_cols(9)

            myform.mshflexgrid1.fixedrows = 1

            'HEADER
            myform.mshflexgrid1.set_textmatrix(0, 0, "SNO")
            myform.mshflexgrid1.set_colwidth(0, 500)
            ' Text columns use alignment 1 (left-centred) and numeric columns use 7
            ' (right-centred), for both body and fixed cells.
            myform.mshflexgrid1.set_colalignment(0, 1)
            myform.mshflexgrid1.set_colalignmentfixed(0, 1)

            myform.mshflexgrid1.set_textmatrix(0, 1, "DATE")
            myform.mshflexgrid1.set_colwidth(1, 1200)
            myform.mshflexgrid1.set_colalignment(1, 1)
            myform.mshflexgrid1.set_colalignmentfixed(1, 1)

            myform.mshflexgrid1.set_textmatrix(0, 2, "CARD NAME")
            myform.mshflexgrid1.set_colwidth(2, 2000)
            myform.mshflexgrid1.set_colalignment(2, 1)
            myform.mshflexgrid1.set_colalignmentfixed(2, 1)

            myform.mshflexgrid1.set_textmatrix(0, 3, "CARD FEE")
            myform.mshflexgrid1.set_colwidth(3, 1200)
            myform.mshflexgrid1.set_colalignment(3, 7)
            myform.mshflexgrid1.set_colalignmentfixed(3, 7)

            myform.mshflexgrid1.set_textmatrix(0, 4, "VALID DATE")
            myform.mshflexgrid1.set_colwidth(4, 1400)
            myform.mshflexgrid1.set_colalignment(4, 1)
            myform.mshflexgrid1.set_colalignmentfixed(4, 1)

            myform.mshflexgrid1.set_textmatrix(0, 5, "CARD NO")
            myform.mshflexgrid1.set_colwidth(5, 1200)
            myform.mshflexgrid1.set_colalignment(5, 7)
            myform.mshflexgrid1.set_colalignmentfixed(5, 7)

            myform.mshflexgrid1.set_textmatrix(0, 6, "SERIES")
            myform.mshflexgrid1.set_colwidth(6, 1200)
            myform.mshflexgrid1.set_colalignment(6, 7)
            myform.mshflexgrid1.set_colalignmentfixed(6, 7)

            myform.mshflexgrid1.set_textmatrix(0, 7, "START NO ")
            myform.mshflexgrid1.set_colwidth(7, 1200)
            myform.mshflexgrid1.set_colalignment(7, 7)
            myform.mshflexgrid1.set_colalignmentfixed(7, 7)

            myform.mshflexgrid1.set_textmatrix(0, 8, "TOTAL CARD")
            myform.mshflexgrid1.set_colwidth(8, 1400)
            myform.mshflexgrid1.set_colalignment(8, 7)
            myform.mshflexgrid1.set_colalignmentfixed(8, 7)


            rsReport = Nothing
            rsReport = New ADODB.Recordset
            ' The two dates fill the ? placeholders in order, and rows come sorted by issue date.
            ' The static cursor gives a real RecordCount and AbsolutePosition, which the code
            ' below relies on.
            rsReport.Open(Rpt_CmdT(mCn, "SELECT LoyaltyParty.sno AS SNo, LoyaltyParty.sdate AS IssueDate, LoyaltyParty.cname AS CardName, LoyaltyParty.cvaliddate AS CValidDate, LoyaltyParty.cardno, LoyaltyParty.cardfee, loyaltyCardtype.series, loyaltyCardtype.Startno, loyaltyCardtype.totalcards FROM loyaltyparty INNER JOIN Loyaltycardtype ON loyaltyparty.sno=loyaltycardtype.cardtypeno WHERE loyaltyparty.sdate BETWEEN ? AND ? ORDER BY loyaltyparty.sdate", cdt1, cdt2), , CursorTypeEnum.adOpenStatic)
            RecCount = rsReport.RecordCount
            If RecCount > 0 Then
                'TOTVOUCHER 2
                myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1
                ' mRow starts at 0, so the first record lands in row 1, just under the header.
                mRow = mRow + 1

                rsReport.MoveFirst()
                Do While rsReport.EOF = False
                    ' AbsolutePosition is 1 on the first record, so the process is opened exactly
                    ' once and every later record polls it instead.
                    rcntr = rsReport.AbsolutePosition
                    mOption = rcntr
                    mProcess = "LoyaltyProgram, CardList From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                    If Val(mOption) = 1 Then
                        mProcessId = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", mProcess)
                    Else
                        ' When pmsProcessStatus returns true, filling stops and only the rows
                        ' filled so far are shown.
                        If (SK_ModGlobal.pmsProcessStatus(mProcessId)) Then GoTo FinishReport
                    End If
                    mStatus = "Gathering Information....."


                    myform.mshflexgrid1.set_textmatrix(mRow, 0, rsReport.Fields("SNo").Value)
                    myform.mshflexgrid1.set_textmatrix(mRow, 1, Format(rsReport.Fields("IssueDate").Value, "dd/MM/yy"))

                    myform.mshflexgrid1.set_textmatrix(mRow, 2, rsReport.Fields("CardName").Value)
                    myform.mshflexgrid1.set_textmatrix(mRow, 3, rsReport.Fields("cardfee").Value)
                    ' The fee is read back from the grid cell and added through a late-bound
                    ' conversion; fees of 150 and 200 give mTotVoucher 350.
                    mTotVoucher = mTotVoucher + myform.mshflexgrid1.get_textmatrix(mRow, 3)
                    myform.mshflexgrid1.set_textmatrix(mRow, 4, rsReport.Fields("CValidDate").Value)
                    myform.mshflexgrid1.set_textmatrix(mRow, 5, rsReport.Fields("cardno").Value)
                    myform.mshflexgrid1.set_textmatrix(mRow, 6, rsReport.Fields("series").Value)
                    myform.mshflexgrid1.set_textmatrix(mRow, 7, rsReport.Fields("Startno").Value)
                    myform.mshflexgrid1.set_textmatrix(mRow, 8, rsReport.Fields("totalcards").Value)
                    ' Card counts from totalcards are summed the same way, for the totals row's
                    ' last column.
                    mTotVoucherParty = mTotVoucherParty + myform.mshflexgrid1.get_textmatrix(mRow, 8)
                    mTotEntryParty = mTotEntryParty + 1
                    ' mTotCardFee counts records, not fees, so it only decides whether a totals
                    ' row is drawn; mTotEntryParty holds the same count for display.
                    mTotCardFee = mTotCardFee + 1

                    rsReport.MoveNext()
                    myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1
                    mRow = mRow + 1
                Loop
                ' Worked layout for 2 records: data sit in rows 1 and 2, row 3 stays blank, totals
                ' go in row 4, and row 5 is left empty.
                If mTotCardFee > 0 Then
                    myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1
                    mRow = mRow + 1
                    myform.mshflexgrid1.row = mRow
                    myform.mshflexgrid1.col = 2
                    ' cellbackcolor colours only the current cell, so row and col must be set
                    ' before each colouring.
                    myform.mshflexgrid1.cellbackcolor = Color.Yellow
                    myform.mshflexgrid1.set_textmatrix(mRow, 2, "Total : " & mTotEntryParty)

                    myform.mshflexgrid1.row = mRow
                    myform.mshflexgrid1.col = 3
                    myform.mshflexgrid1.cellbackcolor = Color.Yellow
                    myform.mshflexgrid1.set_textmatrix(mRow, 3, mTotVoucher)

                    myform.mshflexgrid1.row = mRow
                    myform.mshflexgrid1.col = 8
                    myform.mshflexgrid1.cellbackcolor = Color.Yellow
                    myform.mshflexgrid1.set_textmatrix(mRow, 8, Val(mTotVoucherParty))

                End If
            End If
        End With
' Reached both by falling out of the loop and by the GoTo on a stop request; with no records,
' mProcessId is still 0 here.
FinishReport:
        SK_ModGlobal.pmsCloseProcess(mProcessId)
        ' The log entry records the form caption and at most the first 200 characters of the
        ' heading label.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If Not IsNothing(rsReport) Then
            If rsReport.State = 1 Then
                rsReport.Close()
            End If
            rsReport = Nothing
        End If

        ' This clears only the local reference; the caller's form keeps its filled grid.
        myform = Nothing
        mCn.Close()
        rsReport = Nothing
        GC.Collect()
    End Sub

End Class
