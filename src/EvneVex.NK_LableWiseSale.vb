' Builds a label-wise sales grid on the supplied form. It reads sales, transfer-outs or both for a
' date range and a list of product numbers, groups the rows by the level-4 name, and adds a
' subtotal per group and a grand total of amounts. MSHFlexGrid1 is filled row by row while a
' progress window lets the user cancel. When it finishes, the run is written to the user log with
' the form title and heading, and the connection is closed.
Option Strict Off
Option Explicit On
Imports AxMSHierarchicalFlexGridLib
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 go straight into the SQL between # marks, so they must already be in a form
    ''' the database reads as dates; cdt1 and cdt2 are used only for headings. A qtype of 1 reads
    ''' sale, 2 reads transferout, and any other value reads both. PROD_LEVEL is a comma-separated
    ''' list placed inside IN(...). A LetterFormat of 0 shows the form and the progress window; any
    ''' other value hides the form and skips the progress window.
    ''' </summary>
    Public Sub NK_LableWiseSale(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal PROD_LEVEL As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' Any runtime error moves on to the next statement, so a bad field or a failed query
        ' leaves gaps in the grid rather than stopping the report.
        On Error Resume Next
        Dim myerrorlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim ra As Integer, i As Integer
        Dim sr As Integer
        Dim stri As String
        Dim strh As String
        Dim strc As String
        Dim strm1 As String
        Dim sbar As String
        Dim strtitle As String
        Dim sqty As Double
        Dim tsqty As Double
        Dim totalRecord As Long
        Dim prg As Integer
        Dim s As New ADODB.Recordset

        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| Label Wise Sale Report Bill All (Special Report) ||"
        myform.Label3.Text = "Label Wise Sale Report Bill All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "  AS ON   " & Format(System.DateTime.Today, "dd/MM/yy")
        ' Row 0 is the fixed header and writing starts at row 2 (ra = 2), which leaves row 1
        ' blank. Rows grows by one after each written row, so the grid always keeps a spare row
        ' after ra.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(10)
        myform.MSHFlexGrid1.FIXEDRows = 1

        i = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(i, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "INV DATE")
        myform.MSHFlexGrid1.set_ColWidth(i, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "LABEL / PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(i, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        ' The batch column's caption comes from BatchName for this connection rather than from a
        ' fixed string.
        myform.MSHFlexGrid1.set_TextMatrix(0, i, BatchName(constring))
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "MRP")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        ' Alignment 7 right-aligns the numeric columns, and 1 left-aligns the text columns.
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "RATE")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "DISC")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "TOTAL AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(i, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1


        i = 0

        ' An empty list would give IN() with nothing inside, which is invalid SQL, so the report
        ' stops with a message before any query runs.
        If PROD_LEVEL = "" Then
            MsgBox("No Record Found... ! Pls Select USE LEVEL...")
            cn.Close()
            Exit Sub
        End If
        ' The single-source queries sort by level name, then date, then invoice, so all rows of
        ' one label arrive together. The grouping loop relies on that order.
        If qtype = 1 Then

            stri = "SELECT SALEDETAIL.TYPE,sale.invno, sale.invdate, sale.cashdiscount, sale.remarks, " _
            & "saledetail.quantity, sale.gross, saledetail.freequantity, saledetail.batchno, " _
            & "saledetail.mrp, saledetail.repqty, party.pname AS PARTY, ProdLevel4.Sname, " _
            & "product.pname AS PRODUCT, SALEDETAIL.RATE FROM ((((sale LEFT JOIN saledetail ON " _
            & "sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " _
            & "LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN LevelProducts ON product.pno1 = " _
            & "LevelProducts.Pno1) LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno " _
            & "WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " _
            & "AND levelproducts.PNO1 IN(" & PROD_LEVEL & ") " _
            & "ORDER BY ProdLevel4.SNAME,SALE.INVDATE,SALE.INVNO"

        ElseIf qtype = 2 Then
            stri = "SELECT TRANSFEROUT.TYPE,TRANSFEROUT.invno, TRANSFEROUT.invdate, TRANSFEROUT.cashdiscount, " _
            & "TRANSFEROUT.remarks, " _
            & "TRANSFEROUTdetail.quantity, TRANSFEROUT.gross, TRANSFEROUTdetail.freequantity, TRANSFEROUTdetail.batchno, " _
            & "TRANSFEROUTdetail.mrp, TRANSFEROUTdetail.repqty, party.pname AS PARTY, ProdLevel4.Sname, " _
            & "product.pname AS PRODUCT, TRANSFEROUTDETAIL.RATE FROM ((((TRANSFEROUT LEFT JOIN TRANSFEROUTdetail ON " _
            & "TRANSFEROUT.invno = TRANSFEROUTdetail.invno) LEFT JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) " _
            & "LEFT JOIN party ON TRANSFEROUT.pcode = party.pcode) LEFT JOIN LevelProducts ON product.pno1 = " _
            & "LevelProducts.Pno1) LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno " _
            & "WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " _
            & "AND TRANSFEROUTDETAIL.PNO1 IN(" & PROD_LEVEL & ") " _
            & "ORDER BY ProdLevel4.SNAME,TRANSFEROUT.INVDATE,TRANSFEROUT.INVNO"
        Else
            strm1 = "SELECT SALEDETAIL.TYPE,sale.invno, sale.invdate, sale.cashdiscount, sale.remarks, " _
            & "saledetail.quantity, sale.gross, saledetail.freequantity, saledetail.batchno, " _
            & "saledetail.mrp, saledetail.repqty, party.pname AS PARTY, ProdLevel4.Sname, " _
            & "product.pname AS PRODUCT, SALEDETAIL.RATE FROM ((((sale LEFT JOIN saledetail ON " _
            & "sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " _
            & "LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN LevelProducts ON product.pno1 = " _
            & "LevelProducts.Pno1) LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno " _
            & "WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " _
            & "AND SALEDETAIL.PNO1 IN(" & PROD_LEVEL & ")"


            sbar = "SELECT TRANSFEROUT.TYPE,TRANSFEROUT.invno, TRANSFEROUT.invdate, TRANSFEROUT.cashdiscount, " _
            & "TRANSFEROUT.remarks, " _
            & "TRANSFEROUTdetail.quantity, TRANSFEROUT.gross, TRANSFEROUTdetail.freequantity, TRANSFEROUTdetail.batchno, " _
            & "TRANSFEROUTdetail.mrp, TRANSFEROUTdetail.repqty, party.pname AS PARTY, ProdLevel4.Sname, " _
            & "product.pname AS PRODUCT,TRANSFEROUTDETAIL.RATE FROM ((((TRANSFEROUT LEFT JOIN TRANSFEROUTdetail ON " _
            & "TRANSFEROUT.invno = TRANSFEROUTdetail.invno) LEFT JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) " _
            & "LEFT JOIN party ON TRANSFEROUT.pcode = party.pcode) LEFT JOIN LevelProducts ON product.pno1 = " _
            & "LevelProducts.Pno1) LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno " _
            & "WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " _
            & "AND TRANSFEROUTDETAIL.PNO1 IN(" & PROD_LEVEL & ")"

            ' The ORDER BY applies once to the whole union and uses the bare names INVDATE and
            ' INVNO, which both halves share.
            stri = strm1 & " UNION ALL " & sbar & " ORDER BY ProdLevel4.SNAME,INVDATE,INVNO"
        End If


        s = Nothing
        s = New Recordset
        s.Open(stri, cn, CursorTypeEnum.adOpenStatic)
        ' A static cursor gives a real RecordCount. With zero rows, grid filling is skipped and
        ' the code goes straight to cleanup and logging.
        If s.RecordCount > 0 Then
            s.MoveFirst()
            ra = 2
            totalRecord = s.RecordCount
            strtitle = "Label Wise Sale Report Bill All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If LetterFormat = 0 Then
                prg = pmsSetProcess("Please Wait !!! Preparing Report.....", strtitle)
            End If
            ' Each pass writes one detail row. When pmsProcessStatus returns True the user has
            ' cancelled, so the sub closes everything and leaves without writing the user log.
            Do While s.EOF = False
                If LetterFormat = 0 Then
                    If pmsProcessStatus(prg, "") = True Then
                        s.Close()
                        pmsCloseProcess(prg)
                        cn.Close()
                        Exit Sub
                    End If
                End If

                i = 0
                strc = s("SNAME").Value
                ' strh starts empty, so the first record always opens a group. When the name
                ' changes, the previous group gets a subtotal row only if it had more than one
                ' row, but its amount is added to the grand total either way. Example: a group of
                ' one row worth 50 and a group of two rows worth 30 and 20 give a single subtotal
                ' of 50.00 for the second group and a grand total of 100.00.
                If strc <> strh Then
                    If sr > 1 Then
                        myform.MSHFlexGrid1.row = ra
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(ra, 2, "TOTAL : ")
                        myform.MSHFlexGrid1.row = ra
                        myform.MSHFlexGrid1.col = 8
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(ra, 8, Format(sqty, "#########0.00"))
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        ra = ra + 1
                    End If
                    tsqty = tsqty + sqty
                    sr = 0
                    sqty = 0
                    '       New Groupheader
                    myform.MSHFlexGrid1.Row = ra
                    ' The group header takes a row of its own, with the level name in column 2 on
                    ' a yellow background; the detail rows follow below it.
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(ra, 2, s("SNAME").Value)
                    i = i + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    ra = ra + 1

                End If
                strh = s("SNAME").Value


                i = 0
                '        New Row
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, s("TYPE").Value & "-" & s("INVNO").Value)
                i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, Format(s("INVDATE").Value, "dd/MM/yy"))
                i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, s("PRODUCT").Value)
                i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, s("BATCHNO").Value)
                i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, Format(s("MRP").Value, "######0.00"))
                i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, Format(s("RATE").Value, "######0.00"))
                i = i + 1
                ' QTY shows quantity plus free and replacement quantity, but TOTAL AMT and the
                ' subtotals use only quantity times rate. Example: quantity 10, free 2,
                ' replacement 1 and rate 5 give a QTY of 13.00 and an amount of 50.00.
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, Format(s("QUANTITY").Value + s("freequantity").Value + s("repqty").Value, "######0.00"))
                i = i + 1
                ' The discount shown is the invoice's cashdiscount, so it repeats on every line of
                ' the same invoice.
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, Format(s("cashdiscount").Value, "######0.00"))
                i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, Format(s("QUANTITY").Value * s("RATE").Value, "######0.00"))
                i = i + 1
                sqty = sqty + s("QUANTITY").Value * s("RATE").Value
                sr = sr + 1
                myform.MSHFlexGrid1.set_TextMatrix(ra, i, s("PARTY").Value)
                i = i + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ra = ra + 1
                s.MoveNext()
            Loop

            ' No later record triggers a name change for the last group, so it is closed here the
            ' same way, and its amount is then added to the grand total.
            If sr > 1 Then
                myform.MSHFlexGrid1.row = ra
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(ra, 2, "TOTAL : ")
                myform.MSHFlexGrid1.row = ra
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(ra, 8, Format(sqty, "#########0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ra = ra + 1
            End If
            tsqty = tsqty + sqty
            sr = 0
            sqty = 0

            ' One blank row separates the last group from the grand total line.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ra = ra + 1

            myform.MSHFlexGrid1.Row = ra
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(ra, 2, "GRAND TOTAL : ")

            myform.MSHFlexGrid1.Row = ra
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(ra, 8, Format(tsqty, "#########0.00"))
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ra = ra + 1

        End If

        ' The recordset is closed only if it is still open (State 1). A cancelled run never
        ' reaches this point.
        If Not IsNothing(s) Then
            If s.State = 1 Then
                s.Close()
            End If
            s = Nothing
        End If

        ' The log entry takes the form title and the first 200 characters of the heading.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' pmsCloseProcess is called even when no progress window was opened, because LetterFormat
        ' was not 0 or there were no records; in that case prg is still 0.
        pmsCloseProcess(prg)
        cn.Close()

        s = Nothing

        GC.Collect()
    End Sub

End Class
