' Builds a collection register for the chosen dates, grouped by area and then by district, listing
' each receipt with its amount, payment mode, adjusted documents, narration and bank. Areas come
' from the comma list in P_TCOM. For each area its districts are read, and for each district the
' receipt lines dated within the range whose parties have accounttype 1. Every receipt row
' triggers further lookups by receipt number for the amount, the adjustments and the bank party.
' Three running sums drive the total rows: J2 per district, J1 per area and grandtotal overall. A
' total row appears only where a level has more than one child.
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are date strings placed between # marks in the queries, and cdt1 and cdt2
    ''' only feed the captions. P_TCOM starts as the comma list of area numbers and is overwritten
    ''' for each area below.
    ''' </summary>
    Public Sub NK_IncomeReportAREA(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim objerrorlog As New clsPmsErrorLog
        Dim DataCon1 As New ADODB.Connection
        DataCon1.Open(constring)
        ' CrName is filled from index 1, so header column G takes CrName(G + 1) and index 0 stays
        ' empty.
        Dim SerRecSet As New ADODB.Recordset, SerRecSet1 As New ADODB.Recordset, CrName(13) As String
        Dim CrRecSet As New ADODB.Recordset, I As Object, J As Object, K, O, S, G
        Dim frm As Object = myform
        I = 0
        J = 0
        ' letterformat 0 shows the form; any other value fills it while hidden.
        If letterformat = 0 Then
            myform.show()
        Else
            myform.hide()
        End If
        K = O + 4
        S = 11
        frm.Label3.Font = New Font(frm.Label3.Font.name.ToString, frm.Label3.Font.size, FontStyle.Bold)
        frm.Text = "Collection Report Area Wise"
        frm.Label3.Text = "Collection Report Area Wise From " & Format(cdt1, "long date") & " To : " & Format(cdt2, "long date")
        ' The grid starts with two rows and one fixed header, and k1 starts at 1, so the first
        ' written row is row 2 and row 1 stays blank. Every written row adds a grid row, which
        ' keeps one spare row available.
        frm.MSHFlexGrid1.Rows = 2
        frm.MSHFlexGrid1.set_Cols(12)
        ' The date and particulars columns are fixed, so they stay in view while the other ten
        ' columns scroll.
        frm.MSHFlexGrid1.FixedCols = 2
        frm.MSHFlexGrid1.Fixedrows = 1

        CrName(1) = "Date"
        CrName(2) = "Particulars"
        CrName(3) = "M. No."
        CrName(4) = "Amount"
        CrName(5) = "Pay. Mode"
        CrName(6) = "DD/CH No."
        CrName(7) = "DD/CH Date"
        CrName(8) = "Agt. Inv."
        CrName(9) = "Inv. Date"
        CrName(10) = "Inv. Amt."
        CrName(11) = "Narration"
        CrName(12) = "Bank Name"

        Dim grandtotal As Double
        ' Every column first gets width 1500; the lines that follow override the wider and
        ' narrower ones.
        For G = 0 To 11
            frm.MSHFlexGrid1.set_TextMatrix(0, G, CrName(G + 1))

            frm.MSHFlexGrid1.set_ColWidth(G, 1500)
        Next
        frm.MSHFlexGrid1.set_ColWidth(0, 1200)
        frm.MSHFlexGrid1.set_ColWidth(1, 3000)
        frm.MSHFlexGrid1.set_ColWidth(7, 1500)
        frm.MSHFlexGrid1.set_ColWidth(8, 1500)
        frm.MSHFlexGrid1.set_ColWidth(9, 1500)
        frm.MSHFlexGrid1.set_ColWidth(10, 3000)
        frm.MSHFlexGrid1.set_ColWidth(11, 3000)


        ' Alignment 1 is left-centre and 7 is right-centre, so only the amount column is
        ' right-aligned.
        frm.MSHFlexGrid1.set_ColAlignment(0, 1)
        frm.MSHFlexGrid1.set_ColAlignment(1, 1)
        frm.MSHFlexGrid1.set_ColAlignment(2, 1)
        frm.MSHFlexGrid1.set_ColAlignment(3, 7)
        frm.MSHFlexGrid1.set_ColAlignment(4, 1)
        frm.MSHFlexGrid1.set_ColAlignment(5, 1)
        frm.MSHFlexGrid1.set_ColAlignment(6, 1)
        frm.MSHFlexGrid1.set_ColAlignment(7, 1)
        frm.MSHFlexGrid1.set_ColAlignment(8, 1)
        frm.MSHFlexGrid1.set_ColAlignment(9, 1)
        frm.MSHFlexGrid1.set_ColAlignment(10, 1)
        frm.MSHFlexGrid1.set_ColAlignment(11, 1)


        Dim srno As New ADODB.Recordset
        Dim I1, J1, k1, ss As Object
        I1 = 0
        J1 = 0
        k1 = 1
        Dim temprec1, temprec, SerRecSet2 As New ADODB.Recordset
        Dim ssq As String
        Dim DISTRICTNO, MONEYNO, J2, sss, ss1, ss2, vv As Object
        ' Areas are sorted by name, and this sets the order of the area blocks in the grid.
        ssq = "select area.* from area where area.areano in (" & P_TCOM & ") order by area.areaname"

        SerRecSet2.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If SerRecSet2.RecordCount > 0 Then
            Call SerRecSet2.MoveFirst()
        End If
        Dim i1p As Long
        Dim icount1 As Long
        Dim recinc1 As Long = SerRecSet2.RecordCount
        Do While SerRecSet2.EOF = False

            If letterformat = 0 Then
                i1p = SerRecSet2.AbsolutePosition
                icount1 = i1p
                ss = "Income Report Area Wise From " & cdt1 & " To " & cdt2

                ssq = "Gathering Information....."

            End If
            ' I1 counts receipt rows in the current district, and J1 sums the district totals of
            ' the current area.
            I1 = 0
            J1 = 0
            ' P_TCOM now holds only this area's number, so the district query's IN list has a
            ' single item. The full area list was already used to open SerRecSet2, so this does
            ' not change which areas the loop visits.
            P_TCOM = SerRecSet2.Fields("areano").Value

            ssq = "SELECT district.districtname,district.districtno FROM district where district.AREANO in(" & P_TCOM & ") ORDER BY districtname"

            temprec.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An area with no districts writes nothing at all, not even its name.
            If temprec.RecordCount > 0 Then
                temprec.MoveFirst()
                k1 = k1 + 1
                frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1

                ' The area name goes in column 1 on a yellow cell, and k1 then moves past it to an
                ' empty row.
                frm.MSHFlexGrid1.set_TextMatrix(k1, 1, SerRecSet2.Fields("areaname").Value)

                frm.MSHFlexGrid1.Row = k1
                frm.MSHFlexGrid1.Col = 1
                frm.MSHFlexGrid1.CellBackColor = Color.Yellow

                k1 = k1 + 1
                frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1


                ' A district gets rows only if it has receipts. Its number selects the parties
                ' whose partydistrict matches and whose accounttype is 1.
                Do While temprec.EOF = False
                    DISTRICTNO = temprec.Fields("districtno").Value
                    ' The recordsets are reused across loops, and ADO refuses Open on an open
                    ' recordset. So any recordset in State 1 is closed before it is opened again.
                    If temprec1.State = 1 Then temprec1.Close()
                    ' Receipt lines are ordered by date and then by the numeric value of the
                    ' receipt number, so MRT -9 comes before MRT -10 on the same day.
                    ssq = "select moneydetail.*,[MONEY].MOP,[MONEY].MOPNO,[MONEY].MOPDATE,party.pname,[MONEY].NARRATION from (moneydetail left join party on party.pcode=moneydetail.pcode) left join [money] ON [money].mno=moneydetail.mno where  (moneydetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and moneydetail.pcode in (select party.pcode from party where accounttype=1 and partydistrict=" & Trim(Str(DISTRICTNO)) & ")) order by moneydetail.mdate,val(moneydetail.mno)"

                    temprec1.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If temprec1.RecordCount > 0 Then
                        temprec1.MoveFirst()
                        frm.MSHFlexGrid1.set_TextMatrix(k1, 1, temprec.Fields("districtnAME").Value)
                        frm.MSHFlexGrid1.Row = k1
                        frm.MSHFlexGrid1.Col = 1
                        frm.MSHFlexGrid1.CellFontBold = True
                        k1 = k1 + 1
                        frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1

                        Do While temprec1.EOF = False
                            I1 = I1 + 1
                            frm.MSHFlexGrid1.set_TextMatrix(k1, 0, Format(temprec1.Fields("mdate").Value, "dd/MM/yy"))
                            frm.MSHFlexGrid1.set_TextMatrix(k1, 1, temprec1.Fields("pname").Value)
                            ' MONEYNO links this line to the other lines, adjustments and bank
                            ' entry of the same receipt. Quotes in it are doubled before it goes
                            ' into the quoted SQL strings.
                            MONEYNO = temprec1.Fields("mno").Value

                            If srno.State = 1 Then srno.Close()
                            ' The amount shown is not this line's own amount. It is the sum of
                            ' dramount over the lines of the same receipt, within the dates, whose
                            ' party has accounttype 16 or 17. The same figure is also added to the
                            ' district sum J2.
                            ssq = "select sum(dramount) as qa from moneydetail where  (mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & Replace(Trim(MONEYNO), "'", "''") & "'))"

                            srno.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            frm.MSHFlexGrid1.set_TextMatrix(k1, 3, Format(srno.Fields("qa").Value, "########0.00"))
                            J2 = J2 + srno.Fields("qa").Value
                            frm.MSHFlexGrid1.set_TextMatrix(k1, 2, "MRT -" & Trim(temprec1.Fields("mno").Value))
                            ' Mode C shows Cash. Modes D and H show Draft or Chq. together with
                            ' the instrument number and date. Any other code leaves columns 4 to 6
                            ' empty.
                            If temprec1.Fields("mop").Value = "C" Then
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 4, "Cash")
                            ElseIf temprec1.Fields("mop").Value = "D" Then
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 4, "Draft")
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 5, temprec1.Fields("mopno").Value)
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 6, Format(temprec1.Fields("mopdate").Value, "dd/MM/yy"))
                            ElseIf temprec1.Fields("mop").Value = "H" Then
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 4, "Chq.")
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 5, temprec1.Fields("mopno").Value)
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 6, Format(temprec1.Fields("mopdate").Value, "dd/MM/yy"))
                            End If
                            ' Adjustments are read only when paid is above zero. A type 11 row has
                            ' this receipt in tono and the other document in fromno. A type 15 row
                            ' has the receipt in fromno and the other document in tono.
                            If temprec1.Fields("paid").Value > 0 Then
                                sss = ""
                                ss1 = ""
                                ss2 = ""
                                If SerRecSet1.State = 1 Then SerRecSet1.Close()
                                ssq = "select adjustvalue.* from adjustvalue where ((tono ='" & Replace(Trim(MONEYNO), "'", "''") & "' and type=11) or (fromno ='" & Replace(Trim(MONEYNO), "'", "''") & "' and type=15)) order by orderby"
                                SerRecSet1.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                If SerRecSet1.RecordCount > 0 Then
                                    SerRecSet1.MoveFirst()
                                End If
                                Do While SerRecSet1.EOF = False
                                    If SerRecSet1.Fields("type").Value = 11 Then
                                        ' Each of the three lists (document numbers, dates and
                                        ' amounts) gets a comma before a new item only when it
                                        ' already holds text, which keeps the lists in step.
                                        If Len(Trim(sss)) > 0 Then
                                            sss = sss + ","
                                        End If
                                        If Len(Trim(ss2)) > 0 Then
                                            ss2 = ss2 + ","
                                        End If
                                        ' An Opening item is shown as O plus its number, with its
                                        ' date taken from openingbalance. A Distribution item is
                                        ' shown as D plus its number, with the sale's invoice
                                        ' date. Any other kind is shown as the bare number with no
                                        ' date. For example, two Distribution rows 101 and 105
                                        ' give D101,D105.
                                        If SerRecSet1.Fields("totype").Value = "Opening" Then
                                            sss = sss + "O" + Trim(SerRecSet1.Fields("fromno").Value)
                                            vv = SerRecSet1.Fields("fromno").Value
                                            If CrRecSet.State = 1 Then CrRecSet.Close()
                                            ssq = "select openingbalance.* from openingbalance where no1='" & Replace(Trim(vv), "'", "''") & "' and type='Distribution'"
                                            CrRecSet.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                            If CrRecSet.RecordCount > 0 Then
                                                CrRecSet.MoveFirst()
                                            End If
                                            ss2 = ss2 + Format(CrRecSet.Fields("date").Value, "dd/MM/yy")
                                        ElseIf SerRecSet1.Fields("totype").Value = "Distribution" Then
                                            sss = sss + "D" + Trim(SerRecSet1.Fields("fromno").Value)
                                            If CrRecSet.State = 1 Then CrRecSet.Close()
                                            ssq = "SELECT SALE.* FROM SALE WHERE SALE.INVNO='" & Replace(SerRecSet1.Fields("fromno").Value & "", "'", "''") & "'"
                                            CrRecSet.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                            If CrRecSet.RecordCount > 0 Then
                                                CrRecSet.MoveFirst()
                                            End If
                                            ss2 = ss2 + Format(CrRecSet.Fields("invdate").Value, "dd/MM/yy")
                                        Else
                                            sss = sss + Trim(SerRecSet1.Fields("fromno").Value)

                                        End If
                                        If Len(Trim(ss1)) > 0 Then
                                            ss1 = ss1 + ","
                                        End If

                                        ' Amounts are written with two decimals, so 1200 becomes
                                        ' 1200.00.
                                        ss1 = ss1 + Format(SerRecSet1.Fields("amount").Value, "0.00")

                                    ElseIf SerRecSet1.Fields("type").Value = 15 Then
                                        If Len(Trim(sss)) > 0 Then
                                            sss = sss + ","
                                        End If
                                        If Len(Trim(ss2)) > 0 Then
                                            ss2 = ss2 + ","
                                        End If
                                        If SerRecSet1.Fields("totype").Value = "Opening" Then
                                            sss = sss + "O" + Trim(SerRecSet1.Fields("tono").Value)
                                            vv = SerRecSet1.Fields("tono").Value
                                            If CrRecSet.State = 1 Then CrRecSet.Close()
                                            ssq = "select openingbalance.* from openingbalance where no1='" & Replace(Trim(vv), "'", "''") & "' and type='Distribution'"
                                            CrRecSet.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                            If CrRecSet.RecordCount > 0 Then
                                                CrRecSet.MoveFirst()
                                            End If
                                            ss2 = ss2 + Format(CrRecSet.Fields("date").Value, "dd/MM/yy")
                                        ElseIf SerRecSet1.Fields("totype").Value = "Distribution" Then
                                            sss = sss + "D" + Trim(SerRecSet1.Fields("tono").Value)
                                            If CrRecSet.State = 1 Then CrRecSet.Close()
                                            ssq = "SELECT SALE.* FROM SALE WHERE SALE.INVNO='" & Replace(SerRecSet1.Fields("tono").Value & "", "'", "''") & "'"
                                            CrRecSet.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                            ' For type 15 the invoice date is added only when a
                                            ' matching sale is found.
                                            If CrRecSet.RecordCount > 0 Then
                                                ss2 = ss2 + Format(CrRecSet.Fields("invdate").Value, "dd/MM/yy")
                                            End If
                                        Else
                                            sss = sss + Trim(SerRecSet1.Fields("tono").Value)

                                        End If
                                        If Len(Trim(ss1)) > 0 Then
                                            ss1 = ss1 + ","
                                        End If

                                        ss1 = ss1 + Format(SerRecSet1.Fields("amount").Value, "0.00")
                                    End If
                                    SerRecSet1.MoveNext()
                                Loop

                                ' Columns 7 to 9 take the document, date and amount lists built
                                ' above.
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 7, sss)

                                frm.MSHFlexGrid1.set_TextMatrix(k1, 8, ss2)
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 9, ss1)
                            End If

                            frm.MSHFlexGrid1.set_TextMatrix(k1, 10, temprec1.Fields("narration").Value)
                            If CrRecSet.State = 1 Then CrRecSet.Close()
                            ' The bank name is the party on this receipt's line whose party has
                            ' accounttype 17; if there are several, the first one read is used.
                            ssq = "select moneydetail.*,PARTY.PNAME from (moneydetail LEFT JOIN PARTY ON PARTY.PCODE=MONEYDETAIL.PCODE) where (mno ='" & Replace(Trim(MONEYNO), "'", "''") & "' and moneydetail.pcode in (select party.pcode from party where accounttype=17))"
                            CrRecSet.Open(ssq, DataCon1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If CrRecSet.RecordCount > 0 Then
                                frm.MSHFlexGrid1.set_TextMatrix(k1, 11, CrRecSet.Fields("pname").Value)

                            End If
                            k1 = k1 + 1
                            frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1


                            temprec1.MoveNext()
                        Loop


                    End If
                    ' A district total row appears only when the district had more than one
                    ' receipt line, showing the count I1 and the sum J2. For example, lines of 100
                    ' and 250 give Total : 2 and 350.00.
                    If temprec1.RecordCount > 1 Then
                        frm.MSHFlexGrid1.Row = k1
                        frm.MSHFlexGrid1.Col = 1
                        frm.MSHFlexGrid1.CellFontBold = True
                        frm.MSHFlexGrid1.set_TextMatrix(k1, 1, "Total :" & Str(I1))

                        frm.MSHFlexGrid1.Row = k1
                        frm.MSHFlexGrid1.Col = 3
                        frm.MSHFlexGrid1.CellFontBold = True
                        frm.MSHFlexGrid1.set_TextMatrix(k1, 3, Format(J2, "#########0.00"))
                        frm.MSHFlexGrid1.Row = k1
                        k1 = k1 + 1
                        frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1
                    End If
                    ' J2 is folded into the area sum and reset even when no total row was written,
                    ' so single-line districts still count toward the area.
                    J1 = J1 + J2
                    I1 = 0
                    J2 = 0
                    temprec.MoveNext()
                Loop

                ' An area total row appears whenever the area has more than one district, even if
                ' some of those districts had no receipts.
                If temprec.RecordCount > 1 Then
                    frm.MSHFlexGrid1.set_TextMatrix(k1, 1, "Area Total")

                    frm.MSHFlexGrid1.Row = k1
                    frm.MSHFlexGrid1.Col = 1
                    frm.MSHFlexGrid1.CellBackColor = Color.Yellow

                    frm.MSHFlexGrid1.set_TextMatrix(k1, 3, Format(J1, "#########0.00"))

                    frm.MSHFlexGrid1.Col = 3
                    frm.MSHFlexGrid1.CellBackColor = Color.Yellow

                    k1 = k1 + 1
                    frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1
                End If


                ' grandtotal gathers every area sum, and J1 is reset for the next area.
                grandtotal = grandtotal + J1
                J1 = 0
            End If

            ' temprec is closed at the end of every area so that it can be opened again for the
            ' next one.
            temprec.Close()

            SerRecSet2.MoveNext()
        Loop

        ' The grand total row appears only when more than one area was listed.
        If SerRecSet2.RecordCount > 1 Then
            frm.MSHFlexGrid1.set_TextMatrix(k1, 1, "Grand Total")
            frm.MSHFlexGrid1.Row = k1
            frm.MSHFlexGrid1.Col = 1
            frm.MSHFlexGrid1.CellBackColor = Color.Yellow
            frm.MSHFlexGrid1.CellFontBold = True
            frm.MSHFlexGrid1.set_TextMatrix(k1, 3, Format(grandtotal, "#########0.00"))
            frm.MSHFlexGrid1.Row = k1
            frm.MSHFlexGrid1.Col = 3
            frm.MSHFlexGrid1.CellBackColor = Color.Yellow
            frm.MSHFlexGrid1.CellFontBold = True
            k1 = k1 + 1
            frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1

        End If
        frm = Nothing
        ' The log receives the form title and up to 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If letterformat = 0 Then
            myform.show()
        Else
            myform.hide()
        End If
        'END OF main proceDURE
        If DataCon1.State = 1 Then DataCon1.Close()
        Resume Next
    End Sub

End Class
