' Produces the claim register report: it works out the report's date range, asks the user which
' parties and which settlement state to include, and then builds one SQL query over claims raised
' against purchases and against transfers-in. The range is kept in the class-level cdt1 and cdt2.
' If UseReportDateUniv is False and no usable dates were passed, the company's financial year is
' read first and the date dialog is then shown. Party choice goes through Sk_LoadCusparty, and the
' result is read back from the grids on SK_FrmCusparty. The finished query is handed to
' SK_ClaimRegister. The stack counter and DispRecord are returned in the shared retval11
' collection.
Option Strict Off
Option Explicit On
Imports System.Collections.Specialized
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

#Region "Claim Register Report"
    'retval for Sk_ClaimRegister..
    '--- Function for CLAIM REGISTER  EREPORT ---
    Public Function SK_ClaimRegister_Main(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped silently, so a failed open or query leaves later steps
        ' running on empty or stale values rather than stopping.
        On Error Resume Next
        Dim FunRetval, loopp

        Dim aError As clsPmsErrorLog
        aError = New clsPmsErrorLog

        Dim cn As Connection
        Dim strsql As String
        cn = New Connection
        cn.Open(constring)

        ' The target form's grid and captions are cleared before any dialog runs, so a cancelled
        ' run leaves the form blank.
        myForm.mshflexgrid1.rows = 0
        myForm.mshflexgrid1.cols = 0
        myForm.label3.text = ""
        myForm.text = ""

        ' cdt1 and cdt2 are class-level, so later code and SK_ClaimRegister see the range chosen
        ' here rather than the raw arguments.
        cdt1 = cddt1
        cdt2 = cddt2

        '-----------------REPORT DATE -----------------------------------------'
        Dim D1, D2 As String
        Dim yearFrom, yearTo As Date
        ' When UseReportDateUniv is False, the company table supplies the financial year. Its
        ' yearfrom and yearto replace the passed dates when either is not a date or equals
        ' midnight, which is what an unset Date shows as.
        If UseReportDateUniv = False Then
            Dim Rs As ADODB.Recordset
            Rs = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            Rs.Open(strsql, cn, CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = Rs.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Rs.Fields.Item("yearto").Value
                cdt1.AddDays(+1)
                yearFrom = Rs.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs.Close()
            ' Sk_CallDateDialog returning 5 ends the function with the connection closed and no
            ' value returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' With UseReportDateUniv True, the dialog only appears when a passed date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        ' MM/dd/yyyy is the order the #...# date literals in the queries below read. For example,
        ' 5 March 2024 becomes #03/05/2024#.
        D1 = Format(cdt1, "MM/dd/yyyy")
        D2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' If either date is still invalid, the function returns nothing.
        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        Dim HL1 As String, v1 As String, ptype As String, v4 As String, v3 As String, v5 As String, v6 As String, v7 As String, v8 As String
        Dim v9 As String, v10 As String, v11 As String, v12 As String, v16 As String
        Dim hl16 As String
        Dim AccountType As Integer
        Dim p3 As String, p4 As String, p5 As String
        Dim i As Long, H As Integer
        Dim pflag As Boolean

        ''''''For Unsettled''''''''
        Dim code As String, ch As Integer
        Dim f1query As String, f2query As String, FQuery As String
        ' These strings set up the party dialog. p5 offers ALL, SETTLED and UNSETTLED in the same
        ' order as the three MSHFlexGrid2 rows tested below.
        p3 = "3000,1000"
        p4 = "SELECT PARTY"
        p5 = "|SL|ALL,SETTLED,UNSETTLED"

        Dim v20 As String, p6 As String, v21 As String
        v20 = "SELECT TYPE"
        p6 = "3000"
        v21 = "Select Invoice Type Party Wise Report"

        '--------------------------------------------------------------------------------------'
        strsql = "Select pname,pcode From Party  where " & "party.accounttype = (2) order By pname"
        v1 = "1"
        Sk_LoadCusparty(strsql, 0, p4, p3, v1, 1, cn, 0, "", "", p5, 1, v20, p6, v1, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, v21, "", "", False)

        ' When cbCheckReject is checked, no report is built; the code falls through to closing the
        ' connection and returns nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

        Else
            ' A row count of -1 ends the function at once.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then Exit Function
            Dim occur As Integer = 0
            ' A single row is only the header, so there are no parties to report and the function
            ' closes and exits.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
            For loopp = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Column 1 holds 1 for a ticked party and column 2 its name. Each ticked name is
                ' quoted, with embedded quotes doubled, and joined by commas for the IN clause.
                ' For example, ticking O'Neil and Ace gives 'O''Neil','Ace'.
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopp, 1)) = 1 Then
                    If code = "" Then
                        code = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopp, 2), "'", "''") & "'"
                    Else
                        code = code & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopp, 2), "'", "''") & "'"
                    End If
                    ch = ch + 1
                    occur = occur + 1

                End If
            Next loopp
            ' If nothing was ticked, every listed party is included instead.
            If occur = 0 Then
                For loopp = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If code = "" Then
                        code = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopp, 2), "'", "''") & "'"
                    Else
                        code = code & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopp, 2), "'", "''") & "'"
                    End If
                    ch = ch + 1
                Next loopp
            End If

            ' The first ticked MSHFlexGrid2 row picks the filter: row 1 takes all claims, row 2
            ' only those with a Settleddate, and row 3 only those without one.
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 1 Then
                ' Each claim joins its detail lines, the purchase it was raised against (matched
                ' on type and serial), the product and the party. Sno is shown as type, a dash and
                ' the serial.
                f1query = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, purchase.invno As Invno, purchase.invdate As Invdate , " & _
                        "Purchase.Type + '-' + purchase.sno As Sno, purchase.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, " & _
                        "Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter " & _
                        "FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) " & _
                        "INNER JOIN purchase ON (Claim.Type = purchase.type) AND (Claim.PSno = purchase.sno)) " & _
                        "INNER JOIN product ON Claimdetail.Pno1 = product.pno1) " & _
                        "INNER JOIN party ON Claim.Pcode = party.pcode " & _
                        "Where Party.Pname In (" & code & ") And Claim.CLaimdate Between #" & D1 & "# And #" & D2 & "#"

                ' This is the same select over Transferin. The column list and aliases must stay
                ' identical to the purchase query so the two can be combined by UNION.
                f2query = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, Transferin.invno As Invno, Transferin.invdate As Invdate , " & _
                        "Transferin.Type + '-' + Transferin.sno As Sno, Transferin.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, " & _
                        "Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter " & _
                        "FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) " & _
                        "INNER JOIN Transferin ON (Claim.Type = Transferin.type) AND (Claim.PSno = Transferin.sno)) " & _
                        "INNER JOIN product ON Claimdetail.Pno1 = product.pno1) " & _
                        "INNER JOIN party ON Claim.Pcode = party.pcode " & _
                        "Where Party.Pname In (" & code & ") And Claim.CLaimdate Between #" & D1 & "# And #" & D2 & "#"
            ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1)) = 1 Then
                ' This is the same pair as the first branch, limited to settled claims.
                f1query = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, purchase.invno As Invno, purchase.invdate As Invdate , " & _
                       "Purchase.Type + '-' + purchase.sno As Sno, purchase.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, " & _
                       "Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter " & _
                       "FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) " & _
                       "INNER JOIN purchase ON (Claim.Type = purchase.type) AND (Claim.PSno = purchase.sno)) " & _
                       "INNER JOIN product ON Claimdetail.Pno1 = product.pno1) " & _
                       "INNER JOIN party ON Claim.Pcode = party.pcode " & _
                       "Where Party.Pname In (" & code & ") And Claim.CLaimdate Between #" & D1 & "# And #" & D2 & "# And Claim.Settleddate is Not Null"

                f2query = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, Transferin.invno As Invno, Transferin.invdate As Invdate , " & _
                        "Transferin.Type + '-' + Transferin.sno As Sno, Transferin.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, " & _
                        "Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter " & _
                        "FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) " & _
                        "INNER JOIN Transferin ON (Claim.Type = Transferin.type) AND (Claim.PSno = Transferin.sno)) " & _
                        "INNER JOIN product ON Claimdetail.Pno1 = product.pno1) " & _
                        "INNER JOIN party ON Claim.Pcode = party.pcode " & _
                        "Where Party.Pname In (" & code & ") And Claim.CLaimdate Between #" & D1 & "# And #" & D2 & "# And Claim.Settleddate is Not Null"
            ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1)) = 1 Then
                ' This is the same pair again, limited to claims with no settlement date.
                f1query = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, purchase.invno As Invno, purchase.invdate As Invdate , " & _
                       "Purchase.Type + '-' + purchase.sno As Sno, purchase.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, " & _
                       "Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter " & _
                       "FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) " & _
                       "INNER JOIN purchase ON (Claim.Type = purchase.type) AND (Claim.PSno = purchase.sno)) " & _
                       "INNER JOIN product ON Claimdetail.Pno1 = product.pno1) " & _
                       "INNER JOIN party ON Claim.Pcode = party.pcode " & _
                       "Where Party.Pname In (" & code & ") And Claim.CLaimdate Between #" & D1 & "# And #" & D2 & "# And Claim.Settleddate is Null"

                f2query = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, Transferin.invno As Invno, Transferin.invdate As Invdate , " & _
                        "Transferin.Type + '-' + Transferin.sno As Sno, Transferin.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, " & _
                        "Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter " & _
                        "FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) " & _
                        "INNER JOIN Transferin ON (Claim.Type = Transferin.type) AND (Claim.PSno = Transferin.sno)) " & _
                        "INNER JOIN product ON Claimdetail.Pno1 = product.pno1) " & _
                        "INNER JOIN party ON Claim.Pcode = party.pcode " & _
                        "Where Party.Pname In (" & code & ") And Claim.CLaimdate Between #" & D1 & "# And #" & D2 & "# And Claim.Settleddate is Null"
            End If

            ' UNION also drops duplicate rows. The Order By uses the output aliases, so it sorts
            ' the combined result by party, then claim date, then claim number.
            FQuery = f1query & " UNION " & f2query & " Order By Party,Claimdate,Claimno"


            ' DispStack is passed ByVal, so the caller only sees the new depth through retval11.
            ' Slots 0 to 8 of the new row hold the report label, form, connection string, both
            ' dates in each form, the query and the party list.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "OTHER REPORT CLAIM REGISTER|PMS|" & 3
            DispRecord(DispStack, 1) = myForm
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = D1
            DispRecord(DispStack, 6) = D2
            DispRecord(DispStack, 7) = FQuery
            DispRecord(DispStack, 8) = code

            ' SK_ClaimRegister receives the already resolved dates, query and party list, so it
            ' does none of the selection above.
            SK_ClaimRegister(myForm, constring, cdt1, cdt2, D1, D2, FQuery, code, LoginOperator)
            ' retval11 is shared and is cleared before reuse. Key "1" carries the stack depth and
            ' key "2" carries the DispRecord array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            SK_ClaimRegister_Main = retval11
            Exit Function
        End If
        ' Only the rejected-dialog path reaches here. It closes the connection and returns no
        ' value.
        cn.Close()

    End Function

#End Region

End Class
