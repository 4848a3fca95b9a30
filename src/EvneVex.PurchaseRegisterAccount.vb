' Builds a purchase register on the grid of the passed form, one row per purchase and/or posted
' transfer-in voucher in the chosen date range and one summary row at the end. Columns come from
' the party table: one sales column per party with accounttype 12, then DISC, then one tax column
' per party with accounttype 20, then freight, round-off and gross. Sales columns sum detail lines
' per tax plan account. Tax columns are computed line by line by chaining the taxplan rows of each
' line's taxper. All queries go through one ADODB connection, and errors are skipped silently
' rather than raised.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Math
Imports EvneVex.SK_ModGlobal

Partial Public Class EvneVex

	Public Sub PurchaseRegisterAccount(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal choicedate As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' Any failing statement, such as a query on a missing column or a field read on an
        ' unopened recordset, is skipped and execution continues with the next line, so a bad
        ' input yields a partly filled grid instead of an exception.
        On Error Resume Next

        Dim ObjErr As New clsPmsErrorLog
        Dim cn2 As New ADODB.Connection
        ' This single connection serves every query below and is only closed at the end of the
        ' routine.
        cn2.Open(constring)
        Dim RS As ADODB.Recordset
        RS = New ADODB.Recordset
        Dim rs1 As ADODB.Recordset
        rs1 = New ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        rs2 = New ADODB.Recordset
        Dim rs3 As ADODB.Recordset
        rs3 = New ADODB.Recordset

        Dim rs4 As ADODB.Recordset
        rs4 = New ADODB.Recordset
        Dim rs5 As ADODB.Recordset
        rs5 = New ADODB.Recordset
        Dim rs6 As ADODB.Recordset
        rs6 = New ADODB.Recordset
        Dim rs7 As ADODB.Recordset
        rs7 = New ADODB.Recordset
        Dim rs8 As ADODB.Recordset
        rs8 = New ADODB.Recordset
        Dim rs9 As ADODB.Recordset
        rs9 = New ADODB.Recordset

        myform.Show()
        ' The caption and the period text in Label3 are also what WriteUserlog records at the end.
        myform.Text = "|| Purchase Register Account (Special Report) ||"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Purchase Register Account From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy") & "   AS ON " & VB.Format(Today, "dd/MM/yy")

        With myform
            rs6 = New ADODB.Recordset
            rs6.Open("select * from purchase", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rs1 = New ADODB.Recordset
            rs1.Open("select * from party", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rs9 = New ADODB.Recordset
            rs9.Open("select * from taxplan", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rs3 = New ADODB.Recordset
            ' qq is the number of accounttype 20 parties, which becomes the number of tax columns
            ' and the upper bound of ar1, ar2 and ar3.
            rs3.Open("select count(*) as qq from party where accounttype=20", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Dim tstr2 As String
            Dim tstr3 As String
            rs = New ADODB.Recordset
            ' cdt1 and cdt2 are cut by character position, so their text form must be dd/MM/yyyy;
            ' Mid picks out month, day and year and rebuilds them as a #MM-dd-yyyy# literal for
            ' the field named by choicedate.
            rs.Open("select count(*) as tt from purchase where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#)", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            rs2 = New ADODB.Recordset
            ' ss is the number of accounttype 12 parties, one sales column each.
            rs2.Open("select count(*) as ss from party where accounttype=12", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            tstr2 = rs3.Fields("qq").Value
            tstr3 = rs2.Fields("ss").Value
            Dim tstr As String
            Dim ypol() As Object
            ReDim ypol(tstr2 + tstr3 + 11)

            rs3 = New ADODB.Recordset
            rs3.Open("select party.* from party where accounttype=20 order by pcode", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            rs2 = New ADODB.Recordset
            rs2.Open("select party.* from party where accounttype=12 order by pcode", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rs = New ADODB.Recordset
            ' P_RTYPE chooses the source: 1 reads purchases only, 2 reads transfer-ins only, and 3
            ' unions purchases with transfer-ins whose postinginaccount is true; all three sort by
            ' invoice date then invoice number.
            If P_RTYPE = 3 Then
                rs.Open("select roundedoff,sno,sdate,invno,invdate,pcode,total,gross,proddis,frieght,remarks,type,cashdiscount from purchase where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) union " & "(select roundedoff,sno,sdate,invno,invdate,pcode,total,gross,proddis,frieght,remarks,type,cashdiscount from transferin where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "# and postinginaccount=true)) order by invdate,invno", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ElseIf P_RTYPE = 1 Then
                rs.Open("select sno,sdate,invno,invdate,pcode,gross,total,proddis,frieght,remarks,roundedoff,type,cashdiscountamount from purchase where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) order by invdate,invno", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ElseIf P_RTYPE = 2 Then
                rs.Open("select sno,sdate,invno,invdate,pcode,gross,total,proddis,frieght,remarks,roundedoff,type,cashdiscountamount from transferin where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) order by invdate,invno", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Else
                ' With any other P_RTYPE no voucher query is opened, so the grid ends up with
                ' headers and an empty totals row.
                MsgBox("No Selection... !!!")
            End If

            If rs.RecordCount > 0 Then
                rs.MoveFirst()
            End If

            Dim k As Integer
            Dim tnn As Long
            Dim tstr1 As String
            Dim pp As Integer
            Dim ar() As Object
            Dim ar1() As Object
            Dim ar2() As Object
            Dim ar3() As Object
            Dim rstr As String
            Dim ttt As Integer
            Dim s As Integer

            Dim k1 As Double
            Dim k2 As Double
            Dim k3 As Double
            Dim k4 As Double
            Dim k5 As Double
            Dim k6 As Double
            Dim kk As Double
            Dim k7 As Double

            Dim k8 As Double
            Dim qq As Integer
            Dim tstr10 As Integer
            Dim tstr11 As Integer
            ' ttt is a 1-based cursor into ypol while headers are laid out; its final value is the
            ' grid's column count.
            ttt = 1

            'fill top protion heading of flex 
            ypol(ttt) = "INVNO"
            ttt = ttt + 1
            ypol(ttt) = "INVDATE"
            ttt = ttt + 1
            ypol(ttt) = "REC NO"
            ttt = ttt + 1
            ypol(ttt) = "REC DATE"
            ttt = ttt + 1
            ypol(ttt) = "PARTY NAME"
            ttt = ttt + 1
            ypol(ttt) = "CITY"
            Dim ss As Integer
            ss = 0
            'residual tax plan fixing of headers start
            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
                Do While Not rs2.EOF
                    ttt = ttt + 1

                    ypol(ttt) = rs2.Fields("pname").Value
                    rs2.MoveNext()
                    ss = ss + 1
                Loop
            End If
            ReDim ar(ss)
            ttt = ttt + 1
            ' DISC sits between the sales columns and the tax columns, at index 6 plus the number
            ' of sales columns.
            ypol(ttt) = "DISC"
            'residual tax plan fixing of headers start
            If rs3.RecordCount > 0 Then
                rs3.MoveFirst()
                Do While Not rs3.EOF
                    ttt = ttt + 1
                    ypol(ttt) = rs3.Fields("pname").Value
                    rs3.MoveNext()
                Loop
            End If

            ttt = ttt + 1
            ypol(ttt) = "FREIGHT/OTHER ADJ"
            ttt = ttt + 1
            ypol(ttt) = "ROUND OFF"

            ttt = ttt + 1
            ypol(ttt) = "GROSS"


            'residual tax plan fixing
            ReDim ar3(CInt(tstr2))
            ' ar1 holds one voucher's tax per accounttype 20 party and is reset for each voucher;
            ' ar2 accumulates the same amounts over all vouchers for the totals row; both are used
            ' from index 1.
            ReDim ar1(CInt(tstr2))
            ReDim ar2(CInt(tstr2))
            .MSHFlexGrid1.WordWrap = True
            .MSHFlexGrid1.Rows = 3
            ' Example: with 2 sales parties and 3 tax parties, ttt is 6 + 2 + 1 + 3 + 3 = 15,
            ' giving columns 0 to 14.
            .MSHFlexGrid1.set_Cols(ttt)
            .MSHFlexGrid1.Fixedrows = 1

            .MSHFlexGrid1.set_ColWidth(0, 1200)
            .MSHFlexGrid1.set_ColWidth(1, 1300)
            .MSHFlexGrid1.set_ColWidth(2, 1100)
            .MSHFlexGrid1.set_ColWidth(3, 1100)
            .MSHFlexGrid1.set_ColWidth(4, 2500)
            .MSHFlexGrid1.set_ColWidth(5, 1200)
            ' Alignment 1 is left-centre and 7 is right-centre, so the six descriptive columns are
            ' left aligned and every amount column from 6 onward is right aligned at 1500 twips.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)

            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)

            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)

            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)

            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 1)

            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 1)

            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 7)

            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(7, 7)

            For s = 6 To ttt - 1
                .MSHFlexGrid1.set_ColWidth(s, 1500)
                .MSHFlexGrid1.set_ColAlignment(s, 7)
                .MSHFlexGrid1.set_ColAlignmentfixed(s, 7)
            Next


            For s = 0 To ttt - 1
                ' ypol starts at 1 while grid columns start at 0, hence the s + 1 offset.
                .MSHFlexGrid1.set_TextMatrix(0, s, ypol(s + 1))
            Next


            ' From here ttt is reused as the grid row being filled, starting at 1 below the fixed
            ' header row; k1, k6 and k7 collect round-off, gross and freight totals.
            ttt = 1
            s = 0
            k2 = 0
            k5 = 0
            k3 = 0
            k4 = 0
            k6 = 0
            kk = 0
            k1 = 0
            k7 = 0
            tstr10 = 0
            tstr11 = 0
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
            End If
            'fill table

            Do While Not rs.EOF
                ' The first record opens a progress display whose handle is k; on later records, a
                ' True result from pmsProcessStatus leaves the routine at once, without the totals
                ' row or any cleanup.
                pp = rs.AbsolutePosition
                tnn = pp
                tstr1 = "Purchase Register Account From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                If Val(tnn) = 1 Then
                    k = pmsSetProcess("Please Wait !!! Preparing Report.....", tstr1)
                Else
                    If pmsProcessStatus(k, "") Then Exit Sub
                End If
                rstr = "Gathering Information....."


                s = 1

                ' Reloads the tax party names into ar3 and zeroes ar1, so each voucher's tax
                ' columns start from nothing.
                If rs3.RecordCount > 0 Then
                    rs3.MoveFirst()
                    Do While Not rs3.EOF
                        ar3(s) = rs3.Fields("pname").Value
                        ar1(s) = 0
                        s = s + 1
                        rs3.MoveNext()
                    Loop
                End If

                ' Column 0 shows the voucher type and invoice number joined by a dash, column 2
                ' the receipt number sno, which also keys the detail queries.
                .MSHFlexGrid1.set_TextMatrix(ttt, 0, rs.Fields("type").Value + "-" + Microsoft.VisualBasic.LTrim(rs.Fields("invno").Value))
                tstr = rs.Fields("sno").Value

                .MSHFlexGrid1.set_TextMatrix(ttt, 1, VB.Format(rs.Fields("invdate").Value, "dd/MM/yy"))
                .MSHFlexGrid1.set_TextMatrix(ttt, 2, Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value))

                .MSHFlexGrid1.set_TextMatrix(ttt, 3, VB.Format(rs.Fields("sdate").Value, "dd/MM/yy"))

                'find party name
                tnn = rs.Fields("pcode").Value
                rs1 = Nothing
                rs1 = New ADODB.Recordset
                ' Parties are looked up again for every voucher; when pcode has no match, the name
                ' and city cells get blanks instead.
                rs1.Open("select * from party where party.pcode=" & tnn, cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If rs1.RecordCount > 0 Then

                    .MSHFlexGrid1.set_TextMatrix(ttt, 4, rs1.Fields("pname").Value)


                    .MSHFlexGrid1.set_TextMatrix(ttt, 5, VB.IIf(Not IsDBNull(rs1.Fields("city").Value), rs1.Fields("city").Value, ""))


                Else

                    .MSHFlexGrid1.set_TextMatrix(ttt, 4, "  ")

                    .MSHFlexGrid1.set_TextMatrix(ttt, 5, "  ")


                End If

                ' PUR vouchers read their lines from purchasedetail and all other types from
                ' transferindetail; apart from the table the two branches are the same.
                If rs.Fields("Type").Value = "PUR" Then
                    pp = 6

                    If rs2.RecordCount > 0 Then
                        rs2.MoveFirst()
                        s = 0
                        Do While Not rs2.EOF
                            tnn = rs2.Fields("pcode").Value
                            rs4 = New ADODB.Recordset
                            ' For one sales party, sums line total less line discount over this
                            ' voucher's lines whose taxper names a tax plan whose taxplanaccount
                            ' is that party's pcode.
                            rs4.Open("select sum(purchasedetail.total - purchasedetail.discountamount) as TSale from purchasedetail " & " where sno ='" + VB.Replace(LTrim(tstr), "'", "''") & "' and " & _
                                     "taxper in (select taxplan.taxname from taxplan where taxplanaccount = " + LTrim(Str(tnn)) + ") ", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                            ' A NULL sum means no line uses that party's plans, so the cell is
                            ' left blank and ar is unchanged.
                            If Not IsDBNull(rs4.Fields("tsale").Value) Then

                                .MSHFlexGrid1.set_TextMatrix(ttt, pp, VB.Format(rs4.Fields("tsale").Value, "########0.00"))

                                ar(s) = ar(s) + rs4.Fields("tsale").Value

                            End If
                            s = s + 1
                            pp = pp + 1
                            rs2.MoveNext()
                        Loop
                    End If

                Else
                    pp = 6
                    If rs2.RecordCount > 0 Then
                        rs2.MoveFirst()
                        s = 0
                        Do While Not rs2.EOF
                            tnn = rs2.Fields("pcode").Value
                            rs4 = New ADODB.Recordset
                            rs4.Open("select sum(transferindetail.total - transferindetail.discountamount) as TSale from transferindetail " & " where sno ='" + VB.Replace(LTrim(tstr), "'", "''") & "' and" & _
                                   " taxper in (select taxplan.taxname from taxplan where taxplanaccount = " + LTrim(Str(tnn)) + ") ", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                            If Not IsDBNull(rs4.Fields("tsale").Value) Then

                                .MSHFlexGrid1.set_TextMatrix(ttt, pp, VB.Format(rs4.Fields("tsale").Value, "########0.00"))

                                ar(s) = ar(s) + rs4.Fields("tsale").Value

                            End If
                            s = s + 1
                            pp = pp + 1
                            rs2.MoveNext()
                        Loop
                    End If
                End If

                ' actualrate is overridden per line as actualrate times qtybilled, giving an
                ' extended amount that can replace the line total as the tax base.
                rs7 = New ADODB.Recordset
                If rs.Fields("type").Value = "PUR" Then
                    rs7.Open("select purchasedetail.*,(purchasedetail.actualrate*purchasedetail.qtybilled) as actualrate" + " from purchasedetail where sno ='" + VB.Replace(LTrim(RTrim(tstr)), "'", "''") + "'", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                Else
                    rs7.Open("select transferindetail.*,(transferindetail.actualrate*transferindetail.qtybilled) as actualrate" + " from transferindetail where sno ='" + VB.Replace(LTrim(RTrim(tstr)), "'", "''") + "'", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                End If
                If rs7.RecordCount > 0 Then
                    rs7.MoveFirst()
                End If
                Do While Not rs7.EOF
                    ' k2 is the tax base, k4 the line discount and k5 the tax accumulated so far
                    ' on this line.
                    k2 = rs7.Fields("total").Value
                    k4 = rs7.Fields("discountamount").Value
                    k5 = 0
                    tstr1 = rs7.Fields("taxper").Value
                    rs8 = New ADODB.Recordset
                    rs8.Open("select taxplan.* from taxplan where taxname ='" + VB.Replace(LTrim(RTrim(tstr1)), "'", "''") + "' order by orderby", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    ' When the extended rate is positive and any taxplan row for this taxper has
                    ' schemewisetaxplan above zero, the extended rate replaces the line total as
                    ' the base.
                    If rs7.Fields("actualrate").Value > 0 Then
                        Dim mGrosschk As Boolean = False
                        Do While Not rs8.EOF

                            If rs8.Fields("schemewisetaxplan").Value > 0 Then
                                mGrosschk = True
                                Exit Do
                            End If

                            rs8.MoveNext()
                        Loop
                        If mGrosschk = True Then
                            k2 = rs7.Fields("actualrate").Value
                        End If
                    End If
                    If rs8.RecordCount > 0 Then
                        rs8.MoveFirst()
                    End If
                    ' The rows of a tax plan run in orderby sequence, and each row's tax k3 is
                    ' added to k5 before the next row, so later rows can charge on earlier taxes.
                    k3 = 0
                    Do While Not rs8.EOF

                        'first loop tax

                        k5 = k5 + k3
                        If Val(rs8.Fields("percent").Value) > 0 Then
                            ' taxsur 1 takes the base plus earlier taxes; any other value takes
                            ' the earlier taxes alone, as a surcharge. afterbefore 1 then
                            ' subtracts the line discount before applying the percent.
                            If rs8.Fields("taxsur").Value = 1 Then
                                k8 = k2 + k5
                            Else
                                k8 = k5
                            End If
                            If rs8.Fields("afterbefore").Value = 1 Then
                                ' Example: total 1000, discount 100, a 5 percent row with taxsur 1
                                ' and afterbefore 1 gives 900 × 5 / 100 = 45. A following 10
                                ' percent row with taxsur 0 and afterbefore 0 gives 45 × 10 / 100
                                ' = 4.5.
                                k3 = ((k8 - k4) * rs8.Fields("percent").Value) / 100

                            Else
                                k3 = (((k8)) * rs8.Fields("percent").Value) / 100
                            End If
                            rs1 = Nothing
                            rs1 = New ADODB.Recordset
                            ' The row's account pcode is turned into a party name, and the tax
                            ' goes to whichever accounttype 20 party has the same trimmed name; if
                            ' none matches, the amount is not shown anywhere.
                            rs1.Open("select * from party where party.pcode=" & rs8.Fields("account").Value, cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                            s = 0
                            s = 1
                            If rs3.RecordCount > 0 Then
                                rs3.MoveFirst()
                            End If
                            Do While Not rs3.EOF
                                If Not rs1.EOF Then
                                    If Microsoft.VisualBasic.LTrim(RTrim(rs1.Fields("pname").Value)) = LTrim(RTrim(rs3.Fields("pname").Value)) Then
                                        ' The same amount goes into the voucher's cell total and
                                        ' into the running total for the summary row.
                                        ar1(s) = Val(ar1(s)) + Val(k3)
                                        ar2(s) = Val(ar2(s)) + Val(k3)

                                    End If
                                End If
                                s = s + 1
                                rs3.MoveNext()
                            Loop
                        End If
                        rs8.MoveNext()
                    Loop
                    rs7.MoveNext()
                Loop
                If Not IsNothing(rs8) Then
                    If rs8.State = 1 Then rs8.Close()
                    rs8 = Nothing
                End If

                If Not IsNothing(rs7) Then
                    If rs7.State = 1 Then rs7.Close()
                    rs7 = Nothing
                End If

                If rs3.RecordCount > 0 Then
                    rs3.MoveFirst()
                End If
                ' pp now points just past the last sales column, which is the DISC column; tax
                ' party s is written at qq + s, so the first one lands right after DISC.
                qq = pp

                ' The outer loop runs once per tax party, and each pass rewrites the same cells;
                ' when it ends, s is one past the last tax column, ready for freight.
                Do While Not rs3.EOF

                    s = 1
                    Do While s <= CDbl(tstr2)
                        If ar1(s) > 0 Then

                            .MSHFlexGrid1.set_TextMatrix(ttt, qq + s, VB.Format(Val(ar1(s)), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(ttt, qq + s, "0.00")
                        End If
                        s = s + 1
                    Loop
                    rs3.MoveNext()

                Loop


                ' Freight, round-off and gross follow the tax columns in that order and are added
                ' to k7, k1 and k6 for the totals row.
                .MSHFlexGrid1.set_TextMatrix(ttt, qq + s, VB.Format(rs.Fields("frieght").Value, "########0.00"))

                s = s + 1
                k7 = k7 + rs.Fields("frieght").Value


                .MSHFlexGrid1.set_TextMatrix(ttt, qq + s, VB.Format(rs.Fields("roundedoff").Value, "########0.00"))

                s = s + 1
                k1 = k1 + rs.Fields("roundedoff").Value

                .MSHFlexGrid1.set_TextMatrix(ttt, qq + s, VB.Format(rs.Fields("gross").Value, "########0.00"))

                k6 = k6 + rs.Fields("gross").Value

                rs.MoveNext()


                ' The grid grows one row per voucher, so it always has a spare row for the next
                ' record.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                ttt = ttt + 1

            Loop

            ' Two extra rows leave a blank line above the totals. Example: 4 vouchers leave ttt at
            ' 5, then 7, so the label reads TOTAL : 4, because ttt - 3 equals the voucher count.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
            ttt = ttt + 2

            .MSHFlexGrid1.Row = ttt
            .MSHFlexGrid1.Col = 1

            .MSHFlexGrid1.CellBackColor = color.Yellow

            .MSHFlexGrid1.set_TextMatrix(ttt, 1, "TOTAL : " & Microsoft.VisualBasic.LTrim(RTrim(Str(ttt - 3))))

            'fill for p wise sales total
            pp = 6

            'residual tax plan fixing for each checking
            If rs2.RecordCount > 0 Then
                ' Setting Row and Col before CellBackColor is how a single cell is coloured; here
                ' each sales total from ar goes under its column, starting at 6.
                rs2.MoveFirst()
                s = 0
                .MSHFlexGrid1.Row = ttt
                .MSHFlexGrid1.Col = pp
                .MSHFlexGrid1.CellBackColor = color.Yellow
                Do While Not rs2.EOF
                    tnn = rs2.Fields("pcode").Value

                    .MSHFlexGrid1.Row = ttt
                    .MSHFlexGrid1.Col = pp
                    .MSHFlexGrid1.CellBackColor = color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(ttt, pp, VB.Format(Val(ar(s)), "########0.00"))

                    s = s + 1
                    pp = pp + 1
                    rs2.MoveNext()
                Loop
            End If


            'residual tax plan fixing ends
            If rs3.RecordCount > 0 Then
                rs3.MoveFirst()
            End If
            s = 1


            ' Writes the accumulated tax totals from ar2 under the same qq + s columns used for
            ' the voucher rows.
            Do While Not rs3.EOF
                .MSHFlexGrid1.Row = ttt
                .MSHFlexGrid1.Col = qq + s
                .MSHFlexGrid1.CellBackColor = color.Yellow

                .MSHFlexGrid1.set_TextMatrix(ttt, qq + s, VB.Format(ar2(s), "########0.00"))

                rs3.MoveNext()
                s = s + 1
            Loop


            ' Recordsets still open are closed before the last three totals are written; only the
            ' grid is touched after this point.
            If Not IsNothing(rs6) Then
                If rs6.State = 1 Then rs6.Close()
                rs6 = Nothing
            End If
            If Not IsNothing(rs1) Then
                If rs1.State = 1 Then rs1.Close()
                rs1 = Nothing
            End If

            If Not IsNothing(rs9) Then
                If rs9.State = 1 Then rs9.Close()
                rs9 = Nothing
            End If

            If Not IsNothing(rs3) Then
                If rs3.State = 1 Then rs3.Close()
                rs3 = Nothing
            End If
            If Not IsNothing(RS) Then
                If RS.State = 1 Then RS.Close()
                RS = Nothing
            End If
            If Not IsNothing(rs2) Then
                If rs2.State = 1 Then rs2.Close()
                rs2 = Nothing
            End If
            ' s is again one past the last tax column, so freight, round-off and gross totals land
            ' under their headers.
            .MSHFlexGrid1.Row = ttt
            .MSHFlexGrid1.Col = qq + s

            .MSHFlexGrid1.CellBackColor = color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ttt, s + qq, VB.Format(k7, "########0.00"))


            s = s + 1
            .MSHFlexGrid1.Row = ttt
            .MSHFlexGrid1.Col = s + qq
            .MSHFlexGrid1.CellBackColor = color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ttt, s + qq, VB.Format(k1, "########0.00"))
            s = s + 1
            .MSHFlexGrid1.Row = ttt
            .MSHFlexGrid1.Col = s + qq
            .MSHFlexGrid1.CellBackColor = color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ttt, s + qq, VB.Format(k6, "########0.00"))

            ' Closes the progress display opened on the first record, then logs the caption and at
            ' most 200 characters of the period label for LoginOperator.
            pmsCloseProcess(k)
            WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
        End With
        ' The connection is closed only on this path; leaving early through the progress check
        ' skips it.
        cn2.Close()
        rs8 = Nothing
        rs9 = Nothing
        rs4 = Nothing
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        RS = Nothing
        rs5 = Nothing
        rs6 = Nothing
        rs7 = Nothing
        GC.Collect()

    End Sub

End Class
