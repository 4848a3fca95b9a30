Imports ADODB
Imports System.Drawing.Printing
Imports System.IO
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    Public Function MR_EmiList(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With errors resumed, a failing statement is skipped and the next one still runs; a
        ' failed listing query is shown in a message and ends the function.
        On Error Resume Next

        Dim i As Integer, Total#
        Dim s$, S1$, s2$, j%, k%

        Dim Acc_RB As clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim r As ADODB.Recordset

        Dim ini1 As System.IO.StreamWriter, PString$

        Dim tcddate As Date, tsysdate As Date


        Dim nr As Object
        Acc_RB = New clsPmsErrorLog

        cn.Open(constring)

        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        r = New ADODB.Recordset
        cdt1 = CDate(cddt1)
        cdt2 = CDate(cddt2)



        If UseReportDateUniv = False Then
            Dim rsReportDate As ADODB.Recordset
            rsReportDate = New ADODB.Recordset

            s$ = "SELECT yearfrom, yearto,prefix From company"
            rsReportDate.Open(s$, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'If the Date is not an appropriate Value then it will automatically take the dates of Financial Year.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsReportDate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsReportDate.Fields("yearto").Value
                cdt1.AddDays(1)
                tcddate = rsReportDate.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsReportDate.Close()
            ' The date dialog is called on this path even when the dates were accepted; a return
            ' of 5 ends the function before anything is listed.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If

            End If

        End If

        'Now if the relevent dates are fetched from Date Dialog Box, then the Report is actually Printed.

        S1$ = Format(cdt1, "MM/dd/yyyy")


        ' Both bounds use MM/dd/yyyy because the query wraps them in # delimiters, which read the
        ' month first.
        S2$ = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| EMI Listing Interest Calculation ||"


        myform.Label3.Text = "EMI Listing From : " & Format(cdt1, "dd/MM/yy") & " To " & " " & Format(cdt2, "dd/MM/yy")

        ' The log gets at most the first 200 characters of the range label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        myform.Show()

        'Show progressbar
        Call JK_ShowProgressbar("EMI Listing Report ", "Preparing...", myform, 0, 0, "")

        ' A True result ends the function before the query runs.
        If JK_ReSetProgressbar("EMI Listing Report ", "Preparing...", 0, 0, "", -1) = True Then
            cn.Close()
            Exit Function
        End If


        k = 0

        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(30)
        myform.mshflexgrid1.fixedrows = 1

        'Call to Create Recordset.

        s$ = "select emi.* from emi where createdate between # " & S1$ & "# and # " & S2$ & " #"
        r = Nothing

        r = New ADODB.Recordset

        Err.Clear()
        r.Open(s$, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If cn.State = 1 Then cn.Close()
            Call JK_CloseProgressbar()
            Exit Function
        End If

        nr = myform.MSHFlexGrid1.Rows
        ' With no records the grid keeps these 4 rows, 3 from above plus 1 here, and the loop
        ' below still runs over them.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        If r.RecordCount > 0 Then

            myform.MSHFlexGrid1.set_Cols(r.Fields.Count)   'set Number of Cols

            myform.MSHFlexGrid1.Rows = r.RecordCount + 2     'This line is added for the title and the heading....

            ' Binding emi.* fixes the column order, so columns 8 and 9 below are the ninth and
            ' tenth fields of emi.
            myform.MSHFlexGrid1.Recordset = r   ' set the recordset

        End If

        k = 0     'It start Counting the Number
        j = 0


        ' Column 8 becomes a three-letter month and two-digit year, and column 9 gets a percent
        ' sign, so 12.5 shows as 12.5%.
        Do While k <= myform.MSHFlexGrid1.Rows - 1
            If JK_ReSetProgressbar("EMI Listing Report ", "Preparing...", 0, 0, "", -1) = True Then
                r.Close()
                cn.Close()
                Exit Function
            End If

            'Start the Table Width......
            j = 0



            'EMI Listing

            myform.MSHFlexGrid1.set_TextMatrix(k, 8, Format(CDate(myform.MSHFlexGrid1.get_TextMatrix(k, 8)), "MMM yy"))
            If k > 0 And myform.MSHFlexGrid1.get_TextMatrix(k, 9) <> "" Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 9, myform.MSHFlexGrid1.get_TextMatrix(k, 9) & "%")
            End If


            k = k + 1

        Loop


        If Not IsNothing(r) Then
            ' A state of 1 is adStateOpen; only an open recordset is closed.
            If r.State = 1 Then
                r.Close()
            End If
            r = Nothing
        End If
        nr = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        Call JK_CloseProgressbar()   'It close the Progress bar that was created to show the Priniting Progress to the User. after completing the Function.
        cn.Close()
        r = Nothing

        GC.Collect()
    End Function


End Class
