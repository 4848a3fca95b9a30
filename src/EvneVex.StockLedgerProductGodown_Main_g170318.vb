' Sums one size column from the sizedata table for a product batch, and drives a
' product-and-godown stock ledger report. The report routine settles the date range, lets the user
' pick products and godowns on the shared selection form, then hands the choices to
' StockLedgerProductGodown. Each checked product's column 2 text goes into the temp table, which
' is emptied first, and its column 5 text into a comma list. Both routines open a connection from
' the passed string and run under On Error Resume Next, so a failing step is skipped silently.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns the sum of the column named by SizeNo over rows that match all four keys, or 0 when
    ''' the sum is null. Only the column name is spliced into the SQL. It is trimmed and any ] is
    ''' doubled so it stays inside the brackets: the name a]b becomes [a]]b]. The four keys are sent
    ''' as parameters.
    ''' </summary>
    Public Function ShowCalSizeQty(ByVal constring As Object, ByVal Recordof As Object, ByVal RNo As Object, ByVal Pno1 As Object, ByVal BatNo As Object, ByVal SizeNo As Object)

        On Error Resume Next

        Dim LwSizeNo As String
        Dim lsrs As New ADODB.Recordset
        Dim lscat As New clsPmsErrorLog
        Dim lscon As New ADODB.Connection

        lscon.Open(constring)

        LwSizeNo = SizeNo
        Dim lscmd As New ADODB.Command
        Dim lwRecordof As String = LTrim(Recordof & "")
        Dim lwRNo As String = LTrim(RNo & "")
        Dim lwBatNo As String = LTrim(BatNo & "")
        lscmd.ActiveConnection = lscon
        lscmd.CommandText = "select sum([" & Replace(LTrim(RTrim(LwSizeNo)), "]", "]]") & "]) as stot  from sizedata where recordof = ? and rno = ? and pno1 = ? and batchno = ?"
        ' Text parameters get a size of at least 1, so an empty key still gives a valid parameter.
        ' Appending "" turns a null key into an empty string.
        lscmd.Parameters.Append(lscmd.CreateParameter("recordof", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(lwRecordof)), lwRecordof))
        lscmd.Parameters.Append(lscmd.CreateParameter("rno", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(lwRNo)), lwRNo))
        ' Pno1 is sent as a double, not as text like the other keys.
        lscmd.Parameters.Append(lscmd.CreateParameter("pno1", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, , CDbl(Pno1)))
        lscmd.Parameters.Append(lscmd.CreateParameter("batchno", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(lwBatNo)), lwBatNo))
        lsrs.Open(lscmd, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If IsDBNull(lsrs.Fields("stot").Value) = True Then
            If lscon.State = 1 Then lscon.Close()
            ShowCalSizeQty = 0
        Else
            If lscon.State = 1 Then lscon.Close()
            ShowCalSizeQty = lsrs.Fields("stot").Value
        End If


    End Function

    ''' <summary>
    ''' Settles the date range, gathers the product and godown choices, and passes them on. Any exit
    ''' before the last line ends without running the report.
    ''' </summary>
    Public Sub StockLedgerProductGodown_Main_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                                     ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        On Error Resume Next

        Dim lwrs As New ADODB.Recordset
        Dim lwrs11 As New ADODB.Recordset
        Dim lwrs_2 As New ADODB.Recordset
        Dim lwrs2 As New ADODB.Recordset
        Dim lscon As New ADODB.Connection
        Dim lwqry As String
        Dim lwwidth, lwindex As String
        Dim innercount, outercount As Object

        lscon.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        cdt1 = cddt1
        cdt2 = cddt2
        ' Unless the universal report dates are in use, a missing date falls back to the company
        ' year bounds. A value that is not a date, or is midnight only, counts as missing. The
        ' date dialog is then shown, and a return of 5 closes the connection and cancels.
        If UseReportDateUniv = False Then
            Dim lwyr As New ADODB.Recordset
            lwqry = "SELECT yearfrom, yearto,prefix From company"
            lwyr.Open(lwqry, lscon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = lwyr.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = lwyr.Fields("yearto").Value
                cdt1.AddDays(+1)
                h_cdt1 = lwyr.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            lwyr.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then lscon.Close() : Exit Sub
        Else
            ' With universal dates, the dialog appears only when a date is missing, and 5 again
            ' cancels.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then lscon.Close() : Exit Sub
            End If
        End If
        Dim lwcdt1, lwcdt2 As Object
        ' The dates are also passed as MM/dd/yyyy text, so the 5th of March becomes 03/05 followed
        ' by the year.
        lwcdt1 = Format(cdt1, "MM/dd/yyyy")
        lwcdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then
            Exit Sub
        End If

        If IsDate(cdt2) = False Then
            Exit Sub
        End If

        ' The temp table is emptied so it holds only the products selected in this run.
        lwrs2.Open("delete * from temp", lscon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        innercount = 0
        outercount = 0

        Dim lwrs6 As New ADODB.Recordset
        Dim lwrs9 As New ADODB.Recordset
        Dim lwrs10 As New ADODB.Recordset

        lwqry = "SELECT product.pname As Product,party.pname As Company,product.groupname As Grp,Product.pno1 As Pno1, Product.pno As Pno FROM product LEFT JOIN party ON product.company = party.pcode Order By Product.Pname"
        lwindex = "PRODUCT NAME,COMPANY,GROUP,NO,CODE"
        lwwidth = "3500,3500,2000,1000,1000"
        ' The shared selection form shows products in its first grid and godown names in its
        ' third. Its state is read back once this call returns.
        Call Sk_LoadCusparty(lwqry, 0, lwindex, lwwidth, "1,1,1,1,1", 1, lscon, 1, "", "", "", 0, "", "", "", 0, Nothing, "SELECT GodownName As GName from Godown", 0, "SELECT", "2500", "1", 2, lscon, "", 0, "", "", "", 0, Nothing, "PRODUCT / GODOWN SELECTION", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Dim AllProduct As Object
        Dim LineNo As Object
        Dim CntGodown As Object
        Dim lsg26 As Object
        ' A checked reject box cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Sub
        End If
        With SK_FrmCusparty.MSHFlexGrid1
            ' A grid holding only its header row leaves nothing to choose, so the report stops.
            If .rows = 1 Then Exit Sub

            If .rows = 1 Then Exit Sub

            For LineNo = 1 To .rows - 1
                ' A value of 1 in column 1 marks a checked row. Column 5 values are joined with
                ' commas, so rows holding 12 and 15 give 12,15.
                If .TextMatrix(LineNo, 1) = 1 Then
                    If AllProduct = "" Then
                        AllProduct = .TextMatrix(LineNo, 5)
                    Else
                        AllProduct = AllProduct & "," & (.TextMatrix(LineNo, 5))
                    End If
                    Dim lwins As New ADODB.Command
                    Dim lwdstring As String = .TextMatrix(LineNo, 2) & ""
                    lwins.ActiveConnection = lscon
                    lwins.CommandText = "insert into temp (dstring ) values( ? )"
                    lwins.Parameters.Append(lwins.CreateParameter("dstring", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(lwdstring)), lwdstring))
                    lwins.Execute()
                    innercount = innercount + 1
                    outercount = outercount + 1
                End If
            Next
        End With
        ' For godowns, only a count and the column 2 text of the last checked row in grid order
        ' are kept.
        With SK_FrmCusparty.MSHFlexGrid3
            If .rows = 1 Then Exit Sub
            CntGodown = 0
            For LineNo = 1 To .rows - 1
                If .TextMatrix(LineNo, 1) = 1 Then
                    lsg26 = .TextMatrix(LineNo, 2)
                    CntGodown = CntGodown + 1
                End If
            Next
        End With
        SK_FrmCusparty.Close()
        ' With no godown checked there is no report, although the product list may still be empty
        ' at this point.
        If CntGodown = 0 Then Exit Sub
        If lscon.State = 1 Then lscon.Close()
        ' The connection is closed before the collected dates, godown and product list are handed
        ' to the report routine.
        StockLedgerProductGodown(myform, constring, cdt1, cdt2, lwcdt1, lwcdt2, lsg26, AllProduct, LoginOperator)
    End Sub

End Class
