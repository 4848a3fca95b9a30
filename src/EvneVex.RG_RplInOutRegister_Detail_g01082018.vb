' Builds a detailed replacement out/in register in myform's flex grid for a date range and a set
' of chosen parties. It first settles the range, from the passed dates, the company year or the
' date dialog. It then takes party codes from the party picker grid. For each party with out
' documents in the range, it lists the out lines, then the in lines whose Rploutno matches those
' out invoice numbers, then subtotals and balances. Grand balances close the report.
' RplValueListCommand turns each comma-separated code list into a parameterised IN list or
' equality test.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Data.OleDb
Imports MSHierarchicalFlexGridLib
Imports MSDataSrc
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Partial Public Class EvneVex

    Public Sub RG_RplInOutRegister_Detail_g01082018(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String)

        ' Any runtime error, such as a failed query or cell assignment, moves on to the next
        ' statement, so a failing step leaves its cells unfilled rather than stopping the report.
        On Error Resume Next
        Dim Qstr, str1, str2 As String
        Dim cn2 As New ADODB.Connection

        cn2.Open(constring)
        ' Clears the grid completely before the report is rebuilt.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, the company record's yearfrom and yearto supply the
        ' range whenever either passed date is missing. Otherwise the passed dates are kept.
        If UseReportDateUniv = False Then
            Dim rsc As New ADODB.Recordset
            Qstr = "SELECT yearfrom, yearto,prefix From company"
            rsc.Open(Qstr, cn2, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date that was never set compares equal to "12:00:00 AM" under Option Strict Off,
            ' so this test also treats an unset date as missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsc.Fields("yearto").Value
                cdt1.AddDays(1)

                h_cdt1 = rsc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsc.Close()
            ' A dialog result of 5 ends the report before any grid work, and the connection is
            ' closed first.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Sub
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Sub
            End If
        End If

        Dim str11 As String
        Dim str22 As String
        ' Month-first text is used because these strings are placed between # delimiters as date
        ' literals in the queries below.
        str11 = Format(cdt1, "MM/dd/yyyy")
        str22 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' The picker lists parties with accounttype 1 in five columns; str2 holds their widths and
        ' strFormat has one entry per column.
        Qstr = "SELECT Pname,pcode,address1,city,state from party where accounttype=1"
        str1 = "PARTY,CODE,ADDRESS,CITY,STATE"
        str2 = "3000,1000,2500,1500,1000"
        Dim strFormat As String
        strFormat = "1,1,1,1,1"
        Call Sk_ModCusparty.Sk_LoadCusparty(Qstr, 0, str1, str2, strFormat, 1, cn2, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' The report stops if the picker was rejected or its grid holds only the header row.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn2.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn2.Close() : Exit Sub

        Dim f As Integer
        Dim m As Integer
        Dim MyStr1 As String

        f = 0
        MyStr1 = ""
        ' A row whose column 1 reads 1 is counted as selected, and its column 3 value is added to
        ' the code list; selected codes 12 and 15 give "12,15".
        For m = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(m, 1) = 1 Then
                If MyStr1 = "" Then
                    MyStr1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(m, 3)
                Else
                    MyStr1 = MyStr1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(m, 3)
                End If
                f = 1
            End If
        Next
        ' When no row is selected, every listed row's code is used instead.
        If f = 0 Then
            For m = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If MyStr1 = "" Then
                    MyStr1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(m, 3)
                Else
                    MyStr1 = MyStr1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(m, 3)
                End If
            Next
        End If
        Dim rs1 As New ADODB.Recordset
        ' Row 0 is the header, row 1 stays blank, and the first party heading goes in row 2, which
        ' is where j starts.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(8)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.fixedRows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColWidth(0, 1200)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColWidth(1, 1400)

        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Party/Product Name")
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColWidth(2, 4000)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "Batch No")
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColWidth(3, 1600)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "Rim Qty")
        ' Alignment 7 right-aligns the numeric columns; the text columns use 1, left alignment.
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColWidth(4, 1000)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "Fix Qty")
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)

        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "Remarks")
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColWidth(7, 2000)

        myform.Text = "Rpl In Out Register (Detail)"
        myform.Label3.Text = "Rpl In Out Register Detail From " & cdt1 & " To " & cdt2
        myform.Show()

        Dim byi As Double
        Dim byout As Double
        Dim totalbyi As Double, totalbyout As Double
        Dim rquantity As Double, fquantity As Double
        Dim ramt As Double, famt As Double
        Dim j As Integer
        Dim max1 As String
        Dim new1 As String
        Dim Part As String
        Dim cnt As Integer


        Dim rs As ADODB.Recordset
        ' j is always the next row to write, and each advance of j is matched by growing Rows, so
        ' set_TextMatrix(j, ...) targets an existing row.
        j = 2
        ' Only parties that have out documents inside the range and whose code is in MyStr1 are
        ' returned, ordered by name.
        Qstr = "select distinct party.pname,party.pcode from replaceout left join party on replaceout.pcode=" & _
        "party.pcode where replaceout.invdate between #" & str11 & "# and #" & str22 & "# and party.pcode in ("
        rs = New ADODB.Recordset
        rs.Open(RplValueListCommand(cn2, Qstr, MyStr1, ") order by party.pname"), Type.Missing, ADODB.CursorTypeEnum.adOpenStatic)

        While rs.EOF = False

            new1 = CStr(rs.Fields("pname").Value)
            ' A yellow bold-italic heading is written only when the name differs from the previous
            ' row. Two codes sharing one name therefore fall under a single heading.
            If new1 <> max1 Then
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.CellFontItalic = True
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(j, 2, rs.Fields("pname").Value)
                j = j + 2

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            End If
            max1 = CStr(rs.Fields("pname").Value)
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Out Report")
            j = j + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' These per-party accumulators restart for each party, while totalbyi, totalbyout,
            ' rquantity and famt keep growing across all parties.
            Part = ""
            byi = 0
            byout = 0
            ramt = 0
            fquantity = 0
            cnt = 0

            ' Out lines for this one party within the range are ordered by the numeric value of
            ' invno.
            Qstr = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate,replaceout.remarks FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 where replaceout.pcode="
            If rs1.State = 1 Then rs1.Close()
            rs1.Open(RplValueListCommand(cn2, Qstr, CStr(rs.Fields("pcode").Value), _
            " and replaceout.invdate between #" & str11 & "# and #" & str22 & "#  order by val(replaceout.invno)"), Type.Missing, ADODB.CursorTypeEnum.adOpenStatic)

            While rs1.EOF = False
                ' Part gathers one invno per out detail line, so an invoice with several lines
                ' appears several times. It then feeds the IN list of the in query.
                If Part = "" Then
                    Part = rs1.Fields("invno").Value
                Else
                    Part = Part & "," & rs1.Fields("invno").Value
                End If
                myform.MSHFlexGrid1.set_TextMatrix(j, 0, rs1.Fields("invno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 1, rs1.Fields("invdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 2, rs1.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 3, rs1.Fields("batchno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, rs1.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, rs1.Fields("FixQty").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(rs1.Fields("FixRate").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(j, 7, rs1.Fields("remarks").Value)

                ' fquantity adds FixQty, and ramt adds FixRate as stored on each line, without
                ' multiplying by quantity.
                fquantity = fquantity + rs1.Fields("FixQty").Value
                ramt = ramt + rs1.Fields("FixRate").Value
                cnt = cnt + 1

                totalbyi = totalbyi + rs1.Fields("FixQty").Value

                totalbyout = totalbyout + rs1.Fields("FixRate").Value

                j = j + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rs1.MoveNext()
            End While
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' The out subtotal row shows the line count, the FixQty sum and the FixRate sum, then
            ' leaves one blank row.
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Total : " & cnt)
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, fquantity)
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(ramt, "########0.00"))
            j = j + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2


            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, "In Report")
            j = j + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            'RplInReg
            If rs1.State = 1 Then rs1.Close()
            ' In lines are linked to this party's out documents only through Rploutno matching the
            ' invoice numbers in Part.
            Qstr = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity, " & _
            " replaceindetail.amount,replacein.remarks FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = " & _
            "replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1 where replacein.Rploutno IN ("
            rs1.Open(RplValueListCommand(cn2, Qstr, Part, ") order by val(replacein.Rploutno)"), Type.Missing, ADODB.CursorTypeEnum.adOpenStatic)
            cnt = 0
            While rs1.EOF = False
                myform.MSHFlexGrid1.set_TextMatrix(j, 0, rs1.Fields("Rploutno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 1, rs1.Fields("creditdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 2, rs1.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 3, rs1.Fields("batchno").Value)
                ' In lines leave column 4 empty; their quantity goes under Fix Qty and their
                ' amount under Fix Amt.
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, rs1.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(rs1.Fields("amount").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(j, 7, rs1.Fields("remarks").Value)
                ' byout and byi hold this party's in quantity and amount, and rquantity and famt
                ' carry the same sums for the grand totals.
                byout = byout + rs1.Fields("quantity").Value
                byi = byi + rs1.Fields("amount").Value

                rquantity = rquantity + rs1.Fields("quantity").Value
                famt = famt + rs1.Fields("amount").Value
                cnt = cnt + 1
                j = j + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rs1.MoveNext()
            End While
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Total : " & cnt)
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, byout)
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(byi, "########0.00"))
            j = j + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2


            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' Because & binds more loosely than -, the subtraction runs first. An out FixQty total
            ' of 10 and an in quantity of 4 print "Balance Qty. : 6".
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Balance Qty. : " & fquantity - byout)
            j = j + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' The amount balance is the FixRate sum of the out lines less the in amount sum.
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Balance Amt. : " & Format(ramt - byi, "########0.00"))

            j = j + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            rs.MoveNext()
        End While

        ' Two more rows separate the last party block from the grand totals.
        j = j + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The grand quantity balance is every party's out FixQty less every party's in quantity
        ' over the whole report.
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Total Balance Qty. : " & totalbyi - rquantity)
        j = j + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The grand amount balance is every out FixRate less every in amount.
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Total Balance Amt. : " & Format(totalbyout - famt, "########0.00"))
        ' State 1 means the connection is still open, so it is closed only in that case.
        If cn2.State = 1 Then cn2.Close()
    End Sub

    ''' <summary>
    ''' Builds a command from SQL text with one "?" marker per comma-separated value, and binds each
    ''' numeric value as an adDouble parameter through Val. The markers and parameters are appended in the
    ''' same order because ADO binds them by position. For example, "12,15" gives "?,?" with the
    ''' values 12 and 15. An empty list adds no markers and no parameters. A non-numeric entry binds
    ''' as text.
    ''' </summary>
    Private Shared Function RplValueListCommand(ByVal cn As ADODB.Connection, ByVal sqlBefore As String, ByVal values As String, ByVal sqlAfter As String) As ADODB.Command
        Dim cmd As New ADODB.Command
        Dim marks As New System.Text.StringBuilder
        cmd.ActiveConnection = cn
        If values <> "" Then
            ' Splitting "12,,15" yields an empty middle entry. IsNumeric rejects it, so it becomes
            ' a text parameter with its own marker.
            For Each v As String In values.Split(","c)
                If marks.Length > 0 Then marks.Append(",")
                marks.Append("?")
                cmd.Parameters.Append(cmd.CreateParameter("", If(IsNumeric(v), ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adVarWChar), ADODB.ParameterDirectionEnum.adParamInput, 0, If(IsNumeric(v), CObj(Val(v)), v)))
            Next
        End If
        ' The caller's text ends where the list belongs. With a single code, "pcode=" becomes
        ' "pcode=?" followed by the date filter.
        cmd.CommandText = sqlBefore & marks.ToString() & sqlAfter
        Return cmd
    End Function
End Class
