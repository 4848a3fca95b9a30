' Prepares and runs the detailed RPL in/out register. It settles a report date range, lets the
' user pick parties, then passes the dates and the chosen parties to
' RG_RplInOutRegister_Detailsub. The dates are held in the shared cdt1/cdt2 fields, which both the
' date dialog and the sub can read. Each completed run adds an entry to DispRecord at DispStack+1
' and returns both in retval11. Cancelling the date dialog or the party picker closes the
' connection and returns Nothing.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex

    Function RG_RplInOutRegister_Detail(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer,
    ByVal DispRecord(,) As Object, ByVal LoginOperator As String) As Object
        ' Any runtime error skips to the next statement, so a failed query or grid call does not
        ' stop the function, and later steps use whatever values were left behind.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim LoginGout As String
        Dim Sdt1 As String
        Dim sdt2 As String

        Dim Costr As String
        Dim Strfld As String
        Dim WCp As String
        Dim csg As String

       
        Dim cnupdategrid As New ADODB.Connection
        cnupdategrid.Open(constring)

        ' Clears the caller's grid and captions before the new report fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        ' When the shared report dates are not used, a missing date or a midnight-only date falls
        ' back to the company's yearfrom/yearto, and the date dialog always appears. When they are
        ' used, the dialog appears only for a missing date.
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            LoginGout = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(LoginGout, cnupdategrid, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 ends the function, and the connection is closed first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnupdategrid.Close()
                Exit Function

            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnupdategrid.Close()
                    Exit Function
                End If
            End If
        End If
        ' For example, 5 April 2023 becomes 04/05/2023.
        sdt1 = Format(cdt1, "MM/dd/yyyy")
        sdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        LoginGout = "SELECT Pname,pcode,address1,city,state from party where accounttype=1"

        Costr = "PARTY,CODE,ADDRESS,CITY,STATE"
        WCp = "3000,1000,2500,1500,1000"
        csg = "1,1,1,1,1"
        Strfld = "Select Party Name"
        ' Opens the party picker over account type 1 parties. The three comma lists give headings,
        ' widths and a per-column setting for the five selected columns.
        Sk_LoadCusparty(LoginGout, 0, Costr, WCp, csg, 1, cnupdategrid, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Strfld, "", "", False)

        ' A ticked reject box cancels the report without filling the stack.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnupdategrid.Close()
            Exit Function
        End If

        Dim alflag As Integer = 0
        Dim Allp As String = ""
        Dim Rcnt As Integer
        Dim Rcls As Integer
        ' Row 0 is the header, so the scan starts at 1. A row counts as picked when column 1 holds
        ' 1, and its column 3 text is added to a comma list such as A01,B07.
        For Rcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rcnt, 1) = 1 Then
                If Allp = "" Then
                    Allp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rcnt, 3)
                Else
                    Allp = Allp & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rcnt, 3)
                End If
                alflag = 1
            End If

        Next
        '' If the user has not ticked "all" checkbox & does not select any row at all
        '' Then regard the cusparty form returning all the rows' pcode to be retrived in report
        If alflag = 0 Then
            ' alflag stays 0 on this path, so the sub can tell that no explicit choice was made
            ' even though Allp lists every row.
            For Rcls = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If Allp = "" Then
                    Allp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rcls, 3)
                Else
                    Allp = Allp & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rcls, 3)

                End If

            Next
        End If
        SK_FrmCusparty.Close()

        If cnupdategrid.State = 1 Then
            cnupdategrid.Close()
        End If
        ' The new entry stores the titled report tag, the form, the connection string, both dates
        ' as text and both MM/dd/yyyy strings.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Rpl In Out Register (Detail)|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = sdt1
        DispRecord(DispStack, 6) = sdt2
        RG_RplInOutRegister_Detailsub(myform, constring, cdt1, cdt2, sdt1, sdt2, alflag, Allp, LoginOperator)

        ' retval11 is cleared on each call. Key 1 holds the new stack depth and key 2 the array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class
