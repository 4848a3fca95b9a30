' Collects the inputs for a product-wise replace-out register and then runs it. The date range
' comes from the arguments, the company year, or Sk_CallDateDialog, and is kept in cdt1 and cdt2.
' Parties are picked through sk_loadcusparty and the SK_FrmCusparty grid. The inputs are pushed as
' a new entry on the DispRecord stack, and ProdwiseROutRegister is called. The stack position and
' array are returned through retval11, or Nothing if the user cancels.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    Public Function ProdwiseROutRegister_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' With this in force, any failing statement is skipped and execution continues at the next
        ' line.
        On Error Resume Next

        Dim myerror As New clsPmsErrorLog
        Dim Cn1 As New Connection
        Dim Rssettings1 As Recordset
        Dim sqlstr As String

        Cn1.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim cc1 As Date
        ' This is the default Date value, so comparing against it detects a date argument that was
        ' never set.
        cc1 = "12:00:00 AM"
        Dim retdate As Date
        Dim retstr As Integer
        Dim PartyName As String
        Dim ProductName As String
        Dim partynamearr As String
        Dim productnamearr As String
        Dim partycountflag As Integer
        Dim productcountflag As Integer
        retstr = 0
        PartyName = ""
        ProductName = ""
        partynamearr = ""
        productnamearr = ""
        partycountflag = 0
        productcountflag = 0

        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rssettings1 = New Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rssettings1.Open(sqlstr, cn1)
            ' If either date is unset, the company's yearfrom and yearto become the range and
            ' retdate takes yearfrom; otherwise the passed dates are kept.
            If IsDate(cdt1) = False Or cdt1 = cc1 Or IsDate(cdt2) = False Or cdt2 = cc1 Then
                cdt1 = rssettings1("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rssettings1("yearto").Value
                cdt1.AddDays(1)
                retdate = rssettings1("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssettings1.Close()

            ' A return of 5 from the date dialog is treated as a cancel and abandons the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                GoTo CloseFile
            End If
        Else
            ' With UseReportDateUniv, the dialog is shown only when a date is missing, so valid
            ' passed dates skip it entirely.
            If IsDate(cdt1) = False Or cdt1 = cc1 Or IsDate(cdt2) = False Or cdt2 = cc1 Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    GoTo CloseFile
                End If
            End If
        End If


        ' Despite their names, these two strings hold the start and end dates as MM/dd/yyyy text,
        ' and that is what ProdwiseROutRegister receives.
        partynamearr = Format(cdt1, "MM/dd/yyyy")
        productnamearr = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        Dim sqlcmd As String
        Dim extracolwidth As String
        Dim extracolalign As String
        Dim extracolmerge As String
        Dim extracolstring As String
        Dim extraformcaption As String
        ' The picker lists only parties with accounttype 1 or 2, sorted by name.
        sqlcmd = "select party.PNAME,PARTY.PCODE from party where accounttype=1 or accounttype=2 ORDER BY PNAME"
        extracolwidth = "5000,2000"
        extracolalign = "1,1"
        extracolmerge = "PARTY NAME, PCODE"
        extraformcaption = "Select Party Wise Report"

        Call sk_loadcusparty(sqlcmd, 0, extracolmerge, extracolwidth, extracolalign, 1, Cn1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, extraformcaption, "", "", False)

        ' A ticked reject box on the picker cancels the report.
        If SK_FrmCusparty.cbCheckReject.CheckState = 1 Then
            GoTo CloseFile


        End If


        Dim sss As Integer
        sss = 0
        Dim cnt As Long
        ' A grid with only its header row means no parties are listed, so there is nothing to
        ' report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            GoTo CloseFile
        End If
        ' Column 1 equal to 1 marks a ticked row, and column 3 of each ticked row is joined with
        ' commas; for example, ticked rows holding A and B give "A,B".
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 1) = 1 Then
                If PartyName = "" Then
                    PartyName = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)

                Else
                    PartyName = PartyName & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                End If
                partycountflag = partycountflag + 1
                sss = sss + 1

            End If
        Next
        ' If nothing was ticked, every listed party is used instead.
        If sss = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If PartyName = "" Then
                    PartyName = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)

                Else
                    PartyName = PartyName & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                End If
                partycountflag = partycountflag + 1

            Next
        End If
        SK_FrmCusparty.Close()
        Cn1.Close()


        ' DispStack is passed by value, so the new top index reaches the caller only through
        ' retval11 under key "1".
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Replace Out Product Wise Report|PMS|" & RptItem
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = partynamearr
        DispRecord(DispStack, 4) = productnamearr

        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = PartyName
        DispRecord(DispStack, 8) = ProductName
        DispRecord(DispStack, 9) = retdate


        ProdwiseROutRegister(myform, constring, partynamearr, productnamearr, cdt1, cdt2, PartyName, ProductName, retdate, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        ProdwiseROutRegister_main = retval11
        Exit Function
' Cancel paths arrive here with the connection still open; Nothing tells the caller no report was
' produced.
CloseFile:
        Cn1.Close()

        ProdwiseROutRegister_main = Nothing
        Exit Function

    End Function
End Class
