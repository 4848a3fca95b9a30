' Fills a form's 13-column flex grid with a claim register read through ADO, grouping consecutive
' records first by party and then by claim number. The recordset is walked once. When Party or
' Claimno changes, the previous group is closed off by writing its totals before the new header
' row goes in, and after the loop the last claim, the last party and the grand total are closed
' the same way. Running sums live in local variables and are mostly read back from the grid's
' formatted cell text with Val, so each amount is summed as it is displayed. A progress window is
' opened on the first record and polled on each later one, and the run ends by writing a user log
' entry and closing the connection.
Partial Public Class EvneVex

    ''' <summary>
    ''' Records from P_Rsource must arrive sorted by Party and then Claimno, because groups are
    ''' found only by comparing each record with the one before it. A party or claim that is split
    ''' apart in that order prints as separate groups. The fields read are Party, Claimno,
    ''' Claimdate, Remarks, settledamount, Settleddate, Stmatter, Invno, Invdate, Sno, Sdate,
    ''' Product, Matter and Amount. cdt1 and cdt2 feed only the captions.
    ''' </summary>
    Public Sub SK_ClaimRegister(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Rsource As Object, ByVal P_TParty As Object, ByVal LoginOperator As String)
        ' A statement that raises a runtime error is skipped and execution goes on with the next
        ' one, so a failing call leaves its cell, total or step undone instead of ending the
        ' method.
        On Error Resume Next
        Dim vShowMode As Object
        Dim vid As Integer
        Dim vsrno As Integer
        Dim vBtchno As Integer
        Dim mLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim RS As New ADODB.Recordset
        Dim vinvno As String
        Dim vBtchdate As Date
        Dim vItem As String
        Dim vRate As String
        Dim vExpdate As String
        Dim Vqty As Double
        Dim Vfree As Double
        Dim Vval As Double
        Dim vrv As Double
        Dim vta1 As Double
        Dim vta1v As Double
        Dim vta1per As Double
        Dim vta2 As Double
        Dim vta2v As Double
        Dim vta2per As Double
        Dim vta3 As Double
        Dim vta3v As Double
        Dim vta3per As Double
        Dim vta4 As Double
        Dim vta4v As Double
        Dim vta4per As Double
        Dim vta5 As Double
        Dim vta5v As Double
        Dim vta5per As Double
        Dim vta6 As Double
        Dim vta6v As Double
        Dim vta6per As Double
        Dim Vtot As Double
        Dim vbaseV As Double
        Dim vNetv As Double
        Dim vstax As Double
        Dim vdisc As Double
        Dim vcst As Double

        Dim vNetAmt As Double
        Dim vIGst1 As Double
        Dim vIGst2 As Double
        Dim vitcost As Double

        Dim vparty As String, vOldparty As String

        Dim vSoldQty As Double
        Dim vSoldFree As Double
        Dim vSoldValue As Double

        Dim vPartyQty As Double
        Dim vPartyFree As Double
        Dim vPartyValue As Double

        Dim vDescription As String
        Dim vManufacturer As String

        Dim vClaimno As String
        Dim vClaimdate As Date
        Dim vMatter As String
        Dim vremarks As String
        Dim vSettledAmt As Double
        Dim vSettledDate As String
        Dim vClimedAmt As Double
        Dim vSettledMatter As String

        Dim vOldclaimno As String
        Dim vProcess As Long, iProcessCount As Integer
        Dim vProcessId As Integer

        Dim vPartyT As Integer
        Dim vClaimT As Integer
        Dim vPartyCount As Integer
        Dim vpertqty As Double, vperfree As Double
        Dim vpertSoldQty As Double, vpertSoldFree As Double
        Dim vppertsold As Double, vpfrpertsold As Double, vpamtpertsold As Double
        Dim vperTreceived As Double
        Dim vtot1 As String, vtot2 As String

        Dim vSTDAmount As Double, vPartySTD As Double, vOtherTax As Double

        ' vShowMode is left at Nothing, which compares equal to 0 here, so this branch shows the
        ' form.
        If vShowMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        myform.Text = "|| Claim Register (Other Report) ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Claim Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' Row 0 holds the column captions. Widths are in twips, and alignment 7 right-aligns the
        ' amount columns while 1 left-aligns the text columns, for both data and fixed cells.
        With myform
            .MSHFlexGrid1.Clear()
            ' This leaves the header plus one empty row; the first party pass trims the grid back
            ' to the header before writing the party name.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(13)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "SUPPLIER NAME / CLAIM NO")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "CLAIM DATE")
            .MSHFlexGrid1.set_ColWidth(1, 1300)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "PUR INVNO")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "INV DATE")
            .MSHFlexGrid1.set_ColWidth(3, 1100)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "PUR SNO")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "S DATE")
            .MSHFlexGrid1.set_ColWidth(5, 1100)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(6, 2500)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "CLAIM MATTER")
            .MSHFlexGrid1.set_ColWidth(7, 3000)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "CLAIM AMT")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "CLAIM REMARKS")
            .MSHFlexGrid1.set_ColWidth(9, 3000)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 10, "SETTLED AMT")
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 11, "SETTLED DATE")
            .MSHFlexGrid1.set_ColWidth(11, 1500)
            .MSHFlexGrid1.set_ColAlignment(11, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(11, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 12, "SETTLED REMARKS")
            .MSHFlexGrid1.set_ColWidth(12, 3000)
            .MSHFlexGrid1.set_ColAlignment(12, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(12, 1)

        End With

        RS = Nothing
        RS = New ADODB.Recordset
        ' A static cursor is used so that RecordCount returns the real number of records instead
        ' of -1.
        RS.Open(P_Rsource, cn, ADODB.CursorTypeEnum.adOpenStatic)

        iProcessCount = RS.RecordCount

        ' With no records all grouping is skipped, but the grid is still finalised, the log
        ' written and the connection closed below.
        If iProcessCount > 0 Then

            While (Not RS.EOF)
                ' AbsolutePosition is 1 only for the first record, which is when the progress
                ' window is created; every later record polls that window instead.
                vID = RS.AbsolutePosition
                vProcess = vID
                vtot1 = "Claim Register Other Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                If Val(vProcess) = 1 Then
                    vProcessId = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", vtot1)
                Else
                    ' A True status ends the run at once. The recordset and connection are closed
                    ' and the grid keeps only the rows written so far, without the pending claim,
                    ' party or grand totals, the user log entry or the pmsCloseProcess call.
                    If SK_ModGlobal.pmsProcessStatus(vProcessId, "") = True Then
                        If RS.State = 1 Then RS.Close()
                        RS = Nothing
                        cn.Close()
                        Exit Sub
                    End If
                End If

                vtot2 = "Gathering Information....."

                vparty = RS.Fields("Party").Value
                ' vOldparty starts as Nothing, which compares equal to "", so the first non-empty
                ' party always opens a group.
                If vparty <> vOldparty Then
                    ' This closes the party's last open claim. vPartyT counts that claim's detail
                    ' lines and vPartySTD sums their amounts. With several lines, a bold TOTAL row
                    ' is appended; with one line, vSrno still points at that line, so its figures
                    ' go there and the added row stays blank. For example, lines of 150 and 250.5
                    ' give a TOTAL row showing 400.50.
                    If vPartyT > 0 Then
                        If vPartyT > 1 Then
                            vSrno = myform.MSHFlexGrid1.Rows
                        End If
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.row = vSrno
                        myform.MSHFlexGrid1.col = 0
                        myform.MSHFlexGrid1.CellfontBold = True
                        If vPartyT > 1 Then myform.MSHFlexGrid1.set_TextMatrix(vSrno, 0, "TOTAL : ")
                        myform.MSHFlexGrid1.row = vSrno
                        myform.MSHFlexGrid1.col = 8
                        myform.MSHFlexGrid1.CellfontBold = True
                        myform.MSHFlexGrid1.row = vSrno
                        myform.MSHFlexGrid1.col = 10
                        myform.MSHFlexGrid1.CellfontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(vSrno, 8, Format(Val(vPartySTD), "########0.00"))

                        ' These were turned from DBNull into "" or 0 when the claim opened, so
                        ' every IsDBNull test here passes and the cells are always written; a
                        ' missing settled amount shows as 0.00.
                        If Not IsDBNull(LTrim(RTrim(vremarks))) Then
                            myform.MSHFlexGrid1.set_TextMatrix(vSrno, 9, vremarks)
                        End If

                        If Not IsDBNull(LTrim(RTrim(vSettledAmt))) Then
                            myform.MSHFlexGrid1.set_TextMatrix(vSrno, 10, Format(Val(vSettledAmt), "########0.00"))
                        End If

                        If Not IsDBNull(LTrim(RTrim(vSettledDate))) Then
                            myform.MSHFlexGrid1.set_TextMatrix(vSrno, 11, vSettledDate)
                        End If

                        If Not IsDBNull(LTrim(RTrim(vSettledMatter))) Then
                            myform.MSHFlexGrid1.set_TextMatrix(vSrno, 12, vSettledMatter)
                        End If

                        ' The claim's total and settled amount are read back from the grid text
                        ' into the party sums (vpertSoldQty, vpamtpertsold) and the grand sums
                        ' (vSTDAmount, vperTreceived). The format has no thousands separator, so
                        ' Val reads the whole number.
                        vpertSoldQty = Val(vpertSoldQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 8))
                        vSTDAmount = Val(vSTDAmount) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 8))
                        vpamtpertsold = Val(vpamtpertsold) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 10))

                        vperTreceived = Val(vperTreceived) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 10))
                    End If

                    ' A PARTY TOTAL row is added only when the party had two or more claims; with
                    ' a single claim, that claim's own figures already give the party's.
                    If vClaimT > 1 Then
                        vSrno = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = vSrno + 1
                        myform.MSHFlexGrid1.Row = vSrno
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(vSrno, 0, "PARTY TOTAL : ")
                        myform.MSHFlexGrid1.Row = vSrno
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(vSrno, 8, Format(Val(vpertSoldQty), "########0.00"))
                        myform.MSHFlexGrid1.Row = vSrno
                        myform.MSHFlexGrid1.Col = 10
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(vSrno, 10, Format(Val(vpamtpertsold), "########0.00"))

                    End If
                    If vClaimT > 0 Then
                        vSrno = myform.MSHFlexGrid1.Rows
                    End If

                    ' For later parties, vSrno was just moved to the end, so this adds one blank
                    ' spacer row. On the very first record, vClaimT and vSrno are still 0, so Rows
                    ' becomes 1: the setup's empty row is dropped and the party name lands in row
                    ' 1.
                    myform.MSHFlexGrid1.Rows = vSrno + 1

                    vSrno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = vSrno + 1
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 0, RS.Fields("Party").Value)

                    ' The party count decides below whether a GRAND TOTAL row is written.
                    vPartyCount = vPartyCount + 1

                    myform.MSHFlexGrid1.Row = vSrno
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' Per-party sums restart here. vOldclaimno is cleared so that the party's
                    ' first claim opens a new claim header.
                    vpertSoldQty = 0
                    vPartyT = 0
                    vClaimT = 0
                    vPartySTD = 0
                    vpamtpertsold = 0

                    vClaimno = ""
                    vOldclaimno = ""

                End If
                vOldparty = RS.Fields("Party").Value

                vClaimno = RS.Fields("Claimno").Value
                ' Claim numbers are compared through Val, so "012" and "12" count as one claim. A
                ' claim number whose text does not begin with digits compares as 0, the same as
                ' the cleared vOldclaimno.
                If Val(vClaimno) <> Val(vOldclaimno) Then
                    ' This closes the previous claim of the same party with the same writes as the
                    ' party-change path, but without bold cells or the TOTAL label.
                    If vPartyT > 0 Then
                        If vPartyT > 1 Then
                            vSrno = myform.MSHFlexGrid1.Rows
                        End If
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                        myform.MSHFlexGrid1.set_TextMatrix(vSrno, 8, Format(Val(vPartySTD), "########0.00"))
                        If Not IsDBNull(LTrim(RTrim(vremarks))) Then
                            myform.MSHFlexGrid1.set_TextMatrix(vSrno, 9, vremarks)
                        End If

                        If Not IsDBNull(LTrim(RTrim(vSettledAmt))) Then
                            myform.MSHFlexGrid1.set_TextMatrix(vSrno, 10, Format(Val(vSettledAmt), "########0.00"))
                        End If

                        If Not IsDBNull(LTrim(RTrim(vSettledDate))) Then
                            myform.MSHFlexGrid1.set_TextMatrix(vSrno, 11, vSettledDate)
                        End If

                        If Not IsDBNull(LTrim(RTrim(vSettledMatter))) Then
                            myform.MSHFlexGrid1.set_TextMatrix(vSrno, 12, vSettledMatter)
                        End If

                        vpertSoldQty = Val(vpertSoldQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 8))
                        vSTDAmount = Val(vSTDAmount) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 8))
                        vpamtpertsold = Val(vpamtpertsold) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 10))
                        vperTreceived = Val(vperTreceived) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 10))

                    End If
                    ' A new claim takes a fresh row holding its number and date, and its first
                    ' detail line is written onto that same row further down.
                    vSrno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = vSrno + 1
                    If Not IsDBNull(RS.Fields("Claimno").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(vSrno, 0, RS.Fields("Claimno").Value)
                    End If

                    If Not IsDBNull(RS.Fields("Claimdate").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(vSrno, 1, Format(RS.Fields("Claimdate").Value, "dd/MM/yy"))
                    End If

                    ' Settlement fields are held until the claim closes, because they are written
                    ' on its total row (or on its only line) and not here.
                    If Not IsDBNull(RS.Fields("Remarks").Value) Then
                        vremarks = RS.Fields("Remarks").Value
                    Else
                        vremarks = ""
                    End If

                    If Not IsDBNull(RS.Fields("settledamount").Value) Then
                        vSettledAmt = RS.Fields("settledamount").Value
                    Else
                        vSettledAmt = 0
                    End If

                    If Not IsDBNull(RS.Fields("Settleddate").Value) Then
                        vSettledDate = RS.Fields("Settleddate").Value
                    Else
                        vSettledDate = ""
                    End If

                    If Not IsDBNull(RS.Fields("Stmatter").Value) Then
                        vSettledMatter = RS.Fields("Stmatter").Value
                    Else
                        vSettledMatter = ""
                    End If

                    ' vClaimT counts the claims of the current party, while vPartyT and vPartySTD
                    ' restart for the new claim.
                    vPartySTD = 0
                    vPartyT = 0
                    vClaimT = vClaimT + 1
                Else
                    ' Each further line of the same claim gets its own new row.
                    vSrno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = vSrno + 1
                End If
                ' vOldclaimno stores the raw field value; only the next comparison converts it
                ' with Val.
                vOldclaimno = RS.Fields("Claimno").Value

                ' Detail fields go into columns 2 to 8 of vSrno, which is either the claim header
                ' row or a fresh line row.
                If Not IsDBNull(RS.Fields("Invno").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 2, RS.Fields("Invno").Value)
                End If

                If Not IsDBNull(RS.Fields("Invdate").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 3, Format(RS.Fields("Invdate").Value, "dd/MM/yy"))
                End If

                If Not IsDBNull(RS.Fields("Sno").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 4, RS.Fields("Sno").Value)
                End If

                If Not IsDBNull(RS.Fields("Sdate").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 5, Format(RS.Fields("Sdate").Value, "dd/MM/yy"))
                End If

                If Not IsDBNull(RS.Fields("Product").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 6, RS.Fields("Product").Value)
                End If

                If Not IsDBNull(RS.Fields("Matter").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 7, RS.Fields("Matter").Value)
                End If

                If Not IsDBNull(RS.Fields("Amount").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 8, Format(RS.Fields("Amount").Value, "########0.00"))
                End If

                ' The line amount is summed from the formatted cell, so a DBNull Amount adds 0 and
                ' each amount counts as rounded to two decimals.
                vPartySTD = Val(vPartySTD) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 8))

                vPartyT = vPartyT + 1
                vtot2 = vparty & "-" & vClaimno

                RS.MoveNext()
            End While

            ' No later record triggers a group change after the last one, so the open claim is
            ' closed here in the same way as in the loop.
            If vPartyT > 0 Then
                If vPartyT > 1 Then
                    vSrno = myform.MSHFlexGrid1.Rows
                End If
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.set_TextMatrix(vSrno, 8, Format(Val(vPartySTD), "########0.00"))


                If Not IsDBNull(LTrim(RTrim(vremarks))) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 9, vremarks)
                End If

                If Not IsDBNull(LTrim(RTrim(vSettledAmt))) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 10, Format(Val(vSettledAmt), "########0.00"))
                End If

                If Not IsDBNull(LTrim(RTrim(vSettledDate))) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 11, vSettledDate)
                End If

                If Not IsDBNull(LTrim(RTrim(vSettledMatter))) Then
                    myform.MSHFlexGrid1.set_TextMatrix(vSrno, 12, vSettledMatter)
                End If

                vpertSoldQty = Val(vpertSoldQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 8))
                vSTDAmount = Val(vSTDAmount) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 8))

                vpamtpertsold = Val(vpamtpertsold) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 10))

                vperTreceived = Val(vperTreceived) + Val(myform.MSHFlexGrid1.get_TextMatrix(vSrno, 10))
            End If

            ' The last party gets its PARTY TOTAL under the same rule as in the loop, needing two
            ' or more claims.
            If vClaimT > 1 Then
                vSrno = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = vSrno + 1
                myform.MSHFlexGrid1.Row = vSrno
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(vSrno, 0, "PARTY TOTAL : ")
                myform.MSHFlexGrid1.Row = vSrno
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(vSrno, 8, Format(Val(vpertSoldQty), "########0.00"))
                myform.MSHFlexGrid1.Row = vSrno
                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(vSrno, 10, Format(Val(vpamtpertsold), "########0.00"))
            End If

            ' A GRAND TOTAL row, placed after a blank row, appears only when there are two or more
            ' parties. It shows vSTDAmount and vperTreceived, which are built up each time a claim
            ' closes.
            If vPartyCount > 1 Then
                vSrno = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = vSrno + 1

                vSrno = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = vSrno + 1
                myform.MSHFlexGrid1.set_TextMatrix(vSrno, 0, "GRAND TOTAL : ")
                myform.MSHFlexGrid1.Row = vSrno
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.set_TextMatrix(vSrno, 8, Format(Val(vSTDAmount), "########0.00"))
                myform.MSHFlexGrid1.Row = vSrno
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.set_TextMatrix(vSrno, 10, Format(Val(vperTreceived), "########0.00"))
                myform.MSHFlexGrid1.Row = vSrno
                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            End If

        End If

        If Not IsNothing(RS) Then
            If RS.State = 1 Then RS.Close()
            RS = Nothing
        End If

        ' This selects the first data cell, adds a trailing empty row and keeps row 0 as the fixed
        ' header.
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1

        ' The log entry takes the form title and the period caption, cut to its first 200
        ' characters.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' The progress window and connection are closed only on this path, not after the early
        ' return on a True progress status.
        SK_ModGlobal.pmsCloseProcess(vProcessId)
        cn.Close()
        RS = Nothing
        GC.Collect()
    End Sub

End Class
