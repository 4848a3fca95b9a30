' Shows on the passed form a two-section grid that totals product quantities used as input and
' produced as output by processing records in a date range whose plan is in the quoted list
' P_TCOM. Each section groups detail rows by product number and looks up each product's number and
' name. Each section then ends with a count row. One connection serves both summary queries and
' the per-product lookups, and it is closed at the end or when the first query fails.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

    Public Sub ProcessingReportDateWiseProduct_g170318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        On Error Resume Next

        Dim cn As New Connection
        cn.Open(constring)

        ' The grid is cut to nothing before it is rebuilt as a header row plus one row, with four
        ' columns.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0)
        Dim hdr(15) As String
        myform.MSHFlexGrid1.Clear()
        myform.Show()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(4)
        myform.MSHFlexGrid1.FixedCols = 0

        myform.Text = "Production Report Date Wise"
        myform.Label3.Text = "Production Report Date Wise  From " & VB.Format(cdt1, "dd/MM/yyyy") & " To " & VB.Format(cdt2, "dd/MM/yyyy")

        hdr(1) = "PNo"
        hdr(2) = "Product Name"
        hdr(3) = "In Prod."
        hdr(4) = "Out Prod."

        Dim a As Integer
        ' hdr is filled from index 1, so column a gets hdr(a + 1).
        For a = 0 To 3
            myform.MSHFlexGrid1.set_TextMatrix(0, a, hdr(a + 1))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 900)
        myform.MSHFlexGrid1.set_ColWidth(1, 4000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)

        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        ' Only the two quantity columns use alignment 7, which is right-centre in MSHFlexGrid.
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)

        Dim rs8, rs5 As New Recordset
        Dim rs4 As Recordset
        Err.Clear()
        ' The date literals are cut from the text form of cdt1 and cdt2 and assume it reads
        ' dd/MM/yyyy, which is rearranged to MM-dd-yyyy. P_TCOM is placed as is inside IN (...),
        ' so it must already be a quoted list such as 'B1','B2', as
        ' ProcessingReportDateWiseProduct_MAIN_g170318 builds it.
        rs8.Open("select inpno1, sum(inpno1qty) as pqw from processingindetail where processingname in (select processing.processingname from processing where (dateofprocessing between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and planforprocessing in (" & P_TCOM & "))) group by inpno1", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' A failure here shows the message, closes the connection and ends before any detail rows
        ' are written.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If cn.State = 1 Then cn.Close()
            Exit Sub
        End If

        Dim s As Integer

        ' Trace with 2 input products: the title goes on row 1, the items on rows 3 and 4 and the
        ' total on row 5. The output title then lands on row 7, and its items start at row 9.
        If rs8.RecordCount > 0 Then rs8.MoveFirst()
        s = 1 : a = 0
        myform.MSHFlexGrid1.set_TextMatrix(s, 1, "IN PRODUCT DETAIL")
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2 : s = s + 2
        rs4 = New Recordset
        Do While rs8.EOF = False
            If rs4.State = 1 Then rs4.Close()
            ' When a product number has no match, the code and name cells stay empty but its
            ' quantity is still written.
            rs4.Open("SELECT * FROM product where pno1=" & rs8.Fields("inpno1").Value, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            If rs4.RecordCount > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(s, 0, rs4.Fields("pno1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(s, 1, rs4.Fields("pname").Value)
            End If

            myform.MSHFlexGrid1.set_TextMatrix(s, 2, rs8.Fields("pqw").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            s = s + 1
            a = a + 1

            rs8.MoveNext()

        Loop
        myform.MSHFlexGrid1.set_TextMatrix(s, 1, "Total-" & LTrim(RTrim(Str(a))))
        ' The count restarts so that the output total counts only output rows.
        a = 0
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2 : s = s + 2

        If rs5.State = 1 Then rs5.Close()
        rs5.Open("select outpno1, sum(outpno1qty) as pqw from processingoutdetail where processingname in (select processing.processingname from processing where (dateofprocessing between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and planforprocessing in (" & P_TCOM & "))) group by outpno1", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rs5.RecordCount > 0 Then rs5.MoveFirst()
        myform.MSHFlexGrid1.set_TextMatrix(s, 1, "OUT PRODUCT DETAIL")
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2 : s = s + 2
        Do While rs5.EOF = False
            If rs4.State = 1 Then rs4.Close()
            rs4.Open("SELECT * FROM product where pno1=" & rs5.Fields("outpno1").Value, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            If rs4.RecordCount > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(s, 0, rs4.Fields("pno1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(s, 1, rs4.Fields("pname").Value)
            End If

            ' Output quantities go in column 3, while input quantities used column 2.
            myform.MSHFlexGrid1.set_TextMatrix(s, 3, rs5.Fields("pqw").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            s = s + 1
            a = a + 1

            rs5.MoveNext()

        Loop
        myform.MSHFlexGrid1.set_TextMatrix(s, 1, "Total-" & LTrim(RTrim(Str(a))))
        If cn.State = 1 Then cn.Close()

    End Sub
End Class
