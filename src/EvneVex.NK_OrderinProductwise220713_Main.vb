' Collects the inputs for a product-wise order-in report and then runs it. It opens an ADODB
' connection and clears the caller's form. It settles the date range from the passed dates, the
' company year or a date dialog. It lists the parties with orders in that range for the user to
' pick from, and joins the picked rows' column 3 values into a comma-separated list. It then
' pushes the request onto the display stack, calls NK_Orderinprodcutwise220713, and returns the
' new stack depth and record array through retval11.
Imports System.Collections.Specialized


Partial Public Class EvneVex

    Public Function NK_OrderinProductwise220713_Main(ByVal myform As Object, _
      ByVal constring As String, _
      ByVal UseReportDateUniv As Boolean, _
      ByVal cddt1 As Date, ByVal cddt2 As Date, _
      ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, _
      Optional ByVal RptMenuPath As String = "", _
      Optional ByVal RptLegend As String = "", _
            Optional ByVal letterformat As Integer = 0)
        ' Any failing step, such as a bad connection string or a missing field, is skipped
        ' silently and execution continues at the next line.
        On Error Resume Next
        Dim xcon As ADODB.Connection
        Dim ws2 As New clsPmsErrorLog

        xcon = New ADODB.Connection
        xcon.Open(constring)
        ' Empties the caller's grid, label and title so that nothing from an earlier report stays
        ' visible while the new one is prepared.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""
        myform.text = ""
        '----------------------------------------------------------
        cdt1 = cddt1
        cdt2 = cddt2


        Dim SELECTSTR As String
        Dim selection As String
        Dim SqlRecord As ADODB.Recordset

        ' Function to show select the date range on first screen
        'and check the existence of record in table
        Dim stdt1 As String, stdt2 As String
        Dim xxyear As Date

        ' Without the universal report date, the company table supplies yearfrom and yearto
        ' whenever either passed date is missing or equals "12:00:00 AM", which is how an unset
        ' Date converts to text.
        If UseReportDateUniv = False Then
            SqlRecord = New ADODB.Recordset
            SELECTSTR = "SELECT yearfrom, yearto,prefix From company"
            SqlRecord.Open(SELECTSTR, xcon, ADODB.CursorTypeEnum.adOpenStatic)

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then 'to become 00:00 1st day of year

                cdt1 = SqlRecord.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = SqlRecord.Fields("yearto").Value
                cdt1.AddDays(1)
                xxyear = SqlRecord.Fields("yearfrom").Value '// for insert bf data
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            SqlRecord.Close()
            ' If the date dialog returns 5, the connection is closed and the function exits with
            ' no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                xcon.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then 'to become 00:00 1st day of year
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    xcon.Close()
                    Exit Function
                End If
            End If
        End If

        'assign new days
        stdt1 = Format(cdt1, "MM/dd/yyyy")
        ' Month-first text is the form used between the # delimiters of the queries below.
        stdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        ' The RIGHT JOIN keeps orders whose pcode has no party row. The UNION adds a 'BLANK' row
        ' with pcode 0, so the list is never empty while orderin has rows.
        SELECTSTR = "SELECT DISTINCT(party.pname),party.pcode FROM (party RIGHT JOIN orderIN ON OrderIn.pcode=party.pcode) WHERE " & _
                    " ORDERIN.[DATE] between # " & stdt1 & "# and # " & stdt2 & "# " & _
                    " union select 'BLANK' as pname,0 as pcode from orderin order by pname"

        selection = "Select Party Wise Report"
        Call Sk_LoadCusparty(SELECTSTR, 0, "PARTY NAME,PCODE", "3000,2000", "1,1", 1, xcon, 0, "", "", "", AccountsGroup.AllGroups, "", "", "", SelectStateCityArea.AllArea, Nothing, "", SelectSubAreaList.AllSubAreaType, "", "", "", SelectStateCityArea.AllArea, Nothing, "", SelectSubAreaList.AllSubAreaType, "", "", "", StaffList.AllOperator, Nothing, "", 0, 0, 0, 0, SelectReportNumber.ALL, sortbyField.PCODE, SortbycomAddCom.ACCODE, False, selection, "", "", False)
        'remove reject
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            ' Ticking the reject box on the party form abandons the report.
            xcon.Close()
            Exit Function

        Else 'don,t remove unselect from select
            Dim i1 As Object
            Dim chk1 As Integer
            Dim remflag As Integer
            Dim remarks As String
            remflag = 0

            ' A grid with only its header row has no parties to choose from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                xcon.Close()
                Exit Function 'nothing select
            End If

            'purpose to remove if party not selected
            '--------------------------------------
            For i1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 'top Select
                ' A value of 1 in column 1 marks a ticked row. For example, ticked rows with 12
                ' and 15 in column 3 give remarks "12,15".
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i1, 1) = 1 Then
                    If remarks = "" Then
                        remarks = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i1, 3)
                    Else
                        remarks = remarks & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i1, 3)
                    End If
                    chk1 = chk1 + 1
                    remflag = remflag + 1
                End If
            Next

            '--------------------------------------
            If remflag = 0 Then
                ' When nothing is ticked, every listed row is used, which has the same effect as
                ' selecting all parties.
                For i1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 ' Rejected
                    If remarks = "" Then
                        remarks = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i1, 3)
                    Else
                        remarks = remarks & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i1, 3)
                    End If
                    chk1 = chk1 + 1
                Next
            End If
            '---------------------------------------

            If remarks = "" Then
                xcon.Close()
                Exit Function
            End If

            'now close
            xcon.Close()

            ' DispStack is passed by value, so the caller gets the new depth only through
            ' retval11.
            DispStack = DispStack + 1 ' increment stack
            ' Slot 0 holds the report title and tags, and slots 1–7 hold the form, the connection
            ' string, both date strings, both dates and the party list.
            DispRecord(DispStack, 0) = "Sale Order Product Wise [Special Other Report]|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = stdt1 'param1 = fm dt
            DispRecord(DispStack, 4) = stdt2 'param2 = to dt
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = remarks


            If remarks = "" Then
                Exit Function
            End If

            ' Runs the report with the same range and party list that were just stored on the
            ' stack.
            NK_Orderinprodcutwise220713(myform, constring, stdt1, stdt2, cdt1, cdt2, remarks, LoginOperator, RptMenuPath, RptLegend, letterformat)
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
        '----------------------------

    End Function

End Class
