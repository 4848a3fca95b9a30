' Builds an on-screen list, in the form's flex grid, of EMI instalment months inside a date range
' that still have an unadjusted amount, for a chosen set of parties. One query returns one row per
' EMI and month, sorted by party name. The loop writes each record as a grid row and leaves the
' EMI number, party name and mobile blank when they repeat the row above. Whenever the party
' changes after a party with more than one row, it inserts a yellow subtotal row, and it ends with
' a grand-total row. A progress bar is shown first and checked before and during the loop; a True
' result closes the recordset and connection and leaves the sub.
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 go into the query between # delimiters as they are passed, and cdt1 and cdt2
    ''' only fill the heading label; pcode is placed inside IN (...), so it must already be a list
    ''' of codes in SQL form.
    ''' </summary>
    Public Sub MR_EmiDueList_Detail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, ByVal chkbx As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and the next one runs, so a failed query leaves the
        ' recordset closed, the loop never runs, and only the grand-total row is written.
        On Error Resume Next
        Dim col, SQLSTR As Object
        Dim PREPARTY, preititle As Object
        Dim smpcode, psmcode, psmname As Object
        Dim prebmeterno As Object
        Dim premeterno As Object
        Dim PRESMNAME As Object

        Dim mcn As New ADODB.Connection
        mcn.Open(constring)
        Dim mrs As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim mrowcnt
        Dim mtarif1, mtarif2 As Double
        Dim gtotqty1, gtotqty2 As Double
        Dim gtot
        Dim prow

        Call JK_ShowProgressbar("EMI Due List Interest Calculation ", "Preparing...", myform)
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| EMI Due List Interest Calculation ||"

        myform.Label3.Text = "EMI Due List From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")
        myform.Show()

        col = 0

        myform.MSHFlexGrid1.Clear()
        ' Two rows with one fixed row leave row 1 as the first empty data row, which is where prow
        ' starts.
        myform.MSHFlexGrid1.Rows = 2
        ' The total rows later address columns 3, 5 and 6 by number, so moving a heading means
        ' changing those indices too.
        myform.MSHFlexGrid1.set_Cols(7)
        myform.mshflexgrid1.fixedrows = 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "EMINO")
        myform.MSHFlexGrid1.set_ColWidth(col, 800)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)

        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "PARTY ")
        myform.MSHFlexGrid1.set_ColWidth(col, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)

        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(col, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)

        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "MOBILE")
        myform.MSHFlexGrid1.set_ColWidth(col, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)

        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "EMI MONTH")
        myform.MSHFlexGrid1.set_ColWidth(col, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)

        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "LOAN AMT")
        myform.MSHFlexGrid1.set_ColWidth(col, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)

        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "EMI AMT DUE")
        myform.MSHFlexGrid1.set_ColWidth(col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)

        ' The inner query adds up every adjustvalue amount whose TOno matches the instalment's
        ' jrlno, counting no match as 0, and sets DUEAMT to the instalment amount minus that sum.
        ' The outer HAVING keeps only months whose amount exceeds their adjustments. For example,
        ' 1000 adjusted by 400 and 600 drops out, while 1000 adjusted by 400 stays with a due of
        ' 600. The final ORDER BY PARTYNAME is what the loop's party-change test depends on.
        SQLSTR = "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH," & _
                "sum(EMIAMOUNT) AS TOTEMIAMT,SUM(PAID) AS TOTPAID, SUM(ADJAMT) AS TOTADJAMT, SUM(DUEAMT) AS TOTDUEAMT " & _
                "from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT," & _
                "EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT  " & _
                "from (((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)" & _
                "left join party on emi.pcode=party.pcode)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)" & _
                "left join adjustvalue on emidetail.jrlno=adjustvalue.TOno " & _
                "Where emidetail.emimonth BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & " #   and party.pcode in (" & pcode & ")  " & _
                " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO," & _
                "STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID  " & _
                " order by EMI.PARTYNAME) GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME," & _
                "PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT)>SUM(ADJAMT) " & _
                " ORDER BY PARTYNAME"
        mrs = Nothing
        mrs = New ADODB.Recordset
        mrs.Open(SQLSTR, mcn, ADODB.CursorTypeEnum.adOpenStatic)

        If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...") = True Then
            If mrs.State = ADODB.ObjectStateEnum.adStateOpen Then mrs.Close()
            If mcn.State = ADODB.ObjectStateEnum.adStateOpen Then mcn.Close()
            Exit Sub
        End If

        psmname = ""
        PRESMNAME = ""
        PREPARTY = ""
        preititle = ""
        prebmeterno = ""
        prebmeterno = ""
        smpcode = 0
        psmcode = 0
        prow = 1
        ' Testing State as well as EOF lets a recordset that failed to open skip the loop.
        Do While mrs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso mrs.EOF = False
            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...") = True Then
                If mrs.State = ADODB.ObjectStateEnum.adStateOpen Then mrs.Close()
                If mcn.State = ADODB.ObjectStateEnum.adStateOpen Then mcn.Close()
                Exit Sub
            End If

            ' preititle holds the previous row's party name and starts as "", so the first record
            ' always enters this block; mrowcnt is still empty then, so no subtotal is written.
            PREPARTY = mrs.Fields("partyname").Value
            If PREPARTY <> preititle Then
                ' A party with a single row gets no subtotal row, but its count still goes into
                ' gtot below.
                If mrowcnt > 1 Then

                    ' The subtotal fills the empty row at prow, for example "Total 3", with the
                    ' party's EMI sum in column 5 and its due sum in column 6.
                    myform.MSHFlexGrid1.Row = prow
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(prow, 3, "Total " & Val(mrowcnt))

                    myform.MSHFlexGrid1.Row = prow
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(prow, 5, Format(mtarif1, "########0.00"))

                    myform.MSHFlexGrid1.Row = prow
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(prow, 6, Format(mtarif2, "########0.00"))

                    ' Taking prow from Rows and then adding a row keeps one empty last row that
                    ' prow points at; for example, Rows 5 becomes prow 5 and Rows 6.
                    prow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                mtarif1 = 0
                mtarif2 = 0
                gtot = gtot + mrowcnt
                mrowcnt = 0
            End If

            preititle = mrs.Fields("partyname").Value
            col = 0

            ' The EMI number is written only when it differs from the previous record's, and the
            ' column index advances either way so later values keep their columns. The party name
            ' and mobile number below follow the same rule.
            smpcode = mrs.Fields("emino").Value
            If smpcode <> psmcode Then
                myform.MSHFlexGrid1.set_TextMatrix(prow, col, mrs.Fields("emino").Value)
                col = col + 1
            Else
                col = col + 1
            End If
            psmcode = mrs.Fields("emino").Value

            psmname = mrs.Fields("partyname").Value
            If psmname <> PRESMNAME Then
                myform.MSHFlexGrid1.set_TextMatrix(prow, col, mrs.Fields("partyname").Value)
                col = col + 1
            Else
                col = col + 1
            End If
            PRESMNAME = mrs.Fields("partyname").Value


            ' The invoice number is written on every row, even when the EMI repeats.
            myform.MSHFlexGrid1.set_TextMatrix(prow, col, mrs.Fields("invno").Value)
            col = col + 1


            prebmeterno = mrs.Fields("mobileno").Value
            If prebmeterno <> premeterno Then
                myform.MSHFlexGrid1.set_TextMatrix(prow, col, mrs.Fields("mobileno").Value)
                col = col + 1
            Else
                col = col + 1
            End If
            premeterno = mrs.Fields("mobileno").Value

            ' The month value is turned into a date and shown like "05 Mar 24".
            myform.MSHFlexGrid1.set_TextMatrix(prow, col, Format(CDate(mrs.Fields("emimonth").Value), "dd MMM yy"))
            col = col + 1

            ' Column 5 receives the month's EMI total; "########0.00" always shows two decimals,
            ' so 1500 becomes "1500.00".
            myform.MSHFlexGrid1.set_TextMatrix(prow, col, Format(mrs.Fields("TOTEMIAMT").Value, "########0.00"))
            col = col + 1
            ' Val of the field text turns a null into 0 for the sums; mtarif1 and mtarif2 hold the
            ' party's running sums, and gtotqty1 and gtotqty2 hold the grand sums.
            mtarif1 = mtarif1 + Val(mrs.Fields("TOTEMIAMT").Value.ToString)
            gtotqty1 = gtotqty1 + Val(mrs.Fields("TOTEMIAMT").Value.ToString)

            myform.MSHFlexGrid1.set_TextMatrix(prow, col, Format(mrs.Fields("TOTDUEAMT").Value, "########0.00"))

            mtarif2 = mtarif2 + Val(mrs.Fields("TOTDUEAMT").Value.ToString)
            gtotqty2 = gtotqty2 + Val(mrs.Fields("TOTDUEAMT").Value.ToString)
            ' mrowcnt counts the current party's rows and drives both the subtotal test and the
            ' count in its label.
            mrowcnt = mrowcnt + 1

            prow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            mrs.MoveNext()
        Loop
        ' The last party never sees a name change, so its count is added and its subtotal is
        ' written here, labelled "Total : n".
        gtot = gtot + mrowcnt
        If mrowcnt > 1 Then
            myform.MSHFlexGrid1.Row = prow
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(prow, 3, "Total : " & Val(mrowcnt))

            myform.MSHFlexGrid1.Row = prow
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(prow, 5, Format(mtarif1, "########0.00"))

            myform.MSHFlexGrid1.Row = prow
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(prow, 6, Format(mtarif2, "########0.00"))

            prow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        ' Moving prow to Rows skips the empty row it was pointing at, leaving a blank line before
        ' the grand total. For example, with Rows 10 and empty row 9, the total goes to row 10 and
        ' Rows becomes 11.
        prow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = prow
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        ' gtot is the number of data rows across all parties, and it is shown next to the label in
        ' column 1.
        myform.MSHFlexGrid1.set_TextMatrix(prow, 1, "G Total : " & Val(gtot))

        myform.MSHFlexGrid1.Row = prow
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(prow, 5, Format(gtotqty1, "########0.00"))

        myform.MSHFlexGrid1.Row = prow
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(prow, 6, Format(gtotqty2, "########0.00"))

        prow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' The progress bar is closed before the recordset and connection, which are closed only if
        ' they are open.
        Call JK_CloseProgressbar()
        If mrs.State = ADODB.ObjectStateEnum.adStateOpen Then mrs.Close()
        If mcn.State = ADODB.ObjectStateEnum.adStateOpen Then mcn.Close()

    End Sub

End Class
