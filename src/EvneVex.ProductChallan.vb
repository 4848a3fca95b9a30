' Builds a per-product pending challan grid for one salesperson. For every product it totals
' quantity plus free units on that salesperson's company orders in the period, and quantity, free
' and replacement units on that salesperson's sales in the same period. It shows the difference as
' the balance. The salesperson comes from the first party row matching P_TCOM. A progress window
' opens on the first product and is polled on each later one, and a user-log entry is written once
' the loop finishes.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    'This Function is used to show the Product Wise Saleman Pending Challan Detail
    '*******************************************************************************
    Public Sub ProductChallan(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        'VARIABLE DECLARATION OF CLASSES
        '********************************
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim invconn As New ADODB.Connection
        invconn.Open(constring)

        'VARIABLE DECLARATION OF FORMS
        '****************************
        Dim astr(8) As String

        'VARIABLE DECLARATION OF VARIABLES
        '*********************************
        Dim pro As String
        Dim COMPANY_NAME As String
        Dim COMPANY_STR As String
        Dim rc As Integer
        Dim n As Integer
        Dim m As Integer
        Dim i As Integer
        Dim cr As Integer
        Dim x As Double
        Dim R_Val As String
        Dim proid As String
        Dim processid As Integer
        Dim msgstr As String
        Dim totrec As Long
        Dim recpos As Long

        'VARIABLE DECLARATION OF RECORDSETS
        '**********************************
        Dim RsProduct As New ADODB.Recordset
        Dim RsPending As New ADODB.Recordset
        Dim RsProduct1 As New ADODB.Recordset

        ' LetterFormat 0 shows the form; any other value fills it while it is hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| SalesMan Wise Challan Format ||"

        m = 0

        ' Only the first matching party is read. Its name goes into the caption and its pcode
        ' becomes the salesperson number in every query below, so any further codes in P_TCOM have
        ' no effect.
        pro = "SELECT PARTY.PNAME,PCODE FROM PARTY WHERE PCODE IN (" & P_TCOM & ") ORDER BY PNAME"
        RsProduct = Nothing
        RsProduct = New ADODB.Recordset
        RsProduct.Open(pro, invconn, ADODB.CursorTypeEnum.adOpenStatic)
        If RsProduct.RecordCount > 0 Then
            COMPANY_NAME = RsProduct("PNAME").Value
            COMPANY_STR = RsProduct("PCODE").Value
        End If
        myform.Label3.Text = "SalesMan Wise Challan " & COMPANY_NAME & " As On  " & Format(cdt2, "dd/MM/yy")
        If Not IsNothing(RsProduct) Then
            If RsProduct.State = ADODB.ObjectStateEnum.adStateOpen Then
                RsProduct.Close()
            End If
            RsProduct = Nothing
        End If

        With myform
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(5)
            .MSHFlexGrid1.fixedRows = 1

            astr(1) = "PRODUCT NAME"
            .MSHFlexGrid1.set_ColWidth(0, 2500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            astr(2) = "OPENING"
            .MSHFlexGrid1.set_ColWidth(1, 1200)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)

            astr(3) = "RECEIVE"
            .MSHFlexGrid1.set_ColWidth(2, 1200)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            astr(4) = "SALE"
            .MSHFlexGrid1.set_ColWidth(3, 1200)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            astr(5) = "BALANCE"
            .MSHFlexGrid1.set_ColWidth(4, 1200)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            ' Headers k = 1 to 5 go into columns k - 1, so astr(0) is never used.
            For i = 1 To 5
                .MSHFlexGrid1.set_TextMatrix(0, i - 1, astr(i))
            Next

            cr = 0
            i = 1

            pro = "SELECT PRODUCT.PNAME,PRODUCT.PNO1 FROM PRODUCT ORDER BY PNO1"
            RsProduct = Nothing
            RsProduct = New ADODB.Recordset
            RsProduct.Open(pro, invconn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A static cursor gives a real RecordCount and AbsolutePosition, which the progress
            ' logic below relies on.
            If RsProduct.RecordCount > 0 Then RsProduct.MoveFirst()
            totrec = RsProduct.RecordCount
            R_Val = "SalesMan Wise Challan Format From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            While Not RsProduct.EOF
                rc = RsProduct.AbsolutePosition
                recpos = rc
                R_Val = "SalesMan Wise Challan Format From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first product starts the progress window. On any later one, a true result
                ' from pmsProcessStatus closes the recordset and connection and returns at once,
                ' without writing the user log.
                If Val(recpos) = 1 Then
                    processid = pmsSetProcess("Please Wait !!! Preparing Report.....", R_Val)
                ElseIf pmsProcessStatus(processid, "") Then
                    RsProduct.Close()
                    invconn.Close()
                    Exit Sub
                End If
                msgstr = "Gathering Information....."

                proid = RsProduct.Fields("pno1").Value
                .MSHFlexGrid1.set_TextMatrix(i, 0, VB.LTrim(VB.RTrim(RsProduct.Fields("pname").Value)))
                ' Dates are cut by position from the Date's default text, which expects
                ' dd/MM/yyyy: 05/03/2024 gives 03-05-2024, the month-first order Jet reads inside
                ' # marks. Str writes each code as a number with a leading space, which the trims
                ' remove, so the codes go in unquoted.
                pro = "select sum(quantity+free) as qwe1 from companyorderdetail where ((sno in (select companyorder.sno from companyorder where (date between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and salespersonno =" & VB.LTrim(VB.RTrim(Str(COMPANY_STR))) & "))) and (pno1=" & VB.LTrim(VB.RTrim(Str(proid))) & "))"
                RsPending = Nothing
                RsPending = New ADODB.Recordset
                RsPending.Open(pro, invconn, ADODB.CursorTypeEnum.adOpenStatic)
                cr = 0
                n = 0
                ' SUM over no matching rows yields Null, so a product with no orders keeps n at 0
                ' instead of failing.
                If Not IsDBNull(RsPending.Fields("qwe1").Value) Then
                    n = RsPending.Fields("qwe1").Value
                End If
                pro = "select sum(quantity+freequantity+repqty) as qwe2 from saledetail where ((invno in (select sale.invno from sale where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and salespersonno =" & VB.LTrim(VB.RTrim(Str(COMPANY_STR))) & "))) and (pno1=" & VB.LTrim(VB.RTrim(Str(proid))) & "))"
                RsProduct1 = Nothing
                RsProduct1 = New ADODB.Recordset
                RsProduct1.Open(pro, invconn, ADODB.CursorTypeEnum.adOpenStatic)
                x = 0.0#
                If Not IsDBNull(RsProduct1.Fields("qwe2").Value) Then
                    x = RsProduct1.Fields("qwe2").Value
                End If
                ' Balance is ordered minus sold: 120 ordered and 45 sold leave 75. n and cr are
                ' Integers, so fractional sums are rounded when stored.
                cr = n - x
                If Not IsNothing(RsPending) Then
                    If RsPending.State = ADODB.ObjectStateEnum.adStateOpen Then
                        RsPending.Close()
                    End If
                    RsPending = Nothing
                End If
                If Not IsNothing(RsProduct1) Then
                    If RsProduct1.State = ADODB.ObjectStateEnum.adStateOpen Then
                        RsProduct1.Close()
                    End If
                    RsProduct1 = Nothing
                End If
                ' Columns 2 to 4 take the ordered, sold and balance figures for row i.
                .MSHFlexGrid1.set_TextMatrix(i, 2, n)
                .MSHFlexGrid1.set_TextMatrix(i, 3, x)
                .MSHFlexGrid1.set_TextMatrix(i, 4, cr)

                ' Each product adds one row even when both totals are 0, so the grid always ends
                ' with one empty row below the last product.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                i = i + 1

                RsProduct.MoveNext()
            End While
        End With

        ' The log gets the form title and at most the first 200 characters of the caption.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' With no products the progress window was never opened, and processid is still 0 here.
        Call pmsCloseProcess(processid)
        If Not IsNothing(RsProduct) Then
            If RsProduct.State = ADODB.ObjectStateEnum.adStateOpen Then
                RsProduct.Close()
            End If
            RsProduct = Nothing
        End If
        invconn.Close()
        RsProduct = Nothing
        RsProduct1 = Nothing
        RsPending = Nothing
        GC.Collect()
    End Sub
End Class
