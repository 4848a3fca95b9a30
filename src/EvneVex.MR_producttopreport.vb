' Builds a two-column "top product" report of net sales per product into a flex grid on the passed
' form, reading over an ADODB connection from tables named sale and transferout. Two aggregate
' queries are built, one per source, each grouped by product, party and district. FromTbl picks
' one or both, and an outer query re-sums them by product and orders them by net amount
' descending. The rows are then written one by one, followed by a highlighted grand total. A
' progress window is opened before the query and closed at the end, and the form's caption label
' is set to describe the source and date range.
Partial Public Class EvneVex
    Private Sub MR_producttopreport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal Item1Code As String, ByVal tblType As Long, ByVal groupType As Long, ByVal isGroup As Boolean, ByVal FromTbl As Long, ByVal Record As Long, ByVal Item1Name As String, ByVal LoginOperator As String)
        ' With Resume Next, a failing statement is skipped rather than stopping the routine, so a
        ' bad connection string or query leaves the grid with just its header and the cleanup
        ' steps below still run.
        On Error Resume Next
        Dim clName As New clsPmsErrorLog
        Dim mCon As New ADODB.Connection, ist As Integer
        Dim sno As Integer, scaption As String
        Dim A1 As Double, TA1 As Double
        Dim NC1 As Long, NC2 As Long, NC3 As Long
        Dim ch As String, NQ As String, OQ As String

        mCon.Open(constring)

        Dim mrs1 As New ADODB.Recordset, mrs12 As New ADODB.Recordset

        Dim i_prd As Integer
        Dim tCaption As String = ""
        With myform
            ' Row 0 becomes the header; in grouped mode an extra empty row follows it, which is
            ' why the cursor later starts at row 2 instead of 1.
            .MSHFlexGrid1.set_Cols(2)
            .MSHFlexGrid1.Rows = 0
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

            .MSHFlexGrid1.set_TextMatrix((.MSHFlexGrid1.Rows - 1), 0, "PRODUCT")
            .MSHFlexGrid1.set_ColWidth(0, 4500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix((.MSHFlexGrid1.Rows - 1), 1, "NET SALE")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            If isGroup = True Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            End If
        End With

        ' ist is only declared, so it holds zero and the progress window is opened; i_prd keeps
        ' the handle that pmsCloseProcess needs at the end.
        If ist = 0 Then
            scaption = "Top Party Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            i_prd = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", scaption)
        End If

        Dim Q1, Q2 As String

        ' Each line's net value is quantity times rate less discount, e.g. 10 at 5.00 with a 3.00
        ' discount gives 47.00. Item1Code is pasted into the IN list as it stands, so it must
        ' already be a comma-separated list of product numbers. Dates use the # MM/dd/yyyy literal
        ' form of Access SQL.
        Q1 = ("SELECT [product].[pname] AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt2 FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN product ON saledetail.pno1 = [product].[pno1] where saledetail.pno1 in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY [product].[pname], party.pname, district.districtname")
        ' Same column shape as Q1 but over transfer-out lines, so the two can be combined with
        ' union all.
        Q2 = "SELECT [product].[pname] AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt2 FROM (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1] where transferoutdetail.pno1 in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY [product].[pname], party.pname, district.districtname"

        tCaption = "Product Wise"
        tCaption = tCaption & " Top Product Analysis"

        Dim MSQl As String, MSql1 As String, Msql2 As String, jCol As Long, i1 As Long
        Dim tFld1 As String

        Dim SQ1 As String

        Dim Query1 As String
        Dim Query1_1 As String
        Dim Query2 As String

        Dim tHavingClause As String
        Dim tGroupByClause As String

        Dim tOrderByClause As String

        Dim strGroupBy As String
        strGroupBy = " Group By groupname "

        Dim strOrderBy As String
        strOrderBy = " Order by netamt DESC"

        Dim strField As String
        strField = " "

        Dim SQuery As String
        Dim SQuery2 As String
        Dim SQuery3 As String
        Dim SQuery4 As String

        ' FromTbl 1 reads sales only, 2 reads transfer-outs only, and any other value reads both
        ' together; the outer query re-groups by product name, folding every party and district
        ' row into one total per product.
        If FromTbl = 1 Then
            Query1_1 = "Select " & strField & " groupname,sum(netamt2) as netamt from (" & Q1 & ")" & strGroupBy
            SQuery = "Select distinct groupname from (" & Q1 & ")"
            tCaption = tCaption & " (Sale)"
        ElseIf FromTbl = 2 Then
            Query1_1 = "Select " & strField & " groupname,sum(netamt2) as netamt from (" & Q2 & ")" & strGroupBy
            SQuery = "Select distinct groupname from (" & Q2 & ")"
            tCaption = tCaption & " (Tout)"
        Else
            Query1_1 = "Select " & strField & " groupname,sum(netamt2) as netamt from (" & Q1 & " union all " & Q2 & ")" & strGroupBy
            SQuery = "Select distinct groupname from (" & Q1 & " union all " & Q2 & ")"
            tCaption = tCaption & " (Sale/Tout)"
        End If

        Dim newOpen As String
        ' Descending order on the summed amount puts the largest-selling product in the first data
        ' row.
        newOpen = "select * from (" & Query1_1 & ") " & strOrderBy

        If isGroup = True Then
            SQuery = "Select distinct groupname from (" & Query1_1 & ")"
            tCaption = tCaption & " [Grouped]"
        End If

        tCaption = tCaption & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        mrs1 = Nothing

        mrs1 = New ADODB.Recordset
        mrs1.Open(newOpen, mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim gAmount As Double = 0
        Dim gItem1Amount As Double = 0
        Dim gcount1 As Long = 0
        Dim gCount As Long = 0
        Dim gcount2 As Long = 0

        Dim ar As Object = Split(Item1Name, ",")
        If Not isGroup Then
            With myform
                ' State 1 means the recordset opened; in grouped mode this whole block is skipped,
                ' so no product rows are written.
                If mrs1.State = 1 AndAlso mrs1.RecordCount > 0 Then

                    Dim tCustName As String = ""

                    While mrs1.EOF = False
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, mrs1.Fields("groupname").Value)
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, Format(mrs1.Fields("netamt").Value, "#0.00"))

                        ' gAmount and gItem1Amount gain the same amount on each pass; the grand
                        ' total row reads gItem1Amount.
                        gAmount = Val(gAmount) + mrs1.Fields("netamt").Value

                        gItem1Amount = Val(gItem1Amount) + mrs1.Fields("netamt").Value

                        gCount += 1
                        gcount1 += 1

                        mrs1.MoveNext()
                    End While


                    ' A total is shown only for two or more products. Three rows are added and the
                    ' total sits in the middle one. With a header and four products, the grid
                    ' grows from 5 to 8 rows, the total lands in row 6, and rows 5 and 7 stay
                    ' blank as spacers.
                    If gcount1 > 1 Then
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3


                        .MSHFlexGrid1.set_TextMatrix((.MSHFlexGrid1.Rows - 2), 0, "GRAND TOTAL : " & gcount1)
                        .MSHFlexGrid1.set_TextMatrix((.MSHFlexGrid1.Rows - 2), 1, Format(Val(gItem1Amount), "#0.00"))

                        ' CellFontBold and CellBackColor act on the currently selected cell, so
                        ' Row and Col are set before each styling pair.
                        .MSHFlexGrid1.Row = (.MSHFlexGrid1.Rows - 2)
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellBackColor = Color.Yellow

                        .MSHFlexGrid1.Col = 1
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If

                End If

            End With
        End If


        ' With no product rows, one blank row is added so that making row 0 fixed still leaves a
        ' non-fixed row to select.
        If gcount1 = 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Col = 0
        If isGroup Then
            myform.MSHFlexGrid1.Row = 2
        Else
            myform.MSHFlexGrid1.Row = 1
        End If

        ' A Font cannot be changed in place, so a new bold one is built from the label's current
        ' name and size.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Text = "|| Top Party Analysis (Special Report) ||"

        myform.Label3.Text = tCaption

        ' The recordset is closed before the connection; State 1 again means it is open.
        If Not IsNothing(mrs1) Then
            If mrs1.State = 1 Then
                mrs1.Close()
            End If
            mrs1 = Nothing

        End If

        ' Closes the progress window by the handle returned from pmsSetProcess.
        SK_ModGlobal.pmsCloseProcess(i_prd)
        myform = Nothing

        mCon.Close()

        mrs1 = Nothing
        GC.Collect()
    End Sub

End Class
