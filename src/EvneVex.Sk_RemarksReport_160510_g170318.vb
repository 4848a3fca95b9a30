' Builds a bill-wise remarks report in the form's flex grid from a caller-supplied query, grouping
' invoices under yellow party heading rows. The records are ordered by party, and a change of
' party flushes the previous party's subtotal before a new heading is written. Each invoice's
' gross is added to both a per-party total and a grand total. The date-range caption is then set
' and the form is shown. Errors are resumed past throughout, so a failing step does not stop later
' steps.
Partial Public Class EvneVex
    Public Sub Sk_RemarksReport_160510_g170318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Sql As Object, ByVal P_TParty As Object, ByVal P_Sl As Object, ByVal LoginOperator As String)
        On Error Resume Next

        Dim Nd1, J, m_Party, OldParty As Object
        Dim Gtot, TGtot As Object

        Dim TInvNo, GInvNo As Object

        Dim Mcn As New ADODB.Connection
        Dim Mrs As New ADODB.Recordset

        Mcn.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        With myform.MSHFlexGrid1
            .Clear()
            .Rows = 2 : .set_Cols(4) : .FixedRows = 1

            ' J has not been assigned yet, so it is zero and the captions go into fixed row 0.
            .set_TextMatrix(J, 0, "PARTY NAME/INV NO") : .set_ColWidth(0, 3500) : .set_ColAlignment(0, 1) : .set_ColAlignmentFixed(0, 1)
            .set_TextMatrix(J, 1, "INV DATE") : .set_ColWidth(1, 1200) : .set_ColAlignment(1, 1) : .set_ColAlignmentFixed(1, 1)
            .set_TextMatrix(J, 2, "GROSS") : .set_ColWidth(2, 1500) : .set_ColAlignment(2, 7) : .set_ColAlignmentFixed(2, 1)
            .set_TextMatrix(J, 3, "REMARKS") : .set_ColWidth(3, 6000) : .set_ColAlignment(3, 1) : .set_ColAlignmentFixed(3, 1)
        End With

        ' The appended ORDER BY requires P_Sql to end without its own ordering clause; sorting by
        ' Party is what makes the party-change test group rows correctly. A static cursor gives a
        ' usable RecordCount.
        Mrs.Open("" & P_Sql & " Order By Party,Invdate,Invno", Mcn, ADODB.CursorTypeEnum.adOpenStatic)

        Nd1 = Mrs.RecordCount
        If Nd1 > 0 Then
            Do While Not Mrs.EOF
                m_Party = Mrs.Fields("Party").Value
                ' On the first record TInvNo and J are still empty, so Rows becomes 1 (header
                ' only) and the party heading lands on row 1. For later parties, a blank spacer
                ' row is added before the heading.
                If m_Party <> OldParty Then
                    ' A subtotal line is written only when the party had two or more invoices.
                    If TInvNo > 1 Then
                        J = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = J + 1
                        myform.MSHFlexGrid1.set_TextMatrix(J, 0, "TOTAL : " & Val(TInvNo))

                        myform.MSHFlexGrid1.set_TextMatrix(J, 2, Format(Val(TGtot), "########0.00"))

                    End If

                    If TInvNo > 0 Then
                        J = myform.MSHFlexGrid1.Rows
                    End If
                    myform.MSHFlexGrid1.Rows = J + 1
                    J = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = J + 1
                    myform.MSHFlexGrid1.set_TextMatrix(J, 0, Mrs.Fields("Party").Value)
                    myform.MSHFlexGrid1.Row = J
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    TInvNo = 0 : TGtot = 0
                End If

                OldParty = Mrs.Fields("Party").Value
                J = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = J + 1

                myform.MSHFlexGrid1.set_TextMatrix(J, 0, Mrs.Fields("Invno").Value)

                myform.MSHFlexGrid1.set_TextMatrix(J, 1, Format(Mrs.Fields("Invdate").Value, "dd/MM/yy"))
                myform.MSHFlexGrid1.set_TextMatrix(J, 2, Format(Mrs.Fields("Gross").Value, "########0.00"))

                ' Totals are summed from the formatted cell text, so each gross is rounded to two
                ' decimals before it is added.
                TGtot = Val(TGtot) + Val(myform.MSHFlexGrid1.get_TextMatrix(J, 2))

                Gtot = Val(Gtot) + Val(myform.MSHFlexGrid1.get_TextMatrix(J, 2))


                ' Null remarks are shown as an empty cell.
                myform.MSHFlexGrid1.set_TextMatrix(J, 3, IIf(Not IsDBNull(Mrs.Fields("Remarks").Value), Mrs.Fields("Remarks").Value, ""))

                TInvNo = TInvNo + 1
                GInvNo = GInvNo + 1

                Mrs.MoveNext()
            Loop

            If TInvNo > 1 Then
                J = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = J + 1

                myform.MSHFlexGrid1.set_TextMatrix(J, 0, "TOTAL : " & Val(TInvNo))

                myform.MSHFlexGrid1.set_TextMatrix(J, 2, Format(Val(TGtot), "########0.00"))


            End If

            ' The grand total follows a blank spacer row and appears only when there were at least
            ' two invoices overall.
            If GInvNo > 1 Then
                J = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = J + 1
                J = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = J + 1

                myform.MSHFlexGrid1.set_TextMatrix(J, 0, "GRAND TOTAL : " & Val(GInvNo))

                myform.MSHFlexGrid1.set_TextMatrix(J, 2, Format(Val(Gtot), "########0.00"))
            End If
        End If

        Mrs.Close()
        Mcn.Close()

        ' Adds a trailing empty row after the report body.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.FixedRows = 1

        myform.MSHFlexGrid1.Row = 1 : myform.MSHFlexGrid1.Col = 0

        myform.Label3.Text = "Bill Wise Remarks Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "Bill Wise Remarks Report"

        myform.Show()

        ' A state of 1 means the connection is still open, for instance when an earlier close did
        ' not take effect.
        If Mcn.State = 1 Then
            Mcn.Close()
        End If

    End Sub

End Class
