' Builds a party- and product-wise replacement in/out report for a form, after the user picks a
' date range and parties and products. It works out the dates from the arguments, the company year
' or a date dialog. It then loads a two-list selection form of parties with replacement-in entries
' in that range and of products, and joins the chosen codes into comma lists. It pushes the chosen
' settings onto the display stack, calls Sk_RplInOutReport_071009 to fill the form, and returns
' retval11 holding the stack index and array.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
    Function Sk_RplInOutReport_071009_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' With On Error Resume Next, any failing step (connection, query, form access) is skipped
        ' and the code goes on, so later steps may run on empty values.
        On Error Resume Next
        Dim UcPartyFlag As Integer
        Dim ucparty As String
        Dim adoout As ADODB.Recordset
        Dim ucfrom As Date
        Dim ucto As Date
        Dim ucfrom1 As Date
        Dim ucto1 As Date
        Dim ucdate1 As String
        Dim ucdate2 As String
        Dim ucsrvname, ucsrvpwd, ucdbname, ucdbpwd As String
        Dim e As Object

        Dim generrlog As New clsPmsErrorLog

        Dim uccon As New ADODB.Connection
        uccon.Open(constring)

        ' Clears the target grid, label and caption before any selection is made, so a cancelled
        ' run leaves the form blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2


        If UseReportDateUniv = False Then
            Dim ucur As ADODB.Recordset
            ucur = New ADODB.Recordset
            ucparty = "SELECT yearfrom, yearto,prefix From company"
            ucur.Open(ucparty, uccon, CursorTypeEnum.adOpenStatic)

            ' A date equal to "12:00:00 AM" is treated as not given. In that case cdt1 and cdt2
            ' come from yearfrom and yearto in the first company row.
            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = CType(ucur("yearfrom").Value, Date)
                cdt1.AddDays(-1)
                cdt2 = CType(ucur("yearto").Value, Date)
                cdt1.AddDays(1)
                ucfrom = CType(ucur("yearfrom").Value, Date)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            ucur.Close()
            ' The date dialog runs in this branch even when the dates were given. A return of 5
            ' closes the connection and ends the function with no value.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                uccon.Close()
                Exit Function
            End If
        Else

            ' Here the dialog is shown only when a date is missing or equals the midnight string.
            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    uccon.Close()
                    Exit Function
                End If

            End If
        End If


        ' The dates are formatted month first because they are placed inside # date literals in
        ' the party query below.
        ucdate1 = Format(cdt1, "MM/dd/yyyy")
        ucdate2 = Format(cdt2, "MM/dd/yyyy")

        Dim uccheckcount As Integer

        cddt1 = cdt1
        cddt2 = cdt2

        ' The RIGHT JOIN lists a party once for each matching replacein row. Only account types 1
        ' and 2 with a CREDITDATE inside the range are included.
        ucparty = "SELECT  party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN replacein ON replacein.pcode=party.pcode WHERE party.accounttype IN(1,2)AND replacein.CREDITDATE between # " & ucdate1 & "# and # " & ucdate2 & "#  " & " ORDER BY PNAME"
        Dim ucparty1 As String = "PARTY NAME, PCODE"
        Dim ucparty2 As String = "3500,1500"
        Dim ucparty3 As String = "1,1"
        ' The product list ignores the date range and lists each product found in replaceindetail
        ' once.
        Dim ucparty4 As String = "SELECT DISTINCT product.pname, product.pno1 FROM (product RIGHT JOIN replaceindetail ON replaceindetail.pno1=product.pno1) ORDER BY pname"
        Dim ucparty5 As String = "PRODUCT NAME, PNO1"
        Dim ucparty6 As String = "3500,1500"
        Dim ucparty7 As String = "1,1"
        Dim uccaption As String = "Select Party / Product Wise Qty Report"

        SK_ModCusparty.Sk_LoadCusparty(ucparty, 0, ucparty1, ucparty2, ucparty3, 1, uccon, 0, "CHARGE PER QTY", "", ucparty4, 0, ucparty5, ucparty6, ucparty7, 1, uccon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, uccaption, "", "", False)

        ' A ticked reject box on the selection form means the user cancelled, so the form and
        ' connection are closed with no report.
        If SK_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_ModCusparty.SK_FrmCusparty.Close()
            uccon.Close()
            Exit Function
        End If

        Dim accno As Integer
        Dim q As Integer
        Dim i As Integer
        Dim codename, prodname As String
        Dim totalrows As Double
        Dim cccount As Integer
        Dim acccount, accno1 As Integer

        accno = 0
        ' A grid with a single row has only its header, meaning no parties to choose, so the
        ' function stops.
        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_ModCusparty.SK_FrmCusparty.Close()
            uccon.Close()
            Exit Function
        End If
        ' A row counts as chosen when column 1 holds 1, and its code is read from column 3. For
        ' example, chosen rows with codes P1 and P7 give codename "P1,P7".
        For q = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 1) = 1 Then
                If codename = "" Then
                    codename = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 3)
                Else
                    codename = codename & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 3)
                End If
                accno1 = accno1 + 1
                accno = accno + 1
            End If
        Next
        ' When no party row is chosen, every listed party goes into codename.
        If accno = 0 Then
            For q = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If codename = "" Then
                    codename = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 3)
                Else
                    codename = codename & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 3)
                End If
                accno1 = accno1 + 1
            Next
        End If
        ' accno is reset so it counts only chosen product rows, while accno1 keeps adding across
        ' both grids.
        accno = 0
        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            SK_ModCusparty.SK_FrmCusparty.Close()
            uccon.Close()
            Exit Function
        End If
        For q = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(q, 1) = 1 Then
                If prodname = "" Then
                    prodname = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(q, 3)
                Else
                    prodname = prodname & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(q, 3)
                End If
                accno1 = accno1 + 1
                accno = accno + 1
            End If
        Next
        If accno = 0 Then
            For q = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If prodname = "" Then
                    prodname = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(q, 3)
                Else
                    prodname = prodname & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(q, 3)
                End If
                accno1 = accno1 + 1
            Next
        End If
        ' An empty product list ends the function before Text1 is read and before the form and
        ' connection are closed.
        If prodname = "" Then
            Exit Function
        End If
        ' Val turns Text1 into a number, giving 0 when the text is empty or not numeric.
        totalrows = Val(SK_ModCusparty.SK_FrmCusparty.Text1.Text)
        SK_ModCusparty.SK_FrmCusparty.Close()
        uccon.Close()

        If codename = "" Then
            Exit Function
        End If
        ' The next stack slot records a tag carrying LetterFormat, the form, the connection
        ' string, both date forms and the selections, so the same report can be run again from
        ' DispRecord.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Party Wise Rpl-In/Out|PMS|" & LetterFormat
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = ucdate1
        DispRecord(DispStack, 4) = ucdate2
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = codename
        DispRecord(DispStack, 8) = prodname
        DispRecord(DispStack, 9) = totalrows

        Call Sk_RplInOutReport_071009(myform, constring, ucdate1, ucdate2, cdt1, cdt2, codename, prodname, totalrows, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 gets the new stack index under key "1" and the array under key "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
