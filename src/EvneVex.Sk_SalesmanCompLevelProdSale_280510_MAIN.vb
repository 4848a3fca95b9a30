' Gathers a date range and filter choices, then runs the salesman/company-wise level product sale
' report and saves its parameters on a display stack. It opens its own ADODB connection and
' settles the period from the arguments, the company year range or a date dialog. It then loads a
' selection form with lookup lists and turns that form's ticks into a report mode and three
' comma-separated code lists. Those values go into DispRecord at the next DispStack slot and,
' unchanged, into Sk_SalesmanCompLevelProdSale_280510. Every return path closes the connection
' first.
Imports AxMSHierarchicalFlexGridLib
Imports MSHierarchicalFlexGridLib
Partial Public Class EvneVex
#Region "SK-SalesmanCompLevelProdSale-DataMaster"
    Public Function Sk_SalesmanCompLevelProdSale_280510_MAIN(ByVal myform As Object, _
                        ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                        ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                        Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' A failing statement is skipped and execution carries on with the next one, so a failed
        ' connection open or an unreadable grid cell leaves empty values instead of stopping the
        ' report.
        On Error Resume Next
        Dim myobject As New clsPmsErrorLog


        Dim mycon As New ADODB.Connection
        mycon.Open(constring)

        ' The calling form is late bound, so these members are resolved only at run time; its
        ' grid, label and caption are blanked before the new run fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        myform.Label3.Text = ""

        myform.text = ""

        ' cdt1 and cdt2 are not locals; all later steps read the period from them rather than from
        ' cddt1 and cddt2.
        cdt1 = cddt1
        cdt2 = cddt2 ' For Bug No 20100209 After this Dialog cdt1 , cdt2 direct Sk_callsave
        Dim m1 As String
        Dim master062, master05, master07, master11, dtp_master, AccModule, masteraccode, subcnt, zone1, Str11 As String
        Dim master09, master062str, masteraccodestr, myzone, myzone1, yearfrom, myobjstr As String
        Dim subcnt1, subcnt2, subcnt3, subcnt4, procs As String
        Dim yearto, temp, temp1, temp2, temp3 As DateTime
        Dim retval, counter, counter1, myyearcount As Integer

        ' When UseReportDateUniv is False, an unset date falls back to the company year and the
        ' date dialog is always shown. When it is True, the dialog appears only if a date is
        ' unset.
        If UseReportDateUniv = False Then  'bug no20100209

            Dim rsrmd5security As New ADODB.Recordset
            rsrmd5security.Open("SELECT yearfrom, yearto,prefix From company", mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' CDate("12:00:00 AM") equals the default Date, so this test catches a date that was
            ' never given. For example, passing two default dates makes the period the company's
            ' yearfrom to yearto.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rsrmd5security.Fields("yearfrom").Value
                cdt1.AddDays(-1) ''''''''''''''''''''''''''''For Bug No 20081002 
                cdt2 = rsrmd5security.Fields("yearto").Value
                cdt1.AddDays(1)
                ' temp2 is assigned only here. On every other path it keeps the default Date, and
                ' that value is what goes into slot 11 and into the report call.
                temp2 = rsrmd5security.Fields("yearfrom").Value   '''''' For CDateRange
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2 ' For Bug No 20100209 After this Dialog cdt1 , cdt2 direct Sk_callsave
            End If
            rsrmd5security.Close()
            'bug no 20100209
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                ' A dialog result of 5 abandons the report: the connection is closed and Nothing
                ' is returned.
                mycon.Close()
                Return Nothing
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    mycon.Close()
                    Return Nothing
                End If
            End If
        End If
        Dim bcallfrom As String
        Dim bcallto As String

        ' The dates are formatted month first, so 5 March 2010 becomes "03/05/2010".
        bcallfrom = Format(cdt1, "MM/dd/yyyy")
        bcallto = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        Dim bstr2 As String
        Dim bstr3 As String
        Dim bstr11 As String
        Dim bstr12 As String
        Dim bstr21 As String
        Dim bstr22 As String
        Dim bstr23 As String
        Dim bstr24 As String
        Dim bstr25 As String
        Dim bstr26 As String
        Dim bReportMode As Integer
        Dim bdfare As String
        Dim bdinvoiceno As String
        Dim bslevel As String
        Dim blevel As String
        Dim bcompany As String
        Dim bscompany As String
        Dim blevelsno As String
        Dim bscompsno As String
        Dim bssalesman As String
        Dim tmonth, tmonth1, tmonth2, tmonth3 As Date
        Dim brunmalik As String
        Dim bwithresult As String
        Dim bstrcompany As String
        Dim bsalesman As String
        Dim bhqtr As String
        Dim blookup As String

        ' These strings set up Sk_LoadCusparty: SQL for parties of account type 30, for ProdLevel4
        ' names and for companies that own products, along with captions such as "SALESMAN, PCODE"
        ' and widths such as "4000,2000".
        bstr2 = "|SL|SALE, TRANSFEROUT"
        bstr3 = "SELECT TYPE"
        bstr12 = "2000"
        bstr11 = "1"
        bstr22 = "Select Distinct Party.Pname As Company,PARTY.PCODE From party where accounttype=30 Order By Party.Pname"
        bstr21 = "SALESMAN, PCODE"
        bssalesman = "4000,2000"
        bscompany = "1,1"
        bstr26 = "SELECT Sname,SNO FROM ProdLevel4 ORDER BY Sname"
        bstr25 = "LEVEL, SNO"
        bstrcompany = "3000,2000"
        bcompany = "1,1"
        bstr24 = "Select Distinct Party.Pname As Company,PCODE From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        bstr23 = "COMPANY, PCODE"
        bsalesman = "4000,2000"
        bhqtr = "1,1"
        blevel = "Select Invoice/SalesMan/Lebel/HQtr/Company"
        Sk_ModCusparty.Sk_LoadCusparty(bstr2, 1, bstr3, bstr12, bstr11, 1, mycon, 0, "", "", bstr22, 0, bstr21, bssalesman, bstr22, 1, mycon, bstr26, 0, bstr25, bstrcompany, bcompany, 1, mycon, bstr24, 0, bstr23, bsalesman, bhqtr, 1, mycon, "", 0, 0, 0, 0, 0, 0, 0, False, blevel, "", "", False)

        Dim j, k, i, l As Object
        ' A ticked cbCheckReject skips all report work and drops through to the final close and
        ' Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' Rows 1 and 2 of the first grid pick the mode. Both ticked or both clear gives 3,
            ' only row 1 gives 1, and only row 2 gives 2.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                bReportMode = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    bReportMode = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        bReportMode = 2
                    End If
                End If
            End If
            counter1 = 0
            ' A grid holding only its header row offers no choices, so the report is abandoned.
            ' The same rule applies to grids 3 and 4 below.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                mycon.Close()
                Return Nothing
            End If
            ' Column 3 is collected from each row whose column 1 holds 1. With codes A, B and C
            ' and only B and C ticked, bslevel becomes "B,C".
            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 1) = 1 Then
                    If bslevel = "" Then
                        bslevel = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                    Else
                        bslevel = bslevel & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                    End If
                    counter = counter + 1
                    counter1 = counter1 + 1  ' For Bug No 20100409 Select All
                End If
            Next
            ' When no row is ticked, every row is taken, so with nothing ticked the list above
            ' becomes "A,B,C".
            If counter1 = 0 Then
                For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If bslevel = "" Then
                        bslevel = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                    Else
                        bslevel = bslevel & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                    End If
                    counter = counter + 1
                Next
            End If
            ' counter1 is reset for each grid so the select-all fallback is judged per grid, while
            ' counter keeps a running total across all three.
            counter1 = 0
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                mycon.Close()
                Return Nothing
            End If
            For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(k, 1) = 1 Then
                    If blevelsno = "" Then
                        blevelsno = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(k, 3)
                    Else
                        blevelsno = blevelsno & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(k, 3)
                    End If
                    counter = counter + 1
                    '''''''''''''''For Bug No 20100409 Select All
                    counter1 = counter1 + 1
                End If
            Next
            If counter1 = 0 Then
                For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If blevelsno = "" Then
                        blevelsno = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(k, 3)
                    Else
                        blevelsno = blevelsno & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(k, 3)
                    End If
                    counter = counter + 1
                Next
            End If
            counter1 = 0
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                mycon.Close()
                Return Nothing
            End If
            For k = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(k, 1) = 1 Then
                    If bscompsno = "" Then
                        bscompsno = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(k, 3)
                    Else
                        bscompsno = bscompsno & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(k, 3)
                    End If
                    counter = counter + 1
                    ''''' For Bug No 20100409 Select All
                    counter1 = counter1 + 1
                End If
            Next
            If counter1 = 0 Then
                For k = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If bscompsno = "" Then
                        bscompsno = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(k, 3)
                    Else
                        bscompsno = bscompsno & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(k, 3)
                    End If
                    counter = counter + 1
                Next
            End If
            ' The selection form is closed only after all three grids have been read.
            SK_FrmCusparty.Close()
            ' DispStack is a ByVal copy, so the increment here is local. Slot 0 holds the title,
            ' and slots 1 to 11 hold the form, connection string, dates, mode, the three code
            ' lists and temp2.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "SalesMan/Company Wise Level Product Sale Report|PMS|" & 5  'Message Disp In Report_Letter
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = bcallfrom
            DispRecord(DispStack, 4) = bcallto
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(bReportMode)
            DispRecord(DispStack, 8) = bslevel
            DispRecord(DispStack, 9) = blevelsno
            DispRecord(DispStack, 10) = bscompsno
            DispRecord(DispStack, 11) = CStr(temp2)
            ' The report is run with exactly the values just stored, plus the operator, menu path,
            ' legend and letter format, which are not saved on the stack.
            Sk_SalesmanCompLevelProdSale_280510(myform, constring, bcallfrom, bcallto, cdt1, cdt2, bReportMode, bslevel, blevelsno, bscompsno, temp2, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            ' retval11 is cleared and refilled from DispStack and DispRecord, then returned. It is
            ' the only non-Nothing result this function gives.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            mycon.Close()
            Return retval11
        End If
        ' This point is reached only when cbCheckReject was ticked.
        mycon.Close()
        Return Nothing
    End Function
#End Region
End Class
