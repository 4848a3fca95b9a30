' Produces stock figures through ADO queries, as part of the EvneVex class. RG_ReturnNoCase takes
' a prefixed document number, picks a detail table by its three-letter prefix, and sums billed
' plus free quantity per product. It then reduces those sums through CaseConv to one dash-joined
' pair of totals. RG_GodownWiseStock gathers report dates and a party selection from dialog forms,
' pushes the request onto the caller's display stack, and hands off to a company-wise or a plain
' godown-wise report builder. Both functions open their own connection from the passed string and
' close it before each return, and they share the class-level cdt1, cdt2 and retval11.
Imports AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
Imports MSHierarchicalFlexGridLib.MSHFlexGrid
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Text.RegularExpressions
Partial Public Class EvneVex

#Region "RG_ReturnNoCase Function"
    ''' <summary>
    ''' Returns "" for an unknown prefix, otherwise a string "tp-tw" built from the per-product
    ''' CaseConv results; the return type is untyped Object.
    ''' </summary>
    Function RG_ReturnNoCase(ByVal invno As String, ByVal constring As String)
        ' Runtime errors here are passed over, so a failing step does not stop the function.
        On Error Resume Next

        Dim rs As New ADODB.Recordset
        Dim i As Integer
        Dim cellvalue As String
        Dim RepTable As String
        Dim ws As String
        Dim tw As Double
        Dim tp As Double

        Dim myarray() As Object
        Dim Splstring() As String

        Dim tstr1 As String
        Dim tstr As String
        Dim pWerror As New clsPmsErrorLog

        Dim clsConn As New ADODB.Connection
        clsConn.Open(constring)
        rs = New ADODB.Recordset
        RG_ReturnNoCase = ""
        RepTable = ""
        cellvalue = ""
        ws = ""
        tstr1 = ""

        ' The number is the second dash-separated segment of invno, so "SAL-123" gives "123" and
        ' "SAL-12-A" gives "12"; quotes are doubled so the text can sit inside a SQL literal.
        tstr = Split(invno, "-")(1)
        tstr = LTrim(RTrim(tstr))
        tstr = Replace(tstr, "'", "''")
        ' Each branch groups by product name and noofcase, so a product appears once per case
        ' size. The left join keeps detail lines with no matching product, with Null name and case
        ' size.
        If Microsoft.VisualBasic.Left(invno, 3) = "SAL" Then
            ws = "select product.pname,product.noofcase,sum(saledetail.quantity+saledetail.freequantity) as qty" & _
                    " from saledetail left join product on saledetail.pno1=product.pno1" & _
                    " where saledetail.invno='" & tstr & "'" & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "PUR" Then
            ws = "select product.pname,product.noofcase,sum(purchasedetail.qtybilled+purchasedetail.qtyfree) as qty" & _
                    " from purchasedetail left join product on purchasedetail.pno1=product.pno1" & _
                    " where purchasedetail.sno='" & tstr & "'" & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "PAC" Then
            ws = "select product.pname,product.noofcase,sum(packdetail.quantity+packdetail.freequantity) as qty" & _
                    " from packdetail left join product on packdetail.pno1=product.pno1" & _
                    " where packdetail.invno='" & tstr & "'" & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "SMP" Then
            ws = "select product.pname,product.noofcase,sum(sampledetail.quantity+sampledetail.freequantity) as qty" & _
                    " from sampledetail left join product on sampledetail.pno1=product.pno1" & _
                    " where sampledetail.invno='" & tstr & "'" & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "TOU" Then
            ws = "select product.pname,product.noofcase,sum(transferoutdetail.quantity+transferoutdetail.freequantity) as qty" & _
                    " from transferoutdetail left join product on transferoutdetail.pno1=product.pno1" & _
                    " where transferoutdetail.invno='" & tstr & "'" & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "TIN" Then
            ws = "select product.pname,product.noofcase,sum(transferindetail.qtybilled+transferindetail.qtyfree) as qty" & _
                    " from transferindetail left join product on transferindetail.pno1=product.pno1" & _
                    " where transferindetail.sno='" & tstr & "'" & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "CDT" Then
            ws = "select product.pname,product.noofcase,sum(creditdetail.quantity+creditdetail.quantityfree) as qty" & _
                    " from creditdetail left join product on creditdetail.pno1=product.pno1" & _
                    " where creditdetail.creditno='" & tstr & "'" & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "DBT" Then
            ws = "select product.pname,product.noofcase,sum(debitdetail.quantity+debitdetail.quantityfree) as qty" & _
                    " from debitdetail left join product on debitdetail.pno1=product.pno1" & _
                    " where debitdetail.creditno='" & tstr & "'" & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "CHL" Then
            ws = "select product.pname,product.noofcase,sum(challandetail.qtybilled+challandetail.qtyfree) as qty" & _
                    " from challandetail left join product on challandetail.pno1=product.pno1" & _
                    " where challandetail.sno='" & tstr & "'" & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "ROU" Then
            ' ROU and RIN compare the number as a numeric value through Val, so non-numeric text
            ' becomes 0 rather than a quoted string.
            ws = "select product.pname,product.noofcase,sum(replaceoutdetail.quantity+replaceoutdetail.freequantity) as qty" & _
                    " from replaceoutdetail left join product on replaceoutdetail.pno1=product.pno1" & _
                    " where replaceoutdetail.invno=" & Val(tstr) & _
                    " group by product.pname,product.noofcase"
        ElseIf Microsoft.VisualBasic.Left(invno, 3) = "RIN" Then
            ws = "select product.pname,product.noofcase,sum(replaceindetail.quantity+replaceindetail.quantityfree) as qty" & _
                    " from replaceindetail left join product on replaceindetail.pno1=product.pno1" & _
                    " where replaceindetail.creditno=" & Val(tstr) & _
                    " group by product.pname,product.noofcase"
        End If


        ' No known prefix means no query, and the caller gets "".
        If ws = "" Then clsConn.Close() : Exit Function
        rs = Nothing
        rs = New ADODB.recordset
        ' Cursor type 3 (static) is used so that RecordCount returns the real row count needed to
        ' size myarray.
        rs.Open(ws, clsConn, 3)
        Dim t As Integer = 0
        t = rs.recordcount
        ' ReDim myarray(t) makes t+1 slots while only t are filled, which is why the summing loop
        ' stops at UBound - 1.
        ReDim myarray(t)
        i = 0
        ws = ""
        While rs.eof = False
            ' Each CaseConv result is later split on "-", so it is expected to be a dash-joined
            ' pair.
            myarray(i) = CaseConv(Val(rs("noofcase").value), Val(rs("qty").value), 0)
            i = i + 1
            rs.movenext()
        End While
        If Not (IsNothing(rs)) Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.close()
            rs = Nothing
        End If

        ' Worked example: entries "2-3" and "0-5" give tp = 2 and tw = 3 + 5 = 8. An entry without
        ' a dash has UBound 0 and is ignored in both branches.
        For i = 0 To UBound(myarray) - 1
            Splstring = Split(myarray(i), "-")
            ' The string segment is compared numerically with 0, so "0" takes the Else branch,
            ' where only the second part is added.
            If Splstring(0) <> 0 Then
                If UBound(Splstring) <> 0 Then
                    tp = tp + Val(Splstring(0))
                    tw = tw + Val(Splstring(1))
                End If
            Else
                If UBound(Splstring) <> 0 Then
                    If Splstring(1) <> 0 Then tw = tw + Val(Splstring(1))
                End If
            End If


        Next
        ' For the example above, this returns "2-8".
        RG_ReturnNoCase = tp & "-" & tw
        If clsConn.State = ADODB.ObjectStateEnum.adStateOpen Then clsConn.Close()
    End Function
#End Region

#Region "Godown Wise Stock Report"
    '------------------------------------------------------------------------------
    '------------------------------------------------------------------------------

    Function RG_GodownWiseStock(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next

        Dim pWerror As New clsPmsErrorLog

        Dim clsConn As New ADODB.Connection
        clsConn.Open(constring)
        ' The output grid, label and caption are cleared before any dialog, so an aborted run
        ' leaves the form empty.
        With myform
            .mshflexgrid1.rows = 0
            .mshflexgrid1.set_cols(0)
            .Label3.Text = ""
            .text = ""
        End With
        Dim rs As New ADODB.Recordset

        ' cdt1 and cdt2 are class-level and hold the working dates for the rest of the function.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim RepTable As String

        Dim dt1 As String
        Dim dt2 As String
        Dim cno As String
        Dim i As Object
        Dim pWCol As String
        Dim pWidth As String
        Dim pWval As String
        Dim pwshow As String
        Dim pWord As String
        Dim pACol As String
        Dim pgTitle As String
        Dim Srtname As String
        Dim Summa As Boolean
        Dim Frmqty As Integer
        Dim Rccount As Integer
        Dim tstr As String
        Dim cmpwisestk As Boolean
        Dim tempstring As String
        Dim rscompany As ADODB.Recordset
        Dim cnt As Integer
        Dim CompCode As String

        RG_GodownWiseStock = Nothing


        ' Without the shared report dates, missing dates fall back to the company's yearfrom and
        ' yearto.
        If UseReportDateUniv = False Then
            'Date for Report Querry
            rscompany = New ADODB.Recordset
            Dim compsqlstr, prefix As String
            compsqlstr = "SELECT yearfrom, yearto,prefix From company"
            rscompany.Open(compsqlstr, clsConn, 3)
            ' An unset Date equals "12:00:00 AM", so default dates count as missing here.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscompany.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim dt As Date = rscompany.Fields("yearfrom").Value
                cdt1.AddDays(0 - 1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscompany.Close()
            ' A dialog result of 5 ends the run with the connection closed and Nothing returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then clsConn.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then clsConn.Close() : Exit Function
            End If
        End If
        ' The dates become MM/dd/yyyy strings, which are stored on the display stack and passed to
        ' the report builders.
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' Only parties with accounttype 2 are offered. The column name, width and value strings
        ' are comma lists matched by position, here "Company" at width 2800 and "Code" at width
        ' 800.
        RepTable = "select pname,pcode from party where accounttype=2 order by pname "

        pWCol = "Company,Code"
        pWval = "1,1"
        pWidth = "2800,800"
        pACol = "|SL|BATCH WISE "
        pgTitle = "Select"
        pwshow = "1"
        pWord = "1800"
        cmpwisestk = False

        Summa = False
        tempstring = "Select Company Batch Wise Report"
        Sk_LoadCusparty(RepTable, 0, pWCol, pWidth, pWval, 1, clsConn, 0, "", "CompanyWise", pACol, 1, pgTitle, pWord, pwshow, 1, clsConn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, tempstring, "", "", False)
        ' Ticking reject in the picker aborts, and Nothing is returned.
        If (SK_FrmCusparty.cbCheckReject.Checked) Then
            clsConn.Close()
            Exit Function
        End If
        Frmqty = 0
        ' A grid holding only its header row leaves nothing to choose, so the run stops.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then clsConn.Close() : Exit Function
        ' Column 1 holds the tick (1) and column 3 holds the code. With A1 and C3 ticked and B2
        ' not, cno becomes "A1,C3".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If cno = "" Then cno = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3) Else cno = cno & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Rccount = Rccount + 1
                Frmqty = Frmqty + 1
            End If
        Next
        ' If no row is ticked, every listed code is used.
        If Frmqty = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cno = "" Then cno = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3) Else cno = cno & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Rccount = Rccount + 1
            Next
        End If
        ' Check1 chooses between the company-wise builder and the plain builder.
        If SK_FrmCusparty.Check1.Checked = True Then
            cmpwisestk = True
        Else
            cmpwisestk = False
        End If

        ' The first data cell of the second grid sets the Summa flag that both builders receive.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            Summa = True
        Else
            Summa = False
        End If
        ' The picker is closed only after all of its grids and checkboxes have been read.
        SK_FrmCusparty.Close()
        If cmpwisestk = True Then
            ' Slot 0 holds a "title|PMS|5" tag, and slots 1 to 8 hold the form, connection string,
            ' both date strings, both raw dates, cno and Summa.
            DispStack += 1
            DispRecord(DispStack, 0) = "Comapny Wise Godown Wise Stock|PMS|" & 5

            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = dt1
            DispRecord(DispStack, 4) = dt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = cno
            DispRecord(DispStack, 8) = CStr(Summa)


            RG_GodownWiseStockwithcompany(myform, constring, dt1, dt2, cdt1, cdt2, cno, Summa, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        Else
            ' The plain layout has no party list, so Summa moves up to slot 7.
            DispStack += 1
            DispRecord(DispStack, 0) = "Godown Wise Stock|PMS|" & 5

            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = dt1
            DispRecord(DispStack, 4) = dt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(Summa)
            RG_GodownWiseStockwithoutcompany(myform, constring, dt1, dt2, cdt1, cdt2, Summa, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        End If
        ' DispStack is passed by value, so its new count reaches the caller only through this
        ' collection, under keys "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        clsConn.Close()
        RG_GodownWiseStock = retval11
        Exit Function
    End Function

#End Region

End Class
