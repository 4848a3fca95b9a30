' Runs the party-wise debit register report: it opens an ADODB connection and settles the date
' range from the arguments, the company year or a date dialog. It then shows the party picker and
' reads back the chosen parties, status codes and two option flags. Finally it logs those values
' in the next display-stack slot, calls Sk_PartyProdDebitRegister_NOV2009 and returns the shared
' retval11. The class-level cdt1, cdt2 and retval11 carry state across these steps, and the picker
' form must be read before it is closed.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Partial Public Class EvneVex 
    
    Public Function Sk_PartyProdDebitRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With this handler any failing statement is skipped and execution carries on at the next
        ' line, so a failed open or query does not stop the function.
        On Error Resume Next
        Dim k As Object
        Dim objError As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim rssk As ADODB.Recordset
        Dim strsk As String
        cn.Open(constring)

        ' Empties the caller's grid, label and caption before a new report fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        ' Class-level cdt1 and cdt2, not the parameters, feed every later step and the report
        ' call.
        cdt1 = cddt1
        cdt2 = cddt2


        Dim tdate1 As Date
        If UseReportDateUniv = False Then
            Dim rsCO As ADODB.Recordset
            rsCO = New ADODB.Recordset
            strsk = "SELECT yearfrom, yearto,prefix From company"
            rsCO.Open(strsk, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A date equal to "12:00:00 AM" is the default Date value and counts as unset. Only
            ' then does the range fall back to the company's yearfrom and yearto, and only this
            ' branch gives tdate1 a value; otherwise it stays the default Date.
            If IsDate(cdt1) = False Or cdt1 = ("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = ("12:00:00 AM") Then
                cdt1 = rsCO("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCO("yearto").Value
                cdt1.AddDays(+1)
                tdate1 = rsCO("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCO.Close()
            ' When the dialog returns 5, the connection is closed and the function returns without
            ' a result.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' With the universal report date, the dialog is shown only when a date is missing.
            If (IsDate(cdt1) = False Or cdt1 = ("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = ("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If

        End If

        Dim mydate1 As String
        Dim mydate2 As String
        ' Dates become month-first text, e.g. 31 March 2010 gives "03/31/2010".
        mydate1 = Format(cdt1, "MM/dd/yyyy")
        mydate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim strpa As String
        Dim S2 As String
        Dim strrem As String
        Dim prdname As String
        Dim puterv As String
        Dim fldid As String
        Dim h1 As String
        Dim h2 As String
        Dim str99 As String
        Dim acnt As String
        Dim str96 As String
        Dim I As Integer
        Dim J As Integer
        Dim k1 As Integer
        Dim sr2 As Integer
        Dim puk As String
        Dim pulk As String

        ' The picker lists each party name that has debit rows and account type 2, sorted by name.
        str99 = "SELECT DISTINCT Party.Pname AS Party FROM debit INNER JOIN Party ON debit.Pcode = Party.Pcode WHERE party.accounttype=2 ORDER BY pname"
        prdname = "COMPANY NAME"
        puterv = "3000"
        str96 = "1"
        strrem = "EXPIRY, BREAKAGE,|SL|PRICE DIFF,PUR RETURN"
        fldid = "STATUS"
        h1 = "3000"
        h2 = "1"
        acnt = "INCLUDE PUR RETURN, INCLUDE TIN RETURN"

        str96 = "Select Invoice Type Company Wise"

        Call Sk_LoadCusparty(str99, 0, prdname, h1, h2, 1, cn, 0, "", "", strrem, 1, fldid, h1, h2, 1, cn, acnt, 1, fldid, h1, h2, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, str96, "", "", False)
        ' When the picker's reject box is ticked, the function ends without running the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        ' A single row is only the header, so there are no parties to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        Else
            ' Party names in column 2 of the ticked rows are joined as quoted SQL literals with
            ' apostrophes doubled. For example, ticking A and O'Neil gives 'A','O''Neil'.
            For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 1) = 1 Then
                    If puk = "" Then
                        puk = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") & "'"
                    Else
                        puk = puk & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") & "'"
                    End If
                    sr2 = sr2 + 1
                    k1 = k1 + 1
                End If
            Next

            ' When nothing is ticked, every listed party is included.
            If k1 = 0 Then
                For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If puk = "" Then
                        puk = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") & "'"
                    Else
                        puk = puk & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") & "'"
                    End If
                    sr2 = sr2 + 1
                Next

            End If

            k1 = 0

            Dim STatus As String

            STatus = ""

            ' Rows 1 to 4 of the second grid map to the codes E, B, P and F. Ticking rows 1 and 3
            ' gives 'E','P', and ticking none gives all four codes.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                STatus = "'E'"
            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                If STatus = "" Then
                    STatus = "'B'"
                Else
                    STatus = STatus & "," & "'B'"
                End If


            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                If STatus = "" Then

                    STatus = "'P'"
                Else

                    STatus = STatus & "," & "'P'"
                End If

            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
                If STatus = "" Then

                    STatus = "'F'"
                Else

                    STatus = STatus & "," & "'F'"
                End If

            End If

            If STatus = "" Then
                STatus = "'E','B','P','F'"
            End If
            Dim Pstatus As String
            Pstatus = STatus

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                I = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                J = 1
            End If

            ' All three picker grids have been read at this point, so the form can be closed.
            SK_FrmCusparty.Close()

            ' Slot DispStack of DispRecord records the title line and each argument passed to the
            ' report call below, indexed 0 to 12 in the call's order.
            DispStack = DispStack + 1

            S2 = "Company/Product Wise Debit Register|PMS|" & 5
            DispRecord(DispStack, 0) = S2
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = mydate1
            DispRecord(DispStack, 4) = mydate2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = puk
            DispRecord(DispStack, 8) = pulk
            DispRecord(DispStack, 9) = Pstatus
            DispRecord(DispStack, 10) = CStr(I)
            DispRecord(DispStack, 11) = CStr(J)
            DispRecord(DispStack, 12) = CStr(tdate1)

            Call Sk_PartyProdDebitRegister_NOV2009(myform, constring, mydate1, mydate2, cdt1, cdt2, puk, pulk, Pstatus, I, J, tdate1, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' The stack index and the record array go into class-level retval11, which becomes the
            ' return value; DispStack itself is passed ByVal, so its new value reaches the caller
            ' only this way.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            Return retval11
        End If

    End Function

End Class
