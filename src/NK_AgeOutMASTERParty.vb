' Reads the age limits from the parameter table and builds the grid heading. It then walks one
' query of unpaid bills joined to the master ledgers, adding each bill's balance to its party's
' row and age column, and appends a total row at the end. Rows are keyed by master number and
' party code, and the query's sort keeps a party's bills together.
Partial Public Class EvneVex

    ' AGE OUTSTANDING MASTER PARTY WISE: for the master ledgers PartyCodes (mledger sno list) the
    ' unpaid sale and transfer-out bills of their parties up to ToDateC, one row a party with
    ' the balance split by age (days before cdt2) into the slabs of the parameter table
    ' (outstandingage1..3); m (age-slab setting) 0 keeps those slabs. FirstMainYear is the year
    ' start shown in the heading.
    Public Sub NK_AgeOutMASTERParty(ByVal myForm As Object, ByVal constring As String, ByVal FromDateC As String, ByVal ToDateC As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal PartyCodes As String, ByVal m As Integer, ByVal FirstMainYear As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim a1, a2, a3 As Integer
        ' Only the first row of the parameter table supplies the three limits.
        rs.Open("select outstandingage1, outstandingage2, outstandingage3 from parameter", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        a1 = Val(rs.Fields("outstandingage1").Value & "") : a2 = Val(rs.Fields("outstandingage2").Value & "") : a3 = Val(rs.Fields("outstandingage3").Value & "")
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        ' Each limit is forced above the one before it, 30 days apart when missing or out of
        ' order. With all three 0 the slabs become 0-30, 31-60, 61-90 and above 90. With 45, 40
        ' and 100 they become 45, 75 and 100.
        If a1 <= 0 Then a1 = 30
        If a2 <= a1 Then a2 = a1 + 30
        If a3 <= a2 Then a3 = a2 + 30
        ' The headings use the adjusted limits, so each column's text matches the slab test
        ' applied to the bills.
        Dim heads() As String = {"MASTER NO", "PARTY NAME", "CITY", "BALANCE", "0-" & a1, (a1 + 1) & "-" & a2, (a2 + 1) & "-" & a3, "ABOVE " & a3}
        myForm.Text = "AGE OUTSTANDING MASTER PARTY WISE"
        ' The year start is shown only when FirstMainYear is after 1900, so a Date left at its
        ' default adds nothing.
        myForm.Label3.Text = "AGE OUTSTANDING MASTER PARTY WISE FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy") & IIf(Year(FirstMainYear) > 1900, " YEAR FROM: " & Format(FirstMainYear, "dd/MM/yyyy"), "")
        Dim c, r, k As Integer
        myForm.MSHFlexGrid1.Rows = 1
        myForm.MSHFlexGrid1.set_Cols(heads.Length)
        For c = 0 To heads.Length - 1
            myForm.MSHFlexGrid1.set_TextMatrix(0, c, heads(c))
            myForm.MSHFlexGrid1.set_ColWidth(c, IIf(c = 1, 3500, IIf(c = 2, 1800, 1300)))
            myForm.MSHFlexGrid1.set_ColAlignment(c, IIf(c < 3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
        Next
        ' tot is indexed by grid column, and only columns 3 to 7 are ever added to.
        Dim tot(7) As Double
        Dim key As String = ""
        Dim bal, age As Double
        rs = New ADODB.Recordset
        Dim td As Date = Rpt_MDY(ToDateC)
        Dim ms() As Object = Rpt_Items(PartyCodes)
        ' A bill is unpaid while paid < gross, and its balance is gross - paid. The inner joins
        ' give no row to a party without such a bill. td fills both date marks, followed by the
        ' master list.
        rs.Open(Rpt_CmdT(cn, "select mledger.sno, party.pname, party.city, party.pcode, t.dt, t.bal from (mledger inner join party on mledger.pcode=party.pcode) inner join (" &
            "select pcode, invdate as dt, gross-paid as bal from sale where paid<gross and invdate<=? union all " &
            "select pcode, invdate, gross-paid from transferout where paid<gross and invdate<=?) as t on t.pcode=party.pcode" &
            " where mledger.sno in (" & Rpt_Marks(ms) & ") order by mledger.sno, party.pname, party.pcode", td, td, ms), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            ' A new row starts whenever the master number or party code changes, so a party under
            ' two master ledgers gets two rows. Zero-filled cells let later additions read back a
            ' number.
            If key <> rs.Fields("sno").Value & "|" & rs.Fields("pcode").Value Then
                key = rs.Fields("sno").Value & "|" & rs.Fields("pcode").Value
                r = myForm.MSHFlexGrid1.Rows
                myForm.MSHFlexGrid1.Rows = r + 1
                myForm.MSHFlexGrid1.set_TextMatrix(r, 0, rs.Fields("sno").Value & "")
                myForm.MSHFlexGrid1.set_TextMatrix(r, 1, rs.Fields("pname").Value & "")
                myForm.MSHFlexGrid1.set_TextMatrix(r, 2, rs.Fields("city").Value & "")
                For c = 3 To 7
                    myForm.MSHFlexGrid1.set_TextMatrix(r, c, "0.00")
                Next
            End If
            bal = Val(rs.Fields("bal").Value & "")
            ' Age is counted in days from the bill date to cdt2, not to ToDateC.
            age = DateDiff(DateInterval.Day, CDate(rs.Fields("dt").Value), cdt2)
            ' With limits 30, 60 and 90, a bill 45 days old gives k = 5, the 31-60 column, and one
            ' 120 days old gives 7.
            k = IIf(age <= a1, 4, IIf(age <= a2, 5, IIf(age <= a3, 6, 7)))
            ' Each balance goes into both the BALANCE column and its slab column, and into the
            ' matching running totals.
            For Each c In New Integer() {3, k}
                ' The grid text is read back with Val and added to, so the grid itself holds the
                ' row's running sums.
                myForm.MSHFlexGrid1.set_TextMatrix(r, c, Format(Val(myForm.MSHFlexGrid1.get_TextMatrix(r, c)) + bal, "0.00"))
                tot(c) = tot(c) + bal
            Next
            rs.MoveNext()
        Loop
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        cn.Close()
        ' The heading is fixed and a total row is added only when at least one party row exists.
        If myForm.MSHFlexGrid1.Rows > 1 Then
            myForm.MSHFlexGrid1.FixedRows = 1
            Rpt_TotalRow(myForm, "TOTAL", ",3,4,5,6,7,", tot)
        End If
        WriteUserlog(myForm.Text, Mid(myForm.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
