' Builds the replace-in and replace-out product register in the MSHFlexGrid of a caller-supplied
' form. It adds a sixth RIM column worked out as (quantity + free quantity) × the product's
' noofcase. Option Strict Off lets the form, its grid and the recordset fields be reached through
' late binding on Object. Both queries share one ADO connection and one reused recordset variable.
' The row cursor i only moves forward, so the out section stacks under the in section, and each
' section closes with a highlighted row showing the product count, the summed amount and the
' summed RIM. A progress window started on the first replace-in record can end the run early;
' otherwise it is closed and the run is written to the user log.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 go between # delimiters and P_TCOM goes inside IN(...) as they are. The
    ''' caller in this class passes MM/dd/yyyy dates and a comma-separated list of codes. cdt1 and
    ''' cdt2 feed only the captions.
    ''' </summary>
    Public Sub ProdwiseRInROutegisterPustakP(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim ErrorLog As New clsPmsErrorLog
        Dim mysqlStr, mysqlStr1, mysqlStr2, Msg As String
        Dim mycn As ADODB.Connection
        Dim myrs As ADODB.Recordset
        Dim msChar As String
        mycn = New ADODB.Connection
        mycn.Open(constring)
        myrs = New ADODB.Recordset
        Dim i, j, k As Integer
        Dim TempMsg As String
        Dim myprocess As Integer
        Dim mypbar, mypbarS As Long
        Dim mypath As String
        Dim tpno, tqty, tfree, tamt, tcs As Double
        Dim ttotalpno, ttotalqty, ttotalfree, ttotalamt, dc1, dc2, ttotalrim As Double
        Dim myfrm As Object = myform
        Dim tdsname(15) As String

        ' Grouping also by noofcase lets that product value be selected next to the sums, which
        ' the RIM column needs. There is no ORDER BY.
        mysqlStr = "select product.pno1 as pno1,product.pname as pname,product.noofcase as noofcase,sum(replaceindetail.quantity) as ss, sum(replaceindetail.quantityfree) as ssfree, sum(replaceindetail.amount) as ssamt from (replaceindetail left join product on product.pno1=replaceindetail.pno1)left join replacein on replacein.creditno=replaceindetail.creditno  where replacein.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and replacein.pcode in(" & P_TCOM & ") GROUP BY PRODUCT.PNO1, product.pname, product.noofcase"

        myrs = Nothing
        myrs = New ADODB.Recordset
        ' A static cursor makes RecordCount and AbsolutePosition available for the progress
        ' handling below.
        Call myrs.Open(mysqlStr, mycn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Rows 2 with one fixed row gives header row 0 and a row 1 that stays empty.
        myfrm.MSHFlexGrid1.Rows = 2
        myfrm.MSHFlexGrid1.set_Cols(6)
        myfrm.MSHFlexGrid1.Fixedrows = 1

        If myrs.RecordCount > 0 Then
            myrs.MoveFirst()
        End If

        myfrm.Label3.Font = New System.Drawing.Font(myfrm.Label3.Font.name.ToString, myfrm.Label3.Font.size, FontStyle.Bold)
        myfrm.Text = "Replace In Product Wise Report"
        myfrm.Label3.Text = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        tdsname(1) = "PNO"
        tdsname(2) = "PRODUCT NAME"
        tdsname(3) = "QTY"
        tdsname(4) = "FREE"
        tdsname(5) = "AMT"
        tdsname(6) = "RIM"

        ' Column k takes tdsname(k + 1), so the six headers fill columns 0 to 5.
        For k = 0 To 5
            myfrm.MSHFlexGrid1.set_TextMatrix(0, k, tdsname(k + 1))
        Next k
        myfrm.MSHFlexGrid1.set_ColWidth(0, 1000)
        myfrm.MSHFlexGrid1.set_ColWidth(1, 3000)
        myfrm.MSHFlexGrid1.set_ColWidth(2, 1000)
        myfrm.MSHFlexGrid1.set_ColWidth(3, 1000)
        myfrm.MSHFlexGrid1.set_ColWidth(4, 1500)
        myfrm.MSHFlexGrid1.set_ColWidth(5, 1500)
        ' Code and name share one alignment value. Quantity, free, amount and RIM share another,
        ' for both data and fixed cells.
        myfrm.MSHFlexGrid1.set_ColAlignment(0, 1)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myfrm.MSHFlexGrid1.set_ColAlignment(1, 1)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myfrm.MSHFlexGrid1.set_ColAlignment(2, 7)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myfrm.MSHFlexGrid1.set_ColAlignment(3, 7)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myfrm.MSHFlexGrid1.set_ColAlignment(4, 7)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myfrm.MSHFlexGrid1.set_ColAlignment(5, 7)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        ttotalpno = 0
        tqty = 0
        tfree = 0
        tamt = 0
        tcs = 0
        ttotalamt = 0
        ttotalrim = 0
        i = 1
        k = 0
        ' A letterformat of 0 shows the form while it fills; any other value keeps it hidden.
        If letterformat = 0 Then
            Call myform.Show()
        Else
            Call myform.Hide()
        End If
        ' Trace: Rows goes from 2 to 3 and i from 1 to 2, so the title sits in row 2. Then Rows
        ' becomes 4 and i becomes 3, so the first product lands in row 3.
        myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 1
        i = i + 1
        myfrm.MSHFlexGrid1.Row = i
        myfrm.MSHFlexGrid1.Col = 1
        myfrm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myfrm.MSHFlexGrid1.set_TextMatrix(i, 1, "Replace In Products")
        myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 1
        i = i + 1
        If myrs.RecordCount > 0 Then
            myrs.MoveFirst()
        End If

        mypbar = myrs.RecordCount
        ' With no records, EOF is true at once and the section shows only its title and a total of
        ' 0.
        Do While Not myrs.EOF
            j = myrs.AbsolutePosition
            mypbarS = j
            mypath = "Replacement Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' Position 1 opens the progress window and keeps its handle. Later records poll it.
            If Val(mypbarS) = 1 Then
                myprocess = pmsSetProcess("Please Wait !!! Preparing Report.....", mypath)
            Else
                ' A true status closes the recordset and connection and returns. Rows already
                ' written stay in the grid, and the progress close and log write at the end are
                ' skipped.
                If pmsProcessStatus(myprocess, "") Then
                    If myrs.State = 1 Then myrs.Close()
                    mycn.Close()
                    Exit Sub
                End If
            End If
            TempMsg = "Gathering Information....."


            myfrm.MSHFlexGrid1.set_TextMatrix(i, 0, (LTrim(RTrim(myrs.Fields("pno1").Value))))
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 1, myrs.Fields("pname").value)
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 2, myrs.Fields("ss").value)
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 3, myrs.Fields("ssfree").value)
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 4, Format(myrs.Fields("ssamt").value, "########0.00"))

            tpno = 0
            ' Example: ss 10, ssfree 2 and noofcase 5 give tpno 12, so the RIM cell shows 60.00.
            tpno = myrs.Fields("ss").value + myrs.Fields("ssfree").value
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 5, Format(tpno * myrs.Fields("noofcase").value, "########0.00"))

            ' RIM and amount totals add raw values; only the cells are formatted.
            ttotalpno = ttotalpno + (tpno * myrs.Fields("noofcase").value)
            ttotalamt = ttotalamt + (myrs.Fields("ssamt").value)
            myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 1
            i = i + 1
            k = k + 1
            myrs.MoveNext()
        Loop

        If Not IsNothing(myrs) Then
            If myrs.State = 1 Then myrs.Close()
            myrs = Nothing
        End If
        ' i is advanced before the total, so one empty row separates the last product from its
        ' total. With two products in rows 3 and 4, the total goes in row 6.
        myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 1
        i = i + 1
        myfrm.MSHFlexGrid1.Row = i
        myfrm.MSHFlexGrid1.Col = 1
        myfrm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Str(2) is " 2" with a leading space, and the trims make the label "Total : 2".
        myfrm.MSHFlexGrid1.set_TextMatrix(i, 1, "Total : " & LTrim(RTrim(Str(k))))

        myfrm.MSHFlexGrid1.Row = i
        myfrm.MSHFlexGrid1.Col = 4
        myfrm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myfrm.MSHFlexGrid1.set_TextMatrix(i, 4, Format(ttotalamt, "########0.00"))

        myfrm.MSHFlexGrid1.Row = i
        myfrm.MSHFlexGrid1.Col = 5
        myfrm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myfrm.MSHFlexGrid1.set_TextMatrix(i, 5, Format(ttotalpno, "########0.00"))

        ' Moving two rows leaves one blank row between the in total and the out title.
        myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 2
        i = i + 2
        ' Writing the title before choosing Row and Col does not matter, because the colour goes
        ' to whichever cell Row and Col select.
        myfrm.MSHFlexGrid1.set_TextMatrix(i, 1, "Replace Out Report")

        myfrm.MSHFlexGrid1.Row = i
        myfrm.MSHFlexGrid1.Col = 1
        myfrm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 1
        i = i + 1

        ' Same columns as the in query, but taken from replaceout lines dated by invdate.
        mysqlStr = "select PRODUCT.PNAME,PRODUCT.pno1,PRODUCT.noofcase,sum(replaceoutdetail.quantity) as ss, sum(replaceoutdetail.freequantity) as ssfree, sum(replaceoutdetail.amount) as ssamt from (replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)LEFT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1  where replaceout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and replaceout.pcode in (" & P_TCOM & ")  group by PRODUCT.PNAME,PRODUCT.pno1,PRODUCT.noofcase"

        myrs = Nothing
        myrs = New ADODB.Recordset
        Call myrs.Open(mysqlStr, mycn, ADODB.CursorTypeEnum.adOpenStatic)

        If myrs.RecordCount > 0 Then
            myrs.MoveFirst()
        End If

        ' Totals and the counter k are reset so the out total reflects only replace-out rows.
        ttotalpno = 0
        tqty = 0
        tfree = 0
        tamt = 0
        tcs = 0
        ttotalamt = 0
        ttotalrim = 0
        k = 0
        If myrs.RecordCount > 0 Then
            myrs.MoveFirst()
        End If
        ' This loop never polls the progress window, so the out section cannot be stopped midway.
        Do While Not myrs.EOF
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 0, (LTrim(RTrim(myrs.Fields("pno1").Value))))
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 1, myrs.Fields("pname").value)
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 2, myrs.Fields("ss").value)
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 3, myrs.Fields("ssfree").value)
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 4, Format(myrs.Fields("ssamt").value, "########0.00"))

            tpno = 0
            tpno = myrs.Fields("ss").value + myrs.Fields("ssfree").value
            myfrm.MSHFlexGrid1.set_TextMatrix(i, 5, Format(tpno * myrs.Fields("noofcase").value, "########0.00"))

            ttotalpno = ttotalpno + (tpno * myrs.Fields("noofcase").value)
            ttotalamt = ttotalamt + (myrs.Fields("ssamt").value)
            myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 1
            i = i + 1
            k = k + 1
            myrs.MoveNext()
        Loop

        If Not IsNothing(myrs) Then
            If myrs.State = 1 Then myrs.Close()
            myrs = Nothing
        End If

        myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 1
        i = i + 1
        myfrm.MSHFlexGrid1.Row = i
        myfrm.MSHFlexGrid1.Col = 1
        myfrm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myfrm.MSHFlexGrid1.set_TextMatrix(i, 1, "Total : " & LTrim(RTrim(Str(k))))

        myfrm.MSHFlexGrid1.Row = i
        myfrm.MSHFlexGrid1.Col = 4
        myfrm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myfrm.MSHFlexGrid1.set_TextMatrix(i, 4, Format(ttotalamt, "########0.00"))

        myfrm.MSHFlexGrid1.Row = i
        myfrm.MSHFlexGrid1.Col = 5
        myfrm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myfrm.MSHFlexGrid1.set_TextMatrix(i, 5, Format(ttotalpno, "########0.00"))

        ' One trailing empty row is added after the out total.
        myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 1
        i = i + 1
        ' myprocess is the handle set on the first replace-in record.
        pmsCloseProcess(myprocess)

        ' The log gets the window title and up to 200 characters of the caption.
        Call WriteUserlog(myfrm.Text, Mid(myfrm.Label3.Text, 1, 200), constring, LoginOperator)

        myfrm = Nothing
        mycn.Close()
        myrs = Nothing
        GC.Collect()
        Exit Sub
    End Sub
End Class
