' Collects a report date range and a set of parties whose accounttype is 1 from the user, then
' runs the party-wise bank copy report and records the request on a display stack. bankreport_main
' opens an ADODB connection and settles cdt1 and cdt2 from the arguments, the company year range
' or the date dialog. It then fills the party picker and reads its ticked rows into a
' comma-separated code list. That list, the dates and the form go into the next DispRecord row and
' into bankreport, and the new stack depth and record array come back through retval11.
#Region "REFERENCES"
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Imports VB6 = Microsoft.VisualBasic
#End Region
Partial Public Class EvneVex

#Region "MODULE VARIABLES"

#End Region

#Region "Main Procedure"
    Function bankreport_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Any runtime error moves on to the next statement, so a failed open or query leaves later
        ' steps running with whatever values are already set.
        On Error Resume Next
        Dim clsPmsErrorLog As clsPmsErrorLog
        Dim cn As Connection

        clsPmsErrorLog = New clsPmsErrorLog

        cn = New Connection
        cn.Open(constring)

        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""

        myform.text = ""

        ' cdt1 and cdt2 are not declared in this method; they hold the working range for the rest
        ' of it.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then

            Dim rsdate As Recordset
            Dim sStr As String
            Dim BackDate As Date
            rsdate = New Recordset
            sStr = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(sStr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A date that fails IsDate or equals the bare time 12:00:00 AM counts as unset, and
            ' the company's yearfrom and yearto then supply the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                cdt1 = rsdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = rsdate.Fields("yearto").Value
                cdt1.AddDays(1)

                BackDate = rsdate.Fields("yearfrom").Value

                cdt1.AddDays(-1)

            Else

                cdt1 = cddt1
                cdt2 = cddt2

            End If

            rsdate.Close()

            ' A dialog result of 5 cancels the whole report, and the connection is closed before
            ' leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If

        Else
            ' Here the dialog is shown only when a date is unset; otherwise the passed range is
            ' used as it is.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim StrUCdt1 As String
        Dim StrUCdt2 As String

        ' bankreport and the stack record both receive these fixed MM/dd/yyyy strings rather than
        ' the Date values.
        StrUCdt1 = Format(cdt1, "MM/dd/yyyy")
        StrUCdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim mLeftStr As String
        Dim mLeftCaption As String
        Dim mLeftWidth As String
        Dim mLeftMaskOnCode As String

        Dim PartyCode As String
        Dim spartycode As Integer


        mLeftStr = "SELECT  party.pname AS PNAME, party.pcode AS PCODE FROM party where party.accounttype=1 ORDER BY PNAME"
        mLeftCaption = "PARTY NAME, PCODE"
        mLeftWidth = "3500,1500"
        mLeftMaskOnCode = "1,1"

        Dim WhereClause As String
        WhereClause = "Select Party Wise Report"


        Sk_LoadCusparty(mLeftStr, 0, mLeftCaption, mLeftWidth, mLeftMaskOnCode, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, WhereClause, "", "", False)

        If (IsNothing(Sk_FrmCusparty.Label23) = False) Then
            Sk_FrmCusparty.Label23.Visible = False
        End If
        If (IsNothing(Sk_FrmCusparty.Label24) = False) Then
            Sk_FrmCusparty.Label24.Visible = False
        End If
        Sk_FrmCusparty.Height = 9360

        ' Ticking reject in the picker ends the method without running the report.
        If Sk_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        Dim y As Integer
        Dim selcnt As Integer

        selcnt = 0

        ' A grid holding only its header row means no parties were listed, so there is nothing to
        ' report.
        If Sk_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        For y = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1

            ' Column 1 holds the tick flag and column 3 the party code; ticked codes are joined
            ' with commas, so codes A1 then B2 give A1,B2.
            If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 1) = 1 Then

                If PartyCode = "" Then
                    PartyCode = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 3)
                Else
                    PartyCode = PartyCode & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 3)
                End If

                spartycode = spartycode + 1

                selcnt = selcnt + 1

            End If
        Next y

        ' With nothing ticked, every listed party is taken, so an empty selection means all
        ' parties.
        If selcnt = 0 Then
            For y = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
                If PartyCode = "" Then
                    PartyCode = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 3)
                Else
                    PartyCode = PartyCode & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(y, 3)
                End If
                spartycode = spartycode + 1
            Next y
        End If

        Sk_FrmCusparty.Close()

        cn.Close()

        ' This catches a picker whose code column yielded nothing.
        If PartyCode = "" Then
            Exit Function
        End If

        ' DispStack is ByVal, so the incremented depth reaches the caller only through retval11,
        ' while the row written into the DispRecord array is visible to the caller directly.
        ' Column 0 joins the title, PMS and 5 with pipes.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Bank Copy Report [Party Wise]" & "|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = StrUCdt1
        DispRecord(DispStack, 4) = StrUCdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = PartyCode

        Call bankreport(myform, constring, StrUCdt1, StrUCdt2, cdt1, cdt2, PartyCode, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        ' retval11 is not declared here; key 1 carries the new depth and key 2 the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11
    End Function
#End Region
End Class
