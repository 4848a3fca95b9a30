' Builds the salesman manual receipt bills detail report. It opens a connection, clears the form's
' grid and caption, and settles the date range from the arguments, from the company year limits or
' from a date dialog. It then shows a party picker limited to account type 30 and turns the chosen
' rows, or every row when none is ticked, into a code list and a name filter. It records these
' parameters in DispRecord at the next stack slot, hands them to SK_MReceiptDetail_100710, and
' returns the stack position and the record array through retval11. The connection must stay open
' until the picker has loaded, and it is closed before the detail builder runs.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

    'Begin Date  10-07-2010
    'End Date  10-07-2010
    'Purpose  -  Salesman Manual BillsDetail


    Function SK_MReceiptDetail_100710_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With Resume Next, a failing query, grid access or conversion does not stop the run;
        ' execution moves on to the next statement.
        On Error Resume Next
        Dim CusParty As String
        Dim i2 As Object
        Dim rowcount1 As Integer
        Dim endrow As Integer
        Dim j As Object
        Dim Perror As New clsPmsErrorLog
        Dim Qstr As String
        Dim Sqlstr As String
        Dim cn As New ADODB.Connection
        Dim bperiod As String
        Dim C1 As String
        Dim marr As String
        Dim mtcl As String
        Dim CSmanname As String
        Dim select1 As String
        Dim ColS As String
        Dim RepS As String
        Dim Repsu As String
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        ' cdt1 and cdt2 are class-level fields, so the range chosen here is shared with other
        ' members of EvneVex.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsdt1 As ADODB.Recordset
            Dim currentyear As Date
            Dim Qstr1 As String
            rsdt1 = New ADODB.Recordset
            Qstr1 = "Select yearfrom, yearto,prefix From company"
            rsdt1.Open(Qstr1, cn, 3, -1)
            ' An unset Date equals midnight of its default day, so a comparison with "12:00:00 AM"
            ' treats an empty argument as missing and falls back to the company yearfrom and
            ' yearto values.
            If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM") Then
                cdt1 = rsdt1("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsdt1("yearto").Value
                cdt1.AddDays(1)
                currentyear = rsdt1("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsdt1.Close()
            ' When the date dialog returns 5, the report stops here and the connection is closed
            ' first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If

        End If
        Dim ir As Integer
        Dim cdt1toStr As String
        ' The range is passed on as MM/dd/yyyy text, for example 03/31/2010.
        cdt1toStr = Format(cdt1, "MM/dd/yyyy")
        Dim cdt2toStr As String
        cdt2toStr = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ColS = "Select Party.Pname,Party.Pcode,Party.accounttype From Party Where Party.accounttype = (30) Order By Party.Pname"
        RepS = "PARTY NAME,PCODE,ACCTYPE"
        Repsu = "3500,1,1"
        select1 = "1,1,1"
        Dim query As String
        Dim X1 As Integer
        Dim tmpparty As String
        Dim tmppcode As String
        tmppcode = ""
        tmpparty = ""


        Qstr = "Select Party Wise Report"

        Call Sk_LoadCusparty(ColS, 0, RepS, Repsu, select1, 1, cn, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Qstr, "", "", False)

        endrow = 2

        Dim K As Object
        ' A ticked reject box on the picker form cancels the report before any parameters are
        ' recorded.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        Dim K1 As Integer
        ' Column 1 equal to 1 marks a ticked row. Column 3 gives the code and column 2 the name.
        ' Names Smith and O'Brien yield "Party = 'Smith' Or Party = 'O''Brien'", because doubling
        ' the quote keeps the SQL literal intact.
        For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 1) = 1 Then
                If tmppcode = "" Then
                    tmppcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 3)
                Else
                    tmppcode = tmppcode & "," & Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 3))
                End If

                If tmpparty = "" Then
                    tmpparty = "Party = '" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 2), "'", "''") & "'"
                Else
                    tmpparty = tmpparty & " Or Party = '" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 2), "'", "''") & "'"
                End If
                If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 4)) = 20 Then
                    i2 = 5
                End If
                X1 = 1
            End If
        Next

        ' X1 stays 0 only if no row was ticked, and then every listed party is included.
        If X1 = 0 Then
            For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If tmppcode = "" Then
                    tmppcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 3)
                Else
                    tmppcode = tmppcode & "," & Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 3))
                End If

                If tmpparty = "" Then
                    tmpparty = "Party = '" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 2), "'", "''") & "'"
                Else
                    tmpparty = tmpparty & " Or Party = '" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 2), "'", "''") & "'"
                End If
                If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 4)) = 20 Then
                    i2 = 5
                End If
            Next
        End If


        cn.Close()
        ' DispStack is ByVal, so the incremented slot reaches the caller only through the returned
        ' collection under key "1". The array writes, however, reach the caller's DispRecord
        ' directly.
        DispStack = DispStack + 1
        ' Slot 0 holds the title, a tag and a number joined by "|". Slots 1 to 9 hold the
        ' parameters used by the call below.
        DispRecord(DispStack, 0) = "Salesman Manual Receipt Bills Detail" & "|" & "PMS" & "|" & CStr(8)
        DispRecord(DispStack, 1) = myform ' Pass the form Object
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt1toStr
        DispRecord(DispStack, 4) = cdt2toStr
        DispRecord(DispStack, 5) = tmppcode
        DispRecord(DispStack, 6) = tmpparty
        DispRecord(DispStack, 7) = ColS
        DispRecord(DispStack, 8) = CStr(cdt1)
        DispRecord(DispStack, 9) = CStr(cdt2)

        Call SK_MReceiptDetail_100710(myform, constring, cdt1toStr, cdt2toStr, tmppcode, tmpparty, ColS, 0)


        retval11.Add(CStr("1"), DispStack)
        retval11.Add(CStr("2"), DispRecord)
        Return retval11

    End Function
End Class
