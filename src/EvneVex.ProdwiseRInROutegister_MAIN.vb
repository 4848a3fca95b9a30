' Prepares and launches a party-wise inward/outward register report. The function opens an ADO
' connection and settles the report date range, either from the company year or from the dates
' passed in, through a date dialog that can cancel the run. It then shows a party picker loaded
' from the party table and joins the chosen party codes into a comma-separated list. Last, it
' pushes the report parameters onto the caller's display stack and calls ProdwiseRInROutegister
' with that list.
Partial Public Class EvneVex

    Function ProdwiseRInROutegister_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next

        Dim retval As Object, i As Object
        Dim ob As New clsPmsErrorLog


        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' Empties the grid on the passed form before any report output.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""
        myform.text = ""
        Dim myqry1 As String, itemlist2 As String, itemlist22 As String, itemlist23 As String, tblName As String, tblHead As String, itemfilter2 As String, itemfilter22 As String, itemfilter23 As String
        Dim filter_string As String = "", filter_string2 As String = "", filter_string21 As String = "", filter_string22 As String = "", filter_string23 As String = ""
        Dim rptheader1 As String = "", rptheader2 As String = ""
        Dim rec_count As Integer = 0, rec_count2 As Integer = 0, rec_count21 As Integer = 0, rec_count22 As Integer = 0, rec_count23 As Integer = 0

        Dim open_date As Date, tempdate As Date

        'For login Company ID
        Dim coid As Integer = 0
        coid = 0

        cdt1 = cddt1
        cdt2 = cddt2

        ' A default Date, which prints as 12:00:00 AM, counts as an unset bound here and in the
        ' other branch.
        If Not (UseReportDateUniv) Then     '''If Not both reportdate of report browser and universal date are not used

            Dim rs As New ADODB.Recordset
            myqry1 = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(myqry1, cn, 3)
            ' If either bound is unset, both come from the first company row, and open_date gets
            ' yearfrom. Only this path sets open_date; otherwise it keeps its default.
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value)
                cdt1.AddDays(+1)
                open_date = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A return of 5 from the date dialog ends the run: the connection is closed and no
            ' report is built.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Return retval
            End If

        Else        '''If Not both reportdate of report browser and universal date are used

            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Return retval
                End If
            End If

        End If

        ' The headers use month-first text, so 5 March 2024 becomes 03/05/2024.
        rptheader1 = Format(cdt1, "MM/dd/yyyy")
        rptheader2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' The picker lists parties of account type 1 or 2, sorted by name, with the name column at
        ' width 5000 and the code column at 2000.
        itemlist2 = "select party.PNAME,PARTY.PCODE from party where accounttype=1 or accounttype=2 ORDER BY PNAME"
        itemlist22 = "5000,2000"
        itemlist23 = "1,1"
        itemfilter2 = "PARTY NAME, PCODE"
        tblHead = "Select Party Wise Report"

        Sk_LoadCusparty(itemlist2, 0, itemfilter2, itemlist22, itemlist23, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, tblHead, "", "", False)

        ' Rejecting the picker closes the connection and falls through to return retval.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
        Else

            Dim dd As Integer = 0, transclm As String = ""
            Dim r As Integer = 0
            Dim postransbooks As String = ""
            Dim transbooks As String = ""

            dd = 0


            ' A single row is only the header, so there are no parties to choose.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Return retval
            End If

            ' A row whose column 1 reads 1 is ticked, and its column 3 code is appended. Ticking
            ' codes A1 and B2 gives "A1,B2".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                    If postransbooks = "" Then
                        postransbooks = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        postransbooks = postransbooks & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If

                    r = r + 1

                    dd = dd + 1

                End If
            Next
            ' With nothing ticked, every listed party's code goes into the list.
            If dd = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If postransbooks = "" Then
                        postransbooks = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        postransbooks = postransbooks & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    r = r + 1
                Next
            End If
            SK_FrmCusparty.Close()


            cn.Close()

            ' DispStack is passed by value, so the new depth reaches the caller only through
            ' retval11. DispRecord is an array, so the slots written here are visible to the
            ' caller.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "HQtr / Party Wise Sale Report" & "|" & "PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = rptheader1
            DispRecord(DispStack, 4) = rptheader2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = filter_string
            DispRecord(DispStack, 8) = CStr(coid)
            DispRecord(DispStack, 9) = CStr(open_date)
            ' postransbooks carries the comma-separated party codes that the report is built from.
            ProdwiseRInROutegister(myform, constring, rptheader1, rptheader2, cdt1, cdt2, postransbooks, coid, open_date, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            ' The stack depth and record array are stored in retval11 so the caller can find the
            ' new frame.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        End If

        Return retval

    End Function


End Class
