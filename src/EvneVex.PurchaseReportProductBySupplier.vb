' Builds a product-wise purchase report on the given form's flex grid for a date range, limited to
' suppliers whose codes are listed in the temp table. One query sums billed, free and replacement
' quantities, amount, discount and tax per product. Each result row fills one grid row, while
' running totals of amount, discount, tax and net are kept. A progress window opened on the first
' row is polled on later rows and can end the routine early. When any total is positive, a
' highlighted grand-total row is added and a user-log entry is written.
Option Strict Off
Option Explicit On 

Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class EvneVex
	
    Public Sub PurchaseReportProductBySupplier(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal loginoperator As String)
        ' Any failing statement is skipped and execution continues with the next one, so errors
        ' are not raised to the caller.
        On Error Resume Next
        Dim y
        Dim objErrLog As New clsPmsErrorLog
        Dim ctcln As ADODB.Connection
        Dim i As Integer
        Dim cTitle, cmsg As String
        Dim procid, rowcount As Integer
        Dim csr1 As ADODB.Recordset
        Dim pString(9) As String
        Dim sr As Long
        ' Running totals; going by the code, they hold amount (qq4), discount (qq5), tax (qq6) and
        ' net amount respectively.
        Dim TQty, TRqty, TAmt, TNetAmt As Double
        ctcln = New ADODB.Connection
        ctcln.Open(constring)
        csr1 = New ADODB.Recordset
        If y = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Product Wise Purchase Supplier Detail (Special Report) ||"
        myform.Label3.Text = "Purchase Report Product Supplier Wise From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

        ' Header texts use indexes 1 to 9 and go to grid columns 0 to 8; element 0 is left unset.
        pString(1) = "P NO"
        pString(2) = "PRODUCT NAME"
        pString(3) = "QTY"
        pString(4) = "FREE"
        pString(5) = "RPL"
        pString(6) = "AMT"
        pString(7) = "DISC"
        pString(8) = "TAX"
        pString(9) = "NET AMT"
        i = 0
        ' Two rows: the fixed header plus one row for the first record. Each record later adds one
        ' more, so an empty row always trails the data.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(9)
        myform.MSHFlexGrid1.fixedRows = 1
        For i = 1 To 9
            myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, pString(i))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)

        ' Columns 0 and 1 (number and name) get one alignment code and columns 2 to 8 another, for
        ' both the data cells and the fixed header.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        i = 1
        TQty = 0 : TRqty = 0 : TAmt = 0 : TNetAmt = 0
        csr1 = Nothing
        csr1 = New ADODB.Recordset
        ' Per product, sums billed (qq1), free (qq2) and replacement (qq3) quantities, amount
        ' (qq4), discount (qq5) and tax (qq6) over purchase lines whose bill date lies inclusively
        ' between cdt1 and cdt2 and whose supplier code appears in temp.dinteger. Dates are sent
        ' as #MM/dd/yyyy# literals, unlike the dd/MM/yy shown in the label. A static cursor makes
        ' RecordCount and AbsolutePosition available.
        csr1.Open("select product.pname, purchasedetail.pno1, sum(qtybilled) as qq1, sum(qtyfree) as qq2, sum(qtyrepl) as qq3, sum(total) as qq4,sum(discountamount) as qq5,sum(tax) as qq6 from purchasedetail inner join product on purchasedetail.pno1=product.pno1 where sno in (select purchase.sno from purchase where sdate between #" & VB.Format(cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (select dinteger from temp)) group by purchasedetail.pno1, product.pname order by pname ", constring, ADODB.CursorTypeEnum.adOpenStatic, )
        If csr1.RecordCount > 0 Then csr1.MoveFirst()
        Do While csr1.EOF = False
            rowcount = csr1.AbsolutePosition
            sr = rowcount
            cTitle = "Product Wise Purchase Supplier Detail (Special Report) From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            ' The first record opens the progress window and keeps its id. Each later record polls
            ' it, and a True result closes the recordset and connection and leaves with no totals
            ' or log entry.
            If (Val(sr) = 1) Then
                procid = pmsSetProcess("Please Wait !!! Preparing Report.....", cTitle)
            Else
                If (pmsProcessStatus(procid, "")) Then csr1.Close() : ctcln.Close() : Exit Sub
            End If
            cmsg = "Gathering Information....."
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, csr1.Fields("pno1").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, csr1.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, csr1.Fields("qq1").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 3, VB.Format((csr1.Fields("qq2").Value), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, VB.Format((csr1.Fields("qq3").Value), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 5, VB.Format((csr1.Fields("qq4").Value), "########0.00"))
            ' Each value is added as its two-decimal formatted text, which Option Strict Off
            ' converts back to Double, so rounding happens per row: 10.456 adds 10.46.
            TQty = TQty + VB.Format((csr1.Fields("qq4").Value), "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(i, 6, VB.Format((csr1.Fields("qq5").Value), "########0.00"))
            TRqty = TRqty + VB.Format((csr1.Fields("qq5").Value), "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(i, 7, VB.Format((csr1.Fields("qq6").Value), "########0.00"))
            TAmt = TAmt + VB.Format((csr1.Fields("qq6").Value), "########0.00")
            ' Net is amount plus tax minus discount, e.g. 100 + 5 - 10 = 95.
            myform.MSHFlexGrid1.set_TextMatrix(i, 8, VB.Format((((csr1.Fields("qq4").Value) + (csr1.Fields("qq6").Value)) - (csr1.Fields("qq5").Value)), "########0.00"))
            TNetAmt = TNetAmt + VB.Format(((csr1.Fields("qq4").Value) + (csr1.Fields("qq6").Value)) - (csr1.Fields("qq5").Value), "########0.00")
            i = i + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            csr1.MoveNext()
        Loop
        ' The recordset is closed only if it is still open (State 1).
        If VB.IsNothing(csr1) = False Then
            If csr1.State = 1 Then
                csr1.Close()
            End If
            csr1 = Nothing
        End If
        ' The grand total and the user log happen only when some total is above zero. The
        ' progress window is closed whenever it was opened.
        If (TQty > 0) Or (TRqty > 0) Or (TAmt > 0) Or (TNetAmt > 0) Then
            ' Skips one row so a blank line separates data from the total. With 3 records, data
            ' sits in rows 1 to 3, i is 4 after the loop, and the total goes to row 5 of a 6-row
            ' grid.
            i = i + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' CellBackColor applies to the current cell, so Row and Col are set before each
            ' colouring; only columns 1 and 5 to 8 are highlighted.
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, "GRAND TOTAL : ")
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 5, VB.Format(TQty, "########0.00"))
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 6, VB.Format(TRqty, "########0.00"))
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 7, VB.Format(TAmt, "########0.00"))
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 8, VB.Format(TNetAmt, "########0.00"))
            Call pmsCloseProcess(procid)
            ' Adds one more empty row below the total.
            i = i + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' The log gets the window title and at most the first 200 characters of the heading
            ' label.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
        ElseIf sr > 0 Then
            Call pmsCloseProcess(procid)
        End If
        ctcln.Close()
        csr1 = Nothing
        System.GC.Collect()
    End Sub
End Class
