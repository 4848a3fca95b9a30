' Builds a date-wise product stock grid on a form passed in by the caller, with one row per
' transaction date and six column blocks (opening balance, purchase, sale, transfer-out, credit
' note, closing balance). Each block lists every product in the same order. A first query collects
' the products moved in the date range and lays out the header; a second collects the distinct
' dates, which become the rows. For each date, the opening balance comes from RG_ReturnPnoBal, and
' each movement column comes from a per-product sum query. The pnoo array accumulates these into
' the closing balance. A progress window can cancel the run part-way, and a user log entry is
' written when the run finishes.
Imports ADODB
Imports System.Math
Imports System.Drawing
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are pasted directly into #...# date literals in the SQL, so they must
    ''' already be in a form the database accepts. cdt1 and cdt2 are used only for captions. frDt is
    ''' passed to RG_ReturnPnoBal as the start of the balance period.
    ''' </summary>
    Sub RG_DateWisePrdStock(ByVal Form11 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal frDt As String, ByVal LoginOperator As String)
        ' With this setting, any failing statement is skipped and the next one runs, so a failed
        ' query or grid call does not stop the report.
        On Error Resume Next
        Dim kk As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn As New Connection
        cn.Open(constring)
        Dim rsOp As New Recordset
        Dim rs As New Recordset, Rs2 As New Recordset, sqlstr As String, qrystr As String

        Form11.Label3.Font = New Font(Form11.Label3.Font.name.ToString, Form11.Label3.Font.size, FontStyle.Bold)

        Form11.Text = "|| Date Wise Product Stock Summary Account Register ||"
        Form11.Label3.Text = "Date Wise Product Stock Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' UNION merges the products found in sales, purchases, posted transfer-outs and posted
        ' credits in the range, and drops duplicates, so each product appears once. The order of
        ' these rows fixes both the column order within every block and the index into pno1.
        sqlstr = "SELECT distinct product.pname, product.pno1 " _
        & "FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1 " _
        & "WHERE sale.invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" _
        & " ORDER by product.pname Union " _
         & "SELECT distinct product.pname, product.pno1 " _
         & "FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) " _
         & "LEFT JOIN product ON purchasedetail.pno1 = product.pno1 " _
         & " WHERE purchase.sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" _
         & " ORDER by product.pname" _
         & " union " _
        & "SELECT distinct product.pname, product.pno1 " _
        & "FROM (transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1 " _
        & "WHERE transferout.invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and postinginreport=true ORDER by product.pname" _
        & " Union " _
        & "SELECT distinct product.pname, product.pno1 " _
        & "FROM (credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1 " _
        & "WHERE postinginaccount=true and credit.creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# ORDER by product.pname"
        Rs2 = Nothing
        Rs2 = New Recordset
        ' A static cursor gives a usable RecordCount and lets MoveFirst rewind the recordset for
        ' each of the six header passes.
        Rs2.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic)

        Dim j, Rc As Integer
        Dim i As Integer, qtybal As Integer, pname As String
        Dim prg As Integer, fn As String
        Dim count As Long
        Dim indx As Integer
        Dim pbal As Double

        Dim Rec, r As Integer, c As Integer, Rr As Integer, Cc As Integer

        Dim V_ob As Double
        Rc = Rs2.RecordCount
        ' When no product moved in the range, the grid is left untouched and the method returns.
        If Rc = 0 Then
            Rs2.Close()
            cn.Close()
            Exit Sub
        End If

        ' There is one date column plus six blocks of Rc columns. For example, with 3 products
        ' there are 19 columns: opening balance in 1–3, purchase in 4–6, sale in 7–9, transfer-out
        ' in 10–12, credit in 13–15 and closing balance in 16–18.
        Form11.MSHFlexGrid1.set_Cols(Rc * 6 + 1)
        Form11.MSHFlexGrid1.Rows = 2
        j = 1
        ' pno1 holds the product numbers in header order, and pnoo holds each product's running
        ' total for the current date row. Both have upper bound Rc, but the loops below use only
        ' indexes 0 to Rc-1.
        Dim pno1(Rc)
        Dim pnoo(Rc)
        Form11.MSHFlexGrid1.Fixedrows = 1
        Form11.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
        Form11.MSHFlexGrid1.set_ColWidth(0, 1100)
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)


        Dim CTR As Integer = 0
        Form11.MSHFlexGrid1.WordWrap = True
        ' Only this first pass records pno1. j is not reset between passes, so each block starts
        ' right after the previous one.
        While Rs2.EOF = False
            Form11.MSHFlexGrid1.set_ColWidth(j, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(j, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
            Form11.MSHFlexGrid1.col = j
            Form11.MSHFlexGrid1.Row = 0
            Form11.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Chr(13), together with WordWrap and the 800-twip header height, puts the movement
            ' kind on a second line under the product name.
            Form11.MSHFlexGrid1.set_TextMatrix(0, j, Rs2.Fields("pname").Value & Chr(13) & "OP BALANCE")

            pno1(CTR) = Rs2.Fields("pno1").Value
            CTR = CTR + 1
            j = j + 1
            Rs2.MoveNext()
        End While

        ' The product recordset is rewound so the next block lists the products in the same order.
        Rs2.MoveFirst()
        While Rs2.EOF = False
            Form11.MSHFlexGrid1.set_TextMatrix(0, j, Rs2.Fields("pname").Value & Chr(13) & "PURCHASE")
            Form11.MSHFlexGrid1.set_ColWidth(j, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(j, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
            j = j + 1
            Rs2.MoveNext()
        End While

        Rs2.MoveFirst()
        While Rs2.EOF = False

            Form11.MSHFlexGrid1.set_TextMatrix(0, j, Rs2.Fields("pname").Value & Chr(13) & "SALE")
            Form11.MSHFlexGrid1.set_ColWidth(j, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(j, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)

            j = j + 1
            Rs2.MoveNext()
        End While
        Rs2.MoveFirst()

        While Rs2.EOF = False

            Form11.MSHFlexGrid1.set_TextMatrix(0, j, Rs2.Fields("pname").Value & Chr(13) & "TRANSFEROUT")
            Form11.MSHFlexGrid1.set_ColWidth(j, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(j, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)

            j = j + 1
            Rs2.MoveNext()
        End While

        Rs2.MoveFirst()
        While Rs2.EOF = False

            Form11.MSHFlexGrid1.set_TextMatrix(0, j, Rs2.Fields("pname").Value & Chr(13) & "CREDIT NOTE")
            Form11.MSHFlexGrid1.set_ColWidth(j, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(j, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)

            j = j + 1
            Rs2.MoveNext()
        End While
        Rs2.MoveFirst()
        While Rs2.EOF = False

            ' The closing-balance headers are highlighted yellow, the same as the opening-balance
            ' headers, so the two balance blocks stand out from the movement blocks.
            Form11.MSHFlexGrid1.set_TextMatrix(0, j, Rs2.Fields("pname").Value & Chr(13) & "CL BALANCE")
            Form11.MSHFlexGrid1.set_ColWidth(j, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(j, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
            Form11.MSHFlexGrid1.col = j
            Form11.MSHFlexGrid1.Row = 0
            Form11.MSHFlexGrid1.CellBackColor = Color.Yellow

            j = j + 1
            Rs2.MoveNext()
        End While

        Form11.MSHFlexGrid1.set_RowHeight(0, 800)

        ' The form is shown before the rows are filled, so the grid stays visible while the report
        ' is being built.
        Form11.Show()

        ' These dates become the grid rows. Credit and purchase dates are aliased to invdate so
        ' that Fields("invdate") reads every source, and UNION removes dates that occur in several
        ' sources.
        sqlstr = "SELECT distinct invdate " _
     & " FROM  sale WHERE sale.invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" _
     & " ORDER by invdate Union " _
     & "SELECT distinct invdate FROM transferout" _
     & " WHERE transferout.invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and postinginreport=true ORDER by invdate" _
     & " Union " _
     & "SELECT distinct creditdate  as invdate FROM credit" _
     & " WHERE postinginaccount=true and credit.creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" _
     & " union " _
     & "SELECT distinct sdate as invdate " _
     & " FROM  purchase WHERE sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "

        Rs2 = Nothing
        Rs2 = New Recordset
        Rs2.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic)

        Dim V_pSnowCnt, V_pSRowCNT, V_qry As String
        Dim prdQty As Double, V_cllbal As Double, V_purchAse As Double


        j = 1

        Cc = 0
        Rr = 0
        V_cllbal = 10
        V_ob = 0

        While Rs2.EOF = False
            ' AbsolutePosition is 1 on the first date, which opens the progress window. On later
            ' dates, a True result from pmsProcessStatus closes the connection and exits, leaving
            ' the rows filled so far.
            indx = Rs2.AbsolutePosition
            count = indx
            V_pSnowCnt = "Date Wise Product Stock Summary Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(count) = 1 Then
                prg = pmsSetProcess("Please Wait !!! Preparing Report.....", V_pSnowCnt)
            Else
                If pmsProcessStatus(prg, "") Then
                    Rs2.Close()
                    cn.Close()
                    Exit Sub
                End If
            End If
            V_pSRowCNT = "Gathering Information....."

            Rr = 0
            ' The date is shown as dd/MM/yy, while every query below formats it as MM/dd/yy for
            ' the #...# literal.
            Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, Format(Rs2.Fields("invdate").Value, "dd/MM/yy"))
            Rr = Rr + 1

            ' The running totals are reset for each date, so every row is computed independently
            ' from its own opening balance.
            For kk = 0 To UBound(pno1) - 1
                pnoo(kk) = 0
            Next

            For kk = 0 To UBound(pno1) - 1
                V_cllbal = 0

                ' The opening balance is the product's balance up to the day before this date. For
                ' example, for a row dated 05/03/24 the balance runs up to 04/03/24.
                V_cllbal = RG_ReturnPnoBal(constring, pno1(kk), frDt, Format(CDate(Rs2.Fields("invdate").Value).AddDays(-1), "MM/dd/yy"))
                Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, V_cllbal)

                ' The total is read back from the grid text through Val, so it accumulates exactly
                ' the value shown in the cell.
                pnoo(kk) = Val(pnoo(kk)) + Val(Form11.MSHFlexGrid1.get_TextMatrix(j, Rr))
                Rr = Rr + 1

            Next

            For kk = 0 To UBound(pno1) - 1
                If Not IsNothing(rs) AndAlso rs.State = 1 Then rs.Close()
                rs = Nothing
                rs = New Recordset
                ' The iif(isnull(...)) turns an empty sum into 0. If no row comes back at all, the
                ' Else branch writes 0 instead.
                rs.Open("select iif(isnull(sum(qtybilled)),0,sum(qtybilled)) as qty from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where sdate=" & "#" & Format(Rs2.Fields("invdate").Value, "MM/dd/yy") & "#" & " and pno1=" & pno1(kk), cn, CursorTypeEnum.adOpenStatic)

                If rs.RecordCount > 0 Then

                    Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, rs.Fields("qty").Value)

                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, 0)
                End If

                ' Purchases add to the balance, sales and transfer-outs subtract from it, and
                ' credit notes add to it.
                pnoo(kk) = Val(pnoo(kk)) + Val(Form11.MSHFlexGrid1.get_TextMatrix(j, Rr))
                Rr = Rr + 1
            Next


            For kk = 0 To UBound(pno1) - 1
                If Not IsNothing(rs) AndAlso rs.State = 1 Then rs.Close()
                rs = Nothing
                rs = New Recordset
                rs.Open("select iif(isnull(sum(quantity)),0,sum(quantity)) as qty from sale left join saledetail on sale.invno=saledetail.invno where invdate=" & "#" & Format(Rs2.Fields("invdate").Value, "MM/dd/yy") & "#" & " and pno1=" & pno1(kk), cn, CursorTypeEnum.adOpenStatic)

                If rs.RecordCount > 0 Then
                    Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, rs.Fields("qty").Value)
                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, 0)
                End If

                pnoo(kk) = Val(pnoo(kk)) - Val(Form11.MSHFlexGrid1.get_TextMatrix(j, Rr))
                Rr = Rr + 1
            Next


            For kk = 0 To UBound(pno1) - 1

                If Not IsNothing(rs) AndAlso rs.State = 1 Then rs.Close()
                rs = Nothing
                rs = New Recordset
                ' Only transfer-outs flagged postinginreport are counted, the same filter the
                ' header and date queries use.
                rs.Open("select iif(isnull(sum(quantity)),0,sum(quantity)) as qty from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where postinginreport=true and invdate=" & "#" & Format(Rs2.Fields("invdate").Value, "MM/dd/yy") & "#" & " and pno1=" & pno1(kk), cn, CursorTypeEnum.adOpenStatic)

                If rs.RecordCount > 0 Then

                    Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, rs.Fields("qty").Value)
                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, 0)
                End If

                pnoo(kk) = Val(pnoo(kk)) - Val(Form11.MSHFlexGrid1.get_TextMatrix(j, Rr))
                Rr = Rr + 1
            Next

            For kk = 0 To UBound(pno1) - 1

                If Not IsNothing(rs) AndAlso rs.State = 1 Then rs.Close()
                rs = Nothing
                rs = New Recordset
                ' Besides postinginaccount, this sum also requires status='F', a filter that the
                ' product and date queries above do not apply.
                rs.Open("select iif(isnull(sum(quantity)),0,sum(quantity)) as qty from credit left join creditdetail on credit.creditno=creditdetail.creditno where postinginaccount=true AND status='F' and creditdate=" & "#" & Format(Rs2.Fields("invdate").Value, "MM/dd/yy") & "#" & " and pno1=" & pno1(kk), cn, CursorTypeEnum.adOpenStatic)

                If rs.RecordCount > 0 Then
                    Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, rs.Fields("qty").Value)
                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, 0)
                End If

                pnoo(kk) = Val(pnoo(kk)) + Val(Form11.MSHFlexGrid1.get_TextMatrix(j, Rr))
                Rr = Rr + 1
            Next

            For kk = 0 To UBound(pno1) - 1


                ' The closing balance is opening + purchase − sale − transfer-out + credit. For
                ' example, 20 + 5 − 8 − 2 + 1 = 16.
                Form11.MSHFlexGrid1.set_TextMatrix(j, Rr, pnoo(kk))
                Rr = Rr + 1

            Next

            j = j + 1
            ' One row is added per date, so after the last date the grid ends with an empty row.
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
            Rs2.MoveNext()

            ' The per-product recordset is closed after each date, so the next date starts with a
            ' fresh one.
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If
        End While

        If Not IsNothing(Rs2) Then
            If Rs2.State = 1 Then Rs2.Close()
            Rs2 = Nothing
        End If

        ' The log entry records the form caption and at most the first 200 characters of the range
        ' caption.
        WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(prg)
        cn.Close()
        Rs2 = Nothing
        rs = Nothing
        GC.Collect()

    End Sub

End Class
