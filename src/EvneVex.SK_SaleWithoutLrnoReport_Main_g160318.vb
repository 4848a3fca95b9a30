' Gathers the inputs for the SaleWithoutLrno report and passes them on. It clears the caller's
' grid and settles the date range from the given dates, from the company year or from a date
' dialog. It then opens the range-selection form and turns the two flags read back from it into a
' mode of 1, 2 or 3. The dates, their MM/dd/yyyy strings and the mode go to
' SK_SaleWithoutLrnoReport_g160318, which receives the connection string rather than this method's
' connection.
Partial Public Class EvneVex

        Public Sub SK_SaleWithoutLrnoReport_Main_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date,
                                                   ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, _
                                                    Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                                                    Optional ByVal letterformat As Integer = 0)
            ' Any runtime error, such as a failed Open or a grid cell that is not numeric, moves
            ' on to the next statement instead of stopping the routine.
            On Error Resume Next

            Dim cn2 As New ADODB.Connection
            cn2.Open(constring)
            ' The grid is emptied to zero rows and columns so that no earlier output stays
            ' visible.
            myform.mshflexgrid1.rows = 0
            myform.mshflexgrid1.set_Cols(0)


            Dim flag1 As Object
            Dim mystring1, mystring2 As Object
            flag1 = myform
            cdt1 = cddt1
            cdt2 = cddt2


            ' When UseReportDateUniv is False, missing dates are filled from the company's
            ' yearfrom and yearto.
            If UseReportDateUniv = False Then
                Dim rs1 As New ADODB.Recordset

                mystring1 = "SELECT yearfrom, yearto,prefix From company"
                rs1.Open(mystring1, cn2, ADODB.CursorTypeEnum.adOpenStatic)

                ' An unset Date shows as 12:00:00 AM, so a blank bound is treated as not supplied.
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                    cdt1 = rs1("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = rs1("yearto").Value
                    cdt1.AddDays((1))
                    h_cdt1 = rs1("yearfrom").Value
                    cdt1.AddDays((-1))
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                rs1.Close()
                ' A dialog result of 5 ends the run, and the connection is closed first.
                If Sk_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Sub
            Else
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Sub
                End If
            End If

            ' The text forms are built before the IsDate checks and are passed on alongside the
            ' Date values.
            mystring1 = Format(cdt1, "MM/dd/yyyy")
            mystring2 = Format(cdt2, "MM/dd/yyyy")
            cddt1 = cdt1
            cddt2 = cdt2


            If IsDate(cdt1) = False Then Exit Sub
            If IsDate(cdt2) = False Then Exit Sub


            Dim mypara As Object

            Dim order As Object
            Dim style As Object
            Dim text1 As Object




            Dim varx4 As Object

            'OPen Customerparty Load Form
            mypara = "|SL|SALE,TRANSFEROUT"
            order = "1"
            style = "3000"
            text1 = "SELECT THE RANGE"

            Sk_LoadCusparty(CType(mypara, String), CType(1, Long), CType(text1, String), CType(style, String), CType(order, String), CType(1, Long), cn2, _
                            0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", _
                            0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            ' If the form was rejected, only the connection is closed and no report runs.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn2.Close()

            Else
                If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then Exit Sub

                ' Matching flags in rows 1 and 2, whether 1 and 1 or 0 and 0, give mode 3. A 1 in
                ' row 1 alone gives 1, and a 1 in row 2 alone gives 2.
                If (CType(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1), Double) = 1 And CType(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1), Double) = 1) Or (CType(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1), Double) = 0 And CType(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1), Double) = 0) Then
                    varx4 = 3

                ElseIf CType(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1), Double) = 1 Then
                    varx4 = 1

                ElseIf CType(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1), Double) = 1 Then
                    varx4 = 2
                End If
                flag1 = Nothing

                ' The connection is closed here because the report call is given only constring.
                If cn2.State = 1 Then cn2.Close()

                SK_SaleWithoutLrnoReport_g160318(myform, constring, cdt1, cdt2, mystring1, mystring2, varx4, LoginOperator)

            End If
        End Sub



    End Class
