' Opens a database connection, settles the report period, lets the user pick salesmen in a
' selection dialog, then runs SK_SalesReportSalesMan with the chosen codes. The period is kept in
' cdt1 and cdt2. It comes from the arguments, the company table or a date dialog. The salesman
' list and a type flag are pushed onto the caller's display stack so the report can be run again.
' The stack depth and record array are returned together in retval11.
Imports EvneVex.Gios.Pdf
Imports Microsoft.VisualBasic.FileIO
Imports System.Drawing.Printing
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    Public Function SK_SalesReportSalesMan_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Errors after this point do not stop the function; only the connection open is checked
        ' right away.
        On Error Resume Next
        Dim myerrorstr As clsPmsErrorLog = New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim sqlstring, AccountType As String
        Dim j, i, jj, m As Integer
        Dim dd, mm, yy, vType, vno As String
        cn.Open(constring)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        End If
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2
        Dim LastFrmDate As Date
        Dim ix, ccnt, iy As Integer
        ' When the universal report date is not used, blank or midnight-only dates fall back to
        ' the first company row's yearfrom and yearto.
        If UseReportDateUniv = False Then
            Dim rsComp As New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rsComp.Open(sqlstring, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsComp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsComp.Fields("yearto").Value
                cdt1.AddDays(1)
                LastFrmDate = rsComp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsComp.Close()
            ' A result of 5 from the date dialog ends the function, closing the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else

            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function

            End If
        End If
        Dim fromdate, todate As String
        ' The report receives the dates as MM/dd/yyyy text, while the Date values themselves are
        ' also passed on.
        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        Dim seldate, myallproduct, costt, ssno As String
        Dim cnt, aSal, nno As Integer
        With SK_FrmCusparty
            ' The dialog lists parties with account type 30 by name and code, and a second grid
            ' offers a type choice.
            Sk_LoadCusparty("Select PARTY.Pname,PARTY.PCODE  From Party  where accounttype=30 order by Pname", 0, "SELECT SALESMAN , SALESMAN NO", "5000,1500", "1,1", 1, cn, 0, "", "", "SALES THROUGH UNKNOWN EXE", 1, "Select Type", "3000", "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select SalesMan Wise Report", "", "", False)

            ' A rejected dialog, or a grid holding only its header row, ends the function without
            ' a result.
            If .cbCheckReject.Checked Then
                Exit Function
            End If
            aSal = 0
            If .MSHFlexGrid1.Rows = 1 Then Exit Function

            ' Rows with 1 in column 1 are ticked, and their column 3 codes are joined with commas;
            ' codes 101 and 105 ticked give "101,105".
            For i = 1 To .MSHFlexGrid1.Rows - 1
                If .MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If costt = "" Then
                        costt = .MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        costt = costt & "," & .MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    cnt = cnt + 1
                    aSal = aSal + 1
                End If
            Next i

            ' If nothing is ticked, every listed salesman is included.
            If aSal = 0 Then
                For i = 1 To .MSHFlexGrid1.Rows - 1

                    If costt = "" Then
                        costt = .MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        costt = costt & "," & .MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    cnt = cnt + 1
                Next i
            End If

            ' The type flag is 1 only when the first row of the second grid is ticked.
            If .MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                nno = 1
            Else
                nno = 0
            End If
            .Close()
        End With
        ' DispRecord needs room for row DispStack + 1 and columns 0 to 8; those columns hold a tag
        ' plus everything needed to rerun the report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sales Man Product Wise |PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fromdate
        DispRecord(DispStack, 4) = todate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = costt
        DispRecord(DispStack, 8) = CStr(nno)
        Call SK_SalesReportSalesMan(myform, constring, fromdate, todate, cdt1, cdt2, costt, nno, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is shared, so it is cleared before it is refilled with the new stack depth and
        ' the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function

End Class
