' Runs a sales report for a date range: it first settles the dates from the caller, the company
' year or a date dialog, then shows a picker form with four grids. The first three grids list
' districts, parties and groups; the fourth holds two option rows. Ticked rows in each grid are
' joined into filter strings, and a grid with nothing ticked stands for all its rows; the two
' option rows reduce to a mode of 1, 2 or 3. The settled arguments are pushed as a new entry onto
' the caller's DispStack/DispRecord history, as_SaleReportHqtr_ProductGroupWise_1_191111 fills
' myform, and the new stack depth and records come back in retval11.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex
	
	
	Function as_SaleReportHqtr_ProductGroupWise_191111_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		Dim cn As String
        ' With Resume Next, any statement that fails is skipped and execution carries on, so a
        ' failed Open or a missing form control does not stop the function; later steps run on
        ' whatever state is left.
        On Error Resume Next
        Dim ss As String
        Dim exH As New clsPmsErrorLog
        cn = constring
        Dim myconn As New ADODB.Connection
        myconn.Open(cn)
        ' Clearing the grid, label and caption first means an early exit leaves a blank form
        ' rather than the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""


        Dim Lform As Object
        With myform
            Lform = myform
            ' cdt1 and cdt2 hold the working range that every later step reads; they start as the
            ' caller's dates.
            cdt1 = cddt1
            cdt2 = cddt2

            Dim dt1, dt2 As String
            If UseReportDateUniv = False Then
                Dim rs As New ADODB.Recordset
                ss = "SELECT yearfrom, yearto,prefix From company"
                rs.Open(ss, myconn, ADODB.CursorTypeEnum.adOpenStatic)
                ' A bound that is not a date, or that equals a bare midnight time, counts as
                ' unset; then both bounds fall back to yearfrom and yearto of the first company
                ' row.
                If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                    cdt1 = rs.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = rs.Fields("yearto").Value
                    cdt1.AddDays(1)
                    Dim bbb As New DateTime
                    bbb = rs.Fields("yearfrom").Value
                    cdt1.AddDays(-1)

                Else
                    cdt1 = cddt1
                    cdt2 = cddt2

                End If
                rs.Close()
                ' On this path the dialog is called whatever the dates; a return of 5 closes the
                ' connection and ends the function with no return value.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    myconn.Close()
                    Exit Function
                End If
            Else
                ' When the universal report date is used, the dialog is shown only if a bound is
                ' unset or invalid; otherwise the caller's dates stand.
                If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then


                    If Sk_CallDateDialog(constring, 0) = 5 Then
                        myconn.Close()
                        Exit Function
                    End If

                End If
            End If

            ' MM/dd/yyyy text is placed inside #...# date literals in the queries below, e.g. 5
            ' March 2019 becomes 03/05/2019.
            dt1 = VB.Format(cdt1, "MM/dd/yyyy")
            dt2 = VB.Format(cdt2, "MM/dd/yyyy")
            cddt1 = cdt1
            cddt2 = cdt2

            If IsDate(cdt1) = False Then
                Exit Function
            End If
            If IsDate(cdt2) = False Then
                Exit Function
            End If

            'REPORT INITIALIZATION
            Dim Cusparty1 As String
            Dim Cusparty2 As String
            Dim Cusparty3 As String
            Dim Cusparty4 As String
            Dim Cusparty5 As String
            Dim Cusparty6 As String
            Dim Cusparty7 As String
            Dim Cusparty8 As String
            Dim Cusparty9 As String
            Dim Cusparty10 As String
            Dim Cusparty11 As String
            Dim Cusparty12 As String
            Dim Cusparty13 As String
            Dim Cusparty14 As String
            Dim Cusparty15 As String
            Dim Cusparty16 As String

            ' Each picker grid takes four settings: source, column headings, a width and a flag.
            ' This source lists distinct districts of account-type-1 parties with a sale or
            ' transferout in range; through the RIGHT JOIN and IIf(isnull), a party without a
            ' matching district shows as BLANK with number 0.
            Cusparty1 = "SELECT DISTINCT IIf(isnull(district.districtname),'BLANK',district.districtname) AS districtname, IIf(isnull(district.districtno) ,0,district.districtno) AS districtno  FROM sale INNER JOIN (district RIGHT JOIN party ON district.districtno = party.partydistrict) ON sale.pcode = party.pcode  Where (((party.accounttype) = 1)) and sale.invdate between #" & dt1 & "# and #" & dt2 & "# union SELECT DISTINCT IIf(isnull(district.districtname),'BLANK',district.districtname) AS districtname, IIf(isnull(district.districtno) ,0,district.districtno) AS districtno  FROM transferout INNER JOIN (district RIGHT JOIN party ON district.districtno = party.partydistrict) ON transferout.pcode = party.pcode  Where (((party.accounttype) = 1)) and transferout.invdate between #" & dt1 & "# and #" & dt2 & "# "

            Cusparty2 = "HQtr,CODE"
            Cusparty3 = "3600"
            Cusparty4 = "0"

            ' Parties with any sale or transferout in range; unlike the district query, this one
            ' has no account-type filter.
            Cusparty5 = "SELECT distinct party.pname, party.pcode, party.partydistrict FROM sale INNER JOIN party ON sale.pcode = party.pcode where sale.invdate between #" & dt1 & "# and  #" & dt2 & "# ORDER BY party.pname   union SELECT distinct party.pname, party.pcode, party.partydistrict FROM transferout INNER JOIN party ON transferout.pcode = party.pcode where transferout.invdate between #" & dt1 & "# and  #" & dt2 & "#  ORDER BY party.pname "
            Cusparty6 = "Party Name,Code"
            Cusparty7 = "3600"
            Cusparty8 = "0"

            Cusparty9 = "select groupname from [group] order by [groupname]"

            Cusparty10 = "Group Name"
            Cusparty11 = "3600"
            Cusparty12 = "0"

            ' The fourth setting is text rather than a SELECT; rows 1 and 2 of the fourth grid are
            ' read below to choose the mode.
            Cusparty13 = "|SL|Sale,TOut"
            Cusparty14 = ""
            Cusparty15 = "3600"
            Cusparty16 = "0"


            Dim pform As String
            pform = "Select HQtr / Party / Group / Invoice"
            ' Shows the picker SK_FrmCusparty; the rest of the function reads its grids directly
            ' through the module's form field.
            Call Sk_ModCusparty.Sk_LoadCusparty(Cusparty1, 0, Cusparty2, Cusparty3, Cusparty4, 1, myconn, 0, "", "", Cusparty5, 0, Cusparty6, Cusparty7, Cusparty8, 1, myconn, Cusparty9, 0, Cusparty10, Cusparty11, Cusparty12, 1, myconn, Cusparty13, 1, Cusparty14, Cusparty15, Cusparty16, 1, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, pform, "", "", False)

            ' A ticked reject box ends the report without output.
            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
                myconn.Close()
                Exit Function
            End If

            ' A row count of 1 leaves only the heading row, meaning no headquarters had activity
            ' in the range.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then myconn.Close() : Exit Function
            Dim i, iC1, iC5 As Integer
            Dim sC1, sC2, sC3 As String
            iC1 = 0
            sC1 = ""
            sC2 = ""
            sC3 = ""
            iC5 = 1
            ' Column 1 holds 1 for a ticked row, and the column 3 values of ticked rows are
            ' comma-joined. E.g. rows 4, 7 and 9 with the first and third ticked give "4,9"; iC1
            ' records that at least one row was ticked.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                    If sC1 = "" Then
                        sC1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else

                        sC1 = sC1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    iC1 = 1
                End If
            Next i
            ' No tick means no filter: every row is taken, so the same example gives "4,7,9".
            If iC1 = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If sC1 = "" Then
                        sC1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else

                        sC1 = sC1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If

                Next i
            End If
            ' The flag is reset before it is reused for the party grid, which follows the same
            ' all-if-none rule.
            iC1 = 0
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                    If sC2 = "" Then
                        sC2 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else

                        sC2 = sC2 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    iC1 = 1
                End If

            Next i
            If iC1 = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If sC2 = "" Then
                        sC2 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else

                        sC2 = sC2 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If

                Next i
            End If
            iC1 = 0
            ' Groups are read from column 2 and joined with |PMS| instead of commas, so a group
            ' name that contains a comma stays whole when the list is split on |PMS|.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1)) = 1 Then
                    If sC3 = "" Then
                        sC3 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                    Else

                        sC3 = sC3 & "|PMS|" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                    End If
                    iC1 = 1
                End If

            Next i
            If iC1 = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If sC3 = "" Then
                        sC3 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                    Else

                        sC3 = sC3 & "|PMS|" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                    End If
                Next i
            End If

            ' Only row 1 ticked gives mode 1, only row 2 ticked gives 2, and both or neither give
            ' 3.
            If (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 0) Then
                iC5 = 1
            ElseIf (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 0 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1) Then
                iC5 = 2
            Else
                iC5 = 3
            End If

            ' The picker is closed only after all four grids have been read, since they live on
            ' that form.
            Sk_ModCusparty.SK_FrmCusparty.Close()
            ' An empty HQtr or party list stops the report; an empty group list is not checked and
            ' passes on as an empty string.
            If sC1 = "" Then
                MsgBox("HQtr Not Found...!!!", MsgBoxStyle.Information, "Salesman HQtr Wise Party Group")
                Exit Function
            End If
            If sC2 = "" Then
                MsgBox("Party Not Found...!!!", MsgBoxStyle.Information, "Salesman HQtr Wise Party Group")
                Exit Function
            End If
            ' DispStack arrives ByVal, so the new depth reaches the caller only through the
            ' returned collection.
            DispStack = DispStack + 1

            ' Slot 0 holds the title and 3 separated by |PMS|; slots 1 to 10 record the worker's
            ' arguments in call order, with iC5 stored as text.
            DispRecord(DispStack, 0) = "SALE-HQtr-Party Group Report|PMS|" & 3

            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = cn
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = dt1
            DispRecord(DispStack, 6) = dt2
            DispRecord(DispStack, 7) = sC1
            DispRecord(DispStack, 8) = sC2
            DispRecord(DispStack, 9) = sC3
            DispRecord(DispStack, 10) = CStr(iC5)

            ' The worker receives the settled dates, both MM/dd/yyyy strings, the three filter
            ' lists and the mode, and fills myform before it is shown.
            Call as_SaleReportHqtr_ProductGroupWise_1_191111(myform, cn, cdt1, cdt2, dt1, dt2, sC1, sC2, sC3, iC5, LoginOperator)
            Lform.Show()
            Lform = Nothing
            ' retval11 is cleared on each run so that it holds only this call's keys: "1" for the
            ' stack depth and "2" for the records.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            myconn.Close()
            Return retval11
        End With

	End Function
End Class
