' Builds a party-wise due-date interest grid on myform from one unioned query of sale or
' transfer-out invoices (chosen by qtype), opening-balance debits and, when sw_jrl is 1, debit
' journal entries, sorted by party. A single loop writes a three-row heading whenever the party
' changes and the rate is positive, then one row per item with a positive rate. For each item it
' calls RG_ShowPaymentinterest_Original and sums the three "::"-separated results into party and
' grand totals. Balances are shown as the gross amount, with nothing deducted, and the connection
' is the only resource closed at the end.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' qtype arrives as Object, and Option Strict Off lets it be compared with 1, 2 and 3 through
    ''' late binding, just as the myform calls are.
    ''' </summary>
    Public Sub RG_PartyPaymentDetail_Interest_Original(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal INTEREST_TYPE As Integer, ByVal sw_jrl As Integer, ByVal LoginOperator As String)
        On Error Resume Next
        Dim mysqlconn As New ADODB.Connection
        mysqlconn.Open(constring)
        myform.Text = "Party Wise Due Date Interest Amount Detail"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The dates are joined with their default string conversion, so their format follows the
        ' current culture settings.
        myform.Label3.Text = "Party Wise Due Date Interest Amount Detail From " & cdt1 & " To " & cdt2
        Dim ColArray(10) As Object
        Dim i As Integer
        Dim r As Integer
        Dim rl As Integer
        ' Row 0 is the fixed header and j starts at 2, leaving row 1 blank. Because the grid grows
        ' by one row for each line written, j always points at its last row.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.Cols = 11
        myform.MSHFlexGrid1.fixedRows = 1
        i = 0
        r = 0
        rl = 0
        ' Columns 0 to 10 are set up in turn through i. Alignment 1 is left-centre and 7 is
        ' right-centre; unlike the other number columns, INST RATE is left-aligned.
        myform.MSHFlexGrid1.TextMatrix(0, i) = "INVNO"
        myform.MSHFlexGrid1.ColWidth(i) = 2200
        myform.MSHFlexGrid1.ColAlignment(i) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 1
        i = i + 1
        myform.MSHFlexGrid1.TextMatrix(0, i) = "INV DATE"
        myform.MSHFlexGrid1.ColWidth(i) = 1200
        myform.MSHFlexGrid1.ColAlignment(i) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 1
        i = i + 1
        myform.MSHFlexGrid1.TextMatrix(0, i) = "DUE DATE"
        myform.MSHFlexGrid1.ColWidth(i) = 3000
        myform.MSHFlexGrid1.ColAlignment(i) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 1
        i = i + 1
        myform.MSHFlexGrid1.TextMatrix(0, i) = "AMT."
        myform.MSHFlexGrid1.ColWidth(i) = 1500
        myform.MSHFlexGrid1.ColAlignment(i) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 7
        i = i + 1
        myform.MSHFlexGrid1.TextMatrix(0, i) = "PAID"
        myform.MSHFlexGrid1.ColWidth(i) = 1500
        myform.MSHFlexGrid1.ColAlignment(i) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 7
        i = i + 1
        myform.MSHFlexGrid1.TextMatrix(0, i) = "BAL."
        myform.MSHFlexGrid1.ColWidth(i) = 1500
        myform.MSHFlexGrid1.ColAlignment(i) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 7
        i = i + 1
        myform.MSHFlexGrid1.TextMatrix(0, i) = "NO"
        myform.MSHFlexGrid1.ColWidth(i) = 1400
        myform.MSHFlexGrid1.ColAlignment(i) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 1
        i = i + 1
        myform.MSHFlexGrid1.TextMatrix(0, i) = "DATE"
        myform.MSHFlexGrid1.ColWidth(i) = 1400
        myform.MSHFlexGrid1.ColAlignment(i) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 1
        i = i + 1

        myform.MSHFlexGrid1.TextMatrix(0, i) = "DUE DAYS"
        myform.MSHFlexGrid1.ColWidth(i) = 1100
        myform.MSHFlexGrid1.ColAlignment(i) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 7
        i = i + 1
        myform.MSHFlexGrid1.TextMatrix(0, i) = "INST RATE"
        myform.MSHFlexGrid1.ColWidth(i) = 1200
        myform.MSHFlexGrid1.ColAlignment(i) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 1
        i = i + 1
        myform.MSHFlexGrid1.TextMatrix(0, i) = "INST AMT"
        myform.MSHFlexGrid1.ColWidth(i) = 1400
        myform.MSHFlexGrid1.ColAlignment(i) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(i) = 7
        i = i + 1
        myform.Show()
        Dim k As Integer
        Dim j As Integer
        j = 2
        i = 0
        Dim rs As New ADODB.Recordset
        Dim sql As String
        Dim strc As String
        Dim sqlstra As String
        ' Despite their names, sql holds the journal-debit query and strc the opening-balance
        ' query, while sqlstra becomes the statement that is run. Journal rows are filtered by
        ' entry date and return an empty DUEDATE.
        sql = "SELECT  'JRL-'+journaldetail.mno as INVNO, journaldetail.mdate AS INVDATE,'' AS  DUEDATE,journaldetail.dramount AS GROSS, journaldetail.paid, party.pname, party.address1, party.city, party.interestrate AS INTRATE FROM journaldetail INNER JOIN party ON journaldetail.pcode = party.pcode " _
 & "Where party.pcode IN (" & P_TPROD1 & ") AND journaldetail.mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and acctype='Dr'"
        strc = "SELECT 'O-DIST-'+Openingbalance.[no1] AS Invno,openingbalance.date AS INVDATE,openingbalance.duedate AS DUEDATE,openingbalance.dramount AS GROSS,openingbalance.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (openingbalance LEFT JOIN party ON party.pcode=openingbalance.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ") and Openingbalance.dramount>0 and openingbalance.duedate is not null "
        'qtype=1
        If qtype = 1 Then
            sqlstra = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ") AND SALE.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and sale.invoicetype<>1  "
            'qtype=2
        ElseIf qtype = 2 Then
            sqlstra = "SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and transferout.invoicetype<>1 "
            'qtype=3
        ElseIf qtype = 3 Then
            sqlstra = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ") AND SALE.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and sale.invoicetype<>1   "
            sqlstra = sqlstra & " UNION SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and transferout.invoicetype<>1 "
        End If
        ' UNION ALL keeps every added row. Sorting by PNAME keeps each party's rows together, and
        ' the party-break logic below depends on that.
        If sw_jrl = 1 Then
            sqlstra = sqlstra & " Union all " & strc & " Union all " & sql & " ORDER BY PNAME,invdate,invno"
        Else
            sqlstra = sqlstra & " Union all " & strc & " ORDER BY PNAME,invdate,invno"
        End If
        Err.Clear()
        rs.Open(sqlstra, mysqlconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' If the query fails, only the headers have been drawn; the message is shown and the
        ' connection is closed before leaving.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If mysqlconn.State = 1 Then mysqlconn.Close()
            Exit Sub
        End If
        Dim llcntr As Integer
        Dim llpname As String
        Dim ldintrate As Double
        Dim tpname As String
        Dim ldgotor As Double
        Dim ldinstduedays As Double
        Dim ldinstGross As Double
        Dim ldinstrate As Double
        Dim ldgtotrunit As Double
        Dim ldgtotdduedays As Double
        Dim ldgtotGRATE As Double
        Dim lcresult As String
        Dim ldAmount() As String
        Dim lcjtype As String
        Dim ldgtotGross As Double
        Dim ldgtotrunit1 As Double, ldgtotdduedays1 As Double, ldgtotGRATE1 As Double
        ' llcntr counts the current party's listed items and rl counts items across all parties.
        ' The ldgtot...1 variables and ldgtotGross are the grand totals and are never reset.
        llcntr = 0
        Do While Not rs.EOF
            llpname = rs.Fields("PNAME").Value
            ' A heading is written when the case-insensitive name differs from the last row's name
            ' and this row's rate is positive. The old party's subtotal appears only if it listed
            ' more than one item, followed by one blank row.
            If UCase(llpname) <> UCase(tpname) Then
                If Val(rs.Fields("intrate").Value & "") > 0 Then
                    If llcntr > 1 Then

                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.TextMatrix(j, 2) = "Party Totals:" & llcntr
                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.TextMatrix(j, 3) = Format(ldgotor, "#########0.00")
                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.TextMatrix(j, 4) = Format(ldgtotrunit, "#########0.00")
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.TextMatrix(j, 5) = Format(ldgtotdduedays, "#########0.00")
                        myform.MSHFlexGrid1.Col = 10
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.TextMatrix(j, 10) = Format(ldgtotGRATE, "#########0.00")
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                        j = j + 2
                    End If
                    ' The name, address and city take three rows. The party totals are then
                    ' cleared, so a one-item party's values do not flow into the next subtotal.
                    myform.MSHFlexGrid1.Row = j
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.TextMatrix(j, 2) = rs.Fields("pname").Value
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    j = j + 1
                    myform.MSHFlexGrid1.TextMatrix(j, 2) = rs.Fields("ADDRESS1").Value
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    j = j + 1
                    myform.MSHFlexGrid1.TextMatrix(j, 2) = rs.Fields("CITY").Value
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    j = j + 1
                    ldgotor = 0
                    ldgtotrunit = 0
                    ldgtotdduedays = 0
                    ldgtotGRATE = 0
                    llcntr = 0
                End If
            End If
            tpname = rs.Fields("pname").Value
            ldintrate = 0
            ' A null rate becomes 0, and rows with a zero rate are neither shown nor counted.
            ldintrate = IIf(IsDBNull(rs.Fields("intrate").Value) = False, rs.Fields("intrate").Value, 0)
            If ldintrate > 0 Then
                llcntr = llcntr + 1
                rl = rl + 1
                myform.MSHFlexGrid1.TextMatrix(j, 0) = rs.Fields("INVNO").Value
                myform.MSHFlexGrid1.TextMatrix(j, 1) = Format(CDate(rs.Fields("INVDATE").Value), "dd/MM/yy")
                If IsDBNull(rs.Fields("DUEDATE").Value) = False Then
                    myform.MSHFlexGrid1.TextMatrix(j, 2) = Format(CDate(rs.Fields("DUEDATE").Value), "dd/MM/yy")
                End If
                myform.MSHFlexGrid1.TextMatrix(j, 3) = Format(rs.Fields("GROSS").Value, "##########0.00")
                ' The balance column repeats the gross amount; no receipts are looked up or
                ' subtracted in this method.
                myform.MSHFlexGrid1.TextMatrix(j, 5) = Format(rs.Fields("GROSS").Value, "##########0.00")
                ' The 'JRL-' prefix is removed by keeping Len - 4 characters from the right, so
                ' "JRL-125" (length 7) becomes "125". That number goes with the invoice date and
                ' type 20; 'O-DIST-' and plain invoices pass the due date and type 15.
                If Left(rs.Fields("INVNO").Value, 4) = "JRL-" Then
                    lcjtype = ""
                    lcjtype = LTrim(RTrim(Right(rs.Fields("INVNO").Value, Len(rs.Fields("INVNO").Value) - 4)))
                    lcresult = RG_ShowPaymentinterest_Original(myform, lcjtype, cdt2, rs.Fields("INVDATE").Value, rs.Fields("GROSS").Value, ldintrate, INTEREST_TYPE, constring, 20)
                Else
                    If Left(rs.Fields("INVNO").Value, 7) = "O-DIST-" Then
                        lcjtype = ""
                        lcjtype = LTrim(RTrim(Right(rs.Fields("INVNO").Value, Len(rs.Fields("INVNO").Value) - 7)))
                        lcresult = RG_ShowPaymentinterest_Original(myform, lcjtype, cdt2, rs.Fields("DUEDATE").Value, rs.Fields("GROSS").Value, ldintrate, INTEREST_TYPE, constring, 15)
                    Else
                        lcresult = RG_ShowPaymentinterest_Original(myform, rs.Fields("INVNO").Value, cdt2, rs.Fields("DUEDATE").Value, rs.Fields("GROSS").Value, ldintrate, INTEREST_TYPE, constring, 15)
                    End If
                End If
                ' The three parts are converted with Val and summed twice: into the party totals,
                ' which are cleared at each heading, and into the grand totals. Party and grand
                ' amount totals use the full GROSS.
                ldAmount = Split(lcresult, "::")
                ldgotor = ldgotor + rs.Fields("GROSS").Value
                ldgtotGross = ldgtotGross + rs.Fields("GROSS").Value
                ldgtotrunit = ldgtotrunit + Val(ldAmount(0))
                ldgtotrunit1 = ldgtotrunit1 + Val(ldAmount(0))
                ldgtotdduedays = ldgtotdduedays + Val(ldAmount(1))
                ldgtotdduedays1 = ldgtotdduedays1 + Val(ldAmount(1))
                ldgtotGRATE = ldgtotGRATE + Val(ldAmount(2))
                ldgtotGRATE1 = ldgtotGRATE1 + Val(ldAmount(2))
                ' A new last row is appended and j moves onto it.
                k = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = k + 1
                j = k
            End If
            rs.MoveNext()
        Loop

        ' The final party's subtotal uses the same more-than-one-item rule. Here it advances two
        ' rows, leaving one blank row before the grand total.
        If llcntr > 1 Then
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(j, 2) = "Party Totals:" & llcntr
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(j, 3) = Format(ldgotor, "#########0.00")
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(j, 4) = Format(ldgtotrunit, "#########0.00")
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(j, 5) = Format(ldgtotdduedays, "#########0.00")
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(j, 10) = Format(ldgtotGRATE, "#########0.00")
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            j = j + 2
        End If
        ' The grand total is written on row j without adding a further row, so it is the last grid
        ' row.
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(j, 2) = "Grand Totals:" & rl
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(j, 3) = Format(ldgtotGross, "#########0.00")
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(j, 4) = Format(ldgtotrunit1, "#########0.00")
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(j, 5) = Format(ldgtotdduedays1, "#########0.00")
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(j, 10) = Format(ldgtotGRATE1, "#########0.00")
        ' The connection is closed on the normal path; the error path closes it before its own
        ' exit.
        If mysqlconn.State = 1 Then mysqlconn.Close()
    End Sub
End Class
