' Builds a party-by-product order grid on the passed form from one query that sums quantity, free
' quantity and amount per party and product for the given date range and party codes, sorted by
' party then product. The rows are walked once in that order. Each new party gets a yellow header
' row and each product a row beneath it, while the POF variables keep the party's running sums for
' a TOTAL row written when the party changes or the data ends. Party sums are added into the PNT
' grand totals before they are reset, and a G TOTAL row closes the grid. A progress window opened
' on the first record can cancel the report, which then exits without totals or a user log.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports ADODB

Partial Public Class EvneVex

    Sub NK_CompanyProductwise220713(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and the next one runs, so a bad value leaves a cell unset
        ' rather than stopping the report.
        On Error Resume Next
        Dim ErrorLog As New clsPmsErrorLog
        Dim NK As New ADODB.Connection
        Dim rptno As Integer, j As Integer, i As Integer, r As Integer
        Dim tmpstr As String, comppcode As String, strsql As String, tpcode As String
        Dim POFQTY As Double, POFFREE As Double, POFAMT As Double, PNTQTY As Double, PNTFREE As Double, PNTAMT As Double
        Dim TOTROW As Long, GTOTROW As Long
        Dim tmpmsg As String
        Dim rcount As Long, r1 As Long
        Dim rs1 As New ADODB.Recordset

        NK.Open(constring)
        ' A letterformat of 0 shows the form at once; any other value keeps it hidden while the
        ' grid is still filled the same way.
        If letterformat = 0 Then myform.Show() Else myform.Hide()

        With myform
            .Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
            myform.Text = "Order Out Product Wise"

            myform.Label3.Text = "Order Out Product Wise From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy") + " As On " + Format(Now.Date, "dd/MM/yy")

            j = 0
            ' Three rows to start: header row 0, row 1 left blank, and row 2 where the first party
            ' header goes, since r starts at 2. Each later write adds one row after it, so Rows
            ' stays at r + 1 and row r always exists.
            myform.MSHFlexGrid1.Rows = 3 : myform.MSHFlexGrid1.set_Cols(4)
            myform.MSHFlexGrid1.Fixedrows = 1
            myform.MSHFlexGrid1.set_TextMatrix(0, j, "COMPANY / PRODUCT")
            myform.MSHFlexGrid1.set_ColWidth(j, 2500)
            myform.MSHFlexGrid1.set_ColAlignment(j, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1) : j = j + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, j, "ITEMS")
            myform.MSHFlexGrid1.set_ColWidth(j, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(j, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7) : j = j + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, j, "FREE")
            myform.MSHFlexGrid1.set_ColWidth(j, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(j, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7) : j = j + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, j, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(j, 1600)
            myform.MSHFlexGrid1.set_ColAlignment(j, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7) : j = j + 1

            j = 0
            ' The dates go inside # literals, which Access SQL reads month-first, so p_Dt1 and
            ' p_Dt2 must already be text such as "04/01/2023". P_TPROD1 is placed inside IN ( ) as
            ' it stands, so it must be a ready comma-separated list of codes. Grouping is by
            ' names, so products sharing a name under one party merge into one row.
            strsql = "SELECT PARTY.PNAME AS PARTY," & _
                     "product.pname AS PRODUCT," & _
                     "SUM(companyorderdetail.quantity) AS QTY, " & _
                    "SUM(companyorderdetail.free)AS FREE, " & _
                    "SUM(companyorderdetail.amount)AS AMT " & _
                    "FROM ((companyorderdetail LEFT JOIN product " & _
                    "ON product.pno1=companyorderdetail.pno1)" & _
                    "LEFT JOIN companyorder ON companyorder.SNO=companyorderdetail.sno)" & _
                    "LEFT JOIN party ON party.pcode=companyorder.pcode " & _
                    "WHERE companyorder.[DATE] between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND companyorder.PCODE IN (" & P_TPROD1 & ") " & _
                    " GROUP BY product.pname,party.pname ORDER BY party.pname,product.pname"

            rs1 = Nothing : rs1 = New ADODB.Recordset
            rs1.Open(strsql, NK, CursorTypeEnum.adOpenStatic)
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                r = 2
                rcount = rs1.RecordCount
                Do While Not rs1.EOF
                    ' AbsolutePosition counts from 1, so the progress window is created only on
                    ' the first record and every later record polls it for a cancel.
                    i = rs1.AbsolutePosition
                    r1 = i
                    tmpstr = "Order Out Product Wise From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
                    If Val(r1) = 1 Then
                        rptno = pmsSetProcess("Please Wait !!! Preparing Report.....", tmpstr)
                    Else
                        ' A cancel leaves at once, so no totals are written, no user log is made
                        ' and pmsCloseProcess is not called for rptno.
                        If pmsProcessStatus(rptno, "") = True Then
                            rs1.Close()
                            NK.Close()
                            rs1 = Nothing
                            Exit Sub
                        End If
                    End If
                    tmpmsg = "Gathering Information....."

                    comppcode = rs1("party").value
                    ' tpcode starts empty, so the first record with a non-empty party name opens
                    ' the first party header.
                    If comppcode <> tpcode Then
                        ' A party with only one product row gets no TOTAL row, since that row
                        ' already shows its total. A party with three rows gets "TOTAL : 3" with
                        ' the three columns summed.
                        If TOTROW > 1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(r, 0, "TOTAL : " & Val(TOTROW))
                            myform.MSHFlexGrid1.Row = r
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(r, 1, Format(Val(POFQTY), "#####0.0"))
                            myform.MSHFlexGrid1.Row = r
                            myform.MSHFlexGrid1.Col = 1
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(r, 2, Format(Val(POFFREE), "#####0.0"))
                            myform.MSHFlexGrid1.Row = r
                            myform.MSHFlexGrid1.Col = 2
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(r, 3, Format(Val(POFAMT), "#####0.00"))
                            myform.MSHFlexGrid1.Row = r
                            myform.MSHFlexGrid1.Col = 3
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            r = r + 1
                        End If
                        ' The party sums go into the grand totals whether or not a TOTAL row was
                        ' written, then are reset for the next party.
                        GTOTROW = GTOTROW + TOTROW
                        TOTROW = 0
                        PNTQTY = PNTQTY + POFQTY : POFQTY = 0
                        PNTFREE = PNTFREE + POFFREE : POFFREE = 0
                        PNTAMT = PNTAMT + POFAMT : POFAMT = 0

                        myform.MSHFlexGrid1.set_TextMatrix(r, 0, rs1("party").value)
                        myform.MSHFlexGrid1.Row = r
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        r = r + 1
                    End If
                    tpcode = rs1("party").value
                    ' Each product row fills columns 0 to 3 in order and adds its qty, free and
                    ' amt to the party sums that feed the TOTAL row.
                    j = 0
                    myform.MSHFlexGrid1.set_TextMatrix(r, j, rs1("product").value) : j = j + 1
                    myform.MSHFlexGrid1.set_TextMatrix(r, j, Format(rs1("qty").value, "####0.0")) : j = j + 1
                    POFQTY = POFQTY + rs1("qty").value
                    myform.MSHFlexGrid1.set_TextMatrix(r, j, Format(rs1("free").value, "#####0.0")) : j = j + 1
                    POFFREE = POFFREE + rs1("free").value
                    myform.MSHFlexGrid1.set_TextMatrix(r, j, Format(rs1("amt").value, "######0.00")) : j = j + 1
                    POFAMT = POFAMT + rs1("amt").value
                    TOTROW += 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    r = r + 1
                    rs1.MoveNext()
                Loop
                ' After the last record, the open party is closed the same way a party change
                ' closes it.
                If TOTROW > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(r, 0, "TOTAL: " & Val(TOTROW))
                    myform.MSHFlexGrid1.Row = r
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(r, 1, Format(Val(POFQTY), "#####0.0"))
                    myform.MSHFlexGrid1.Row = r
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(r, 2, Format(Val(POFFREE), "#####0.0"))
                    myform.MSHFlexGrid1.Row = r
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(r, 3, Format(Val(POFAMT), "#####0.00"))
                    myform.MSHFlexGrid1.Row = r
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    r = r + 1
                End If
                GTOTROW = GTOTROW + TOTROW
                TOTROW = 0
                PNTQTY = PNTQTY + POFQTY : POFQTY = 0
                PNTFREE = PNTFREE + POFFREE : POFFREE = 0
                PNTAMT = PNTAMT + POFAMT : POFAMT = 0

                ' This skips one row, leaving a blank line between the last party and the G TOTAL
                ' row. GTOTROW counts product rows, so two parties with 3 and 1 products give "G
                ' TOTAL : 4".
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                r = r + 1
                ' Row and Col are set before each cell is written so the bold and yellow styling
                ' land on that cell.
                myform.MSHFlexGrid1.Row = r
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(r, 0, "G TOTAL : " & Val(GTOTROW))
                myform.MSHFlexGrid1.Row = r
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(r, 1, Format(Val(PNTQTY), "#####0.0"))
                myform.MSHFlexGrid1.Row = r
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(r, 2, Format(Val(PNTFREE), "#####0.0"))
                myform.MSHFlexGrid1.Row = r
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(r, 3, Format(Val(PNTAMT), "#####0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                r = r + 1

                ' The log and progress close run only when the query returned rows; an empty
                ' result leaves just the header and two blank rows.
                Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
                Call pmsCloseProcess(rptno)
            End If
            NK.Close()
            rs1 = Nothing
            GC.Collect()
        End With
    End Sub
End Class
