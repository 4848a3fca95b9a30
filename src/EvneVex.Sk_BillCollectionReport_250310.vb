' Builds a bill collection summary in the grid of the passed form from BillAdjustment rows dated
' inside a range, optionally narrowed by salesman names, headquarters district names and bill
' series. One of eight queries is chosen by which filter lists are non-blank. Rows are read in
' Sdate, Sno order, and each change of Sno starts a grid row that sums total, cash, cheque and
' discount and counts bills and distinct parties. A progress window opened on the first record can
' cancel the run. A normal finish adds a grand total row, writes a user log entry and closes the
' progress window.
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are spliced into Jet # # literals, so they must already be formatted as
    ''' dates. cdt1 and cdt2 are used only for the caption text. P_TSman, P_THQR and P_TBSr go
    ''' straight into IN (...) lists, so each must be a ready comma-joined list with its own
    ''' quoting, or blank to drop that filter.
    ''' </summary>
    Public Sub Sk_BillCollectionReport_250310(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TSman As Object, ByVal P_TSalesman As Object, ByVal P_THQR As Object, ByVal P_TBSr As Object, ByVal LoginOperator As String)
        ' From here on a failing statement is skipped and the next one runs. A grid cell or
        ' running total can therefore silently keep its old value.
        On Error Resume Next
        Dim tview As Object
        Dim ctr As Object
        Dim Picerrlog As clsPmsErrorLog = New clsPmsErrorLog
        Dim tconn As New ADODB.Connection
        tconn.Open(constring)
        Dim tSno As String, cr As Integer, vals As Integer, row As Integer, cnt As Integer, ccol As Integer
        Dim tPSno As String, tAddout As String, tMop As String, tCqcar As Double, tMop1 As String, chqamt As Double
        Dim tsr As Double, parties As Double, tphqr As Double, tpss As String
        Dim totparty As Integer
        Dim tpcode As String
        Dim p_List() As Object, pstr() As Object
        Dim totbills As Integer
        Dim totbill As Double, tdisc As Double, tGross As Double, tcheq As Double, tCash As Double, tAdjAmt As Double
        Dim Prog1 As Long, V1p2 As String, V2p2 As String, p_pgstatus As Integer
        Dim trs As New ADODB.Recordset
        ' tview is never assigned in this sub. The unset Object compares equal to 0, so the form
        ' is shown.
        If tview = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The font is rebuilt from the label's own name and size with only the style changed to
        ' bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Label3.Text = "Bill Collection Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Bill Collection Report (Special Report) ||"
        With myform
            .MSHFlexGrid1.Clear()
            ' Row 0 is the header. Rows 1 and 2 stay blank, because data rows are appended at the
            ' current row count, so the first data row is row 3.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.Cols = 10
            .MSHFlexGrid1.TextMatrix(0, 0) = "SNO"
            ' Alignment code 1 is left-centre, used for text columns. Code 7, used from column 3
            ' on, is right-centre for the amount and count columns.
            .MSHFlexGrid1.ColWidth(0) = 1000 : .MSHFlexGrid1.ColAlignment(0) = 1
            .MSHFlexGrid1.ColAlignmentFixed(0) = 1
            .MSHFlexGrid1.TextMatrix(0, 1) = "S DATE"
            .MSHFlexGrid1.ColWidth(1) = 1100 : .MSHFlexGrid1.ColAlignment(1) = 1
            .MSHFlexGrid1.ColAlignmentFixed(1) = 1
            .MSHFlexGrid1.TextMatrix(0, 2) = "SALESMAN NAME"
            .MSHFlexGrid1.ColWidth(2) = 2000 : .MSHFlexGrid1.ColAlignment(2) = 1
            .MSHFlexGrid1.ColAlignmentFixed(2) = 1
            .MSHFlexGrid1.TextMatrix(0, 3) = "TOTAL COLL" : .MSHFlexGrid1.ColWidth(3) = 1200
            .MSHFlexGrid1.ColAlignment(3) = 7 : .MSHFlexGrid1.ColAlignmentFixed(3) = 7
            .MSHFlexGrid1.TextMatrix(0, 4) = "CASH" : .MSHFlexGrid1.ColWidth(4) = 1200
            .MSHFlexGrid1.ColAlignment(4) = 7 : .MSHFlexGrid1.ColAlignmentFixed(4) = 7
            .MSHFlexGrid1.TextMatrix(0, 5) = "CHEQUE" : .MSHFlexGrid1.ColWidth(5) = 1200
            .MSHFlexGrid1.ColAlignment(5) = 7 : .MSHFlexGrid1.ColAlignmentFixed(5) = 7
            .MSHFlexGrid1.TextMatrix(0, 6) = "DISC" : .MSHFlexGrid1.ColWidth(6) = 1200
            .MSHFlexGrid1.ColAlignment(6) = 7 : .MSHFlexGrid1.ColAlignmentFixed(6) = 7
            .MSHFlexGrid1.TextMatrix(0, 7) = "NO OF PARTY" : .MSHFlexGrid1.ColWidth(7) = 1500
            .MSHFlexGrid1.ColAlignment(7) = 7 : .MSHFlexGrid1.ColAlignmentFixed(7) = 7
            .MSHFlexGrid1.TextMatrix(0, 8) = "NO OF BILLS" : .MSHFlexGrid1.ColWidth(8) = 1500
            .MSHFlexGrid1.ColAlignment(8) = 7 : .MSHFlexGrid1.ColAlignmentFixed(8) = 7
            .MSHFlexGrid1.TextMatrix(0, 9) = "COLLECTED BY" : .MSHFlexGrid1.ColWidth(9) = 1800
            .MSHFlexGrid1.ColAlignment(9) = 1 : .MSHFlexGrid1.ColAlignmentFixed(9) = 1
            ' Each of the three filters is tested separately, and every blank/non-blank
            ' combination has its own query. The select list, joins and ordering are identical in
            ' all eight; only the WHERE clause changes.
            If Trim(P_TSman) <> "" Then
                If LTrim(RTrim(P_THQR)) <> "" Then
                    If LTrim(RTrim(P_TBSr)) <> "" Then
                        ' Salesman is matched on party.pname through Salespersonno, and
                        ' headquarters on district.districtname. A second join on Party gives the
                        ' collector's name.
                        trs = Nothing : trs = New ADODB.Recordset : trs.Open("SELECT BillAdjustment.Sno As Sno, BillAdjustment.Sdate As Sdate, party.pname As Salesman, district.districtname As HQR, BillAdjustment.Billseries As BSeries, BillAdjustment.Total As Total, BillAdjustment.Discount As Discount, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM ((BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) LEFT JOIN district ON BillAdjustment.districtno = district.districtno) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where party.pname In (" & P_TSman & ") And district.districtname In (" & P_THQR & ") And BillAdjustment.Billseries In (" & P_TBSr & ") And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", tconn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                    Else
                        trs = Nothing : trs = New ADODB.Recordset : trs.Open("SELECT BillAdjustment.Sno As Sno, BillAdjustment.Sdate As Sdate, party.pname As Salesman, district.districtname As HQR, BillAdjustment.Billseries As BSeries, BillAdjustment.Total As Total, BillAdjustment.Discount As Discount, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM ((BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) LEFT JOIN district ON BillAdjustment.districtno = district.districtno) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where party.pname In (" & P_TSman & ") And district.districtname In (" & P_THQR & ")  And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", tconn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                    End If
                Else
                    If LTrim(RTrim(P_TBSr)) <> "" Then
                        trs = Nothing : trs = New ADODB.Recordset : trs.Open("SELECT BillAdjustment.Sno As Sno, BillAdjustment.Sdate As Sdate, party.pname As Salesman, district.districtname As HQR, BillAdjustment.Billseries As BSeries, BillAdjustment.Total As Total, BillAdjustment.Discount As Discount, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM ((BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) LEFT JOIN district ON BillAdjustment.districtno = district.districtno) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where party.pname In (" & P_TSman & ") And BillAdjustment.Billseries In (" & P_TBSr & ") And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", tconn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                    Else
                        trs = Nothing : trs = New ADODB.Recordset : trs.Open("SELECT BillAdjustment.Sno As Sno, BillAdjustment.Sdate As Sdate, party.pname As Salesman, district.districtname As HQR, BillAdjustment.Billseries As BSeries, BillAdjustment.Total As Total, BillAdjustment.Discount As Discount, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM ((BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) LEFT JOIN district ON BillAdjustment.districtno = district.districtno) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where party.pname In (" & P_TSman & ") And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", tconn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                    End If
                End If
            Else
                If LTrim(RTrim(P_THQR)) <> "" Then
                    If LTrim(RTrim(P_TBSr)) <> "" Then
                        trs = Nothing : trs = New ADODB.Recordset : trs.Open("SELECT BillAdjustment.Sno As Sno, BillAdjustment.Sdate As Sdate, party.pname As Salesman, district.districtname As HQR, BillAdjustment.Billseries As BSeries, BillAdjustment.Total As Total, BillAdjustment.Discount As Discount, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM ((BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) LEFT JOIN district ON BillAdjustment.districtno = district.districtno) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where district.districtname In (" & P_THQR & ") And BillAdjustment.Billseries In (" & P_TBSr & ") And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", tconn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                    Else
                        trs = Nothing : trs = New ADODB.Recordset : trs.Open("SELECT BillAdjustment.Sno As Sno, BillAdjustment.Sdate As Sdate, party.pname As Salesman, district.districtname As HQR, BillAdjustment.Billseries As BSeries, BillAdjustment.Total As Total, BillAdjustment.Discount As Discount, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM ((BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) LEFT JOIN district ON BillAdjustment.districtno = district.districtno) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where district.districtname In (" & P_THQR & ")  And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", tconn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                    End If
                Else
                    If LTrim(RTrim(P_TBSr)) <> "" Then
                        trs = Nothing : trs = New ADODB.Recordset : trs.Open("SELECT BillAdjustment.Sno As Sno, BillAdjustment.Sdate As Sdate, party.pname As Salesman, district.districtname As HQR, BillAdjustment.Billseries As BSeries, BillAdjustment.Total As Total, BillAdjustment.Discount As Discount, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM ((BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) LEFT JOIN district ON BillAdjustment.districtno = district.districtno) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where BillAdjustment.Billseries In (" & P_TBSr & ") And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#  Order By BillAdjustment.Sdate,BillAdjustment.Sno", tconn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                    Else
                        ' With all three filters blank, the recordset created at its declaration
                        ' is opened directly. Every other branch discards it and creates a new one
                        ' first.
                        trs.Open("SELECT BillAdjustment.Sno As Sno, BillAdjustment.Sdate As Sdate, party.pname As Salesman, district.districtname As HQR, BillAdjustment.Billseries As BSeries, BillAdjustment.Total As Total, BillAdjustment.Discount As Discount, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM ((BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) LEFT JOIN district ON BillAdjustment.districtno = district.districtno) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", tconn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                    End If
                End If
            End If

            ' The static cursor lets RecordCount report the real row count. If it is 0, no rows
            ' and no grand total are written.
            vals = 0 : vals = trs.RecordCount
            If vals > 0 Then
                Do While Not trs.EOF
                    ' AbsolutePosition is 1 on the first record, which opens the progress window
                    ' and keeps its handle in p_pgstatus. Every later record asks that window
                    ' whether to stop.
                    cr = CInt(trs.AbsolutePosition)
                    Prog1 = cr
                    V1p2 = "Bill Collection Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(Prog1) = 1 Then
                        p_pgstatus = pmsSetProcess("Please Wait !!! Preparing Report.....", V1p2)
                    Else
                        ' A True status means the run was cancelled. The sub returns at once,
                        ' leaving the rows written so far, with no grand total and no user log
                        ' entry.
                        If pmsProcessStatus(p_pgstatus, "") = True Then
                            trs.Close() : tconn.Close()
                            Return
                        End If
                    End If
                    V2p2 = "Gathering Information....."
                    tSno = trs.Fields("Sno").Value
                    ' A new grid row starts only when Sno differs from the previous record's Sno.
                    ' On the first record tPSno is still unset and compares as an empty string, so
                    ' a row is added. Later records with the same Sno are summed into that row.
                    If IsDBNull(tSno) = False And IsDBNull(tPSno) = False Then
                        If tSno <> tPSno Then
                            ' row keeps pointing at this grid row until the next Sno change. Every
                            ' accumulation below writes through it.
                            row = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = row + 1
                            .MSHFlexGrid1.TextMatrix(row, 0) = trs.Fields("Sno").Value.ToString
                            If IsDBNull(trs.Fields("Sdate").Value) = False And IsDate(trs.Fields("Sdate").Value) = True Then
                                .MSHFlexGrid1.TextMatrix(row, 1) = Format(CDate(trs.Fields("Sdate").Value), "dd/MM/yy")
                            End If
                            If IsDBNull(trs.Fields("Salesman").Value.ToString) = False Then
                                .MSHFlexGrid1.TextMatrix(row, 2) = trs.Fields("Salesman").Value.ToString
                            End If
                            ' Bill and party counters, and the list of parties already seen, are
                            ' reset for each new Sno.
                            totbills = 0
                            totparty = 0
                            tpss = ""
                        End If
                    End If
                    ':- Adjust Bill 
                    tPSno = trs.Fields("Sno").Value

                    If IsDBNull(trs.Fields("Total").Value) = False Then totbill = trs.Fields("Total").Value Else totbill = 0
                    If IsDBNull(trs.Fields("Discount").Value) = False Then tdisc = trs.Fields("Discount").Value Else tdisc = 0
                    If IsDBNull(trs.Fields("Gross").Value) = False Then tGross = trs.Fields("Gross").Value Else tGross = 0
                    If IsDBNull(trs.Fields("ChqAmt").Value) = False Then chqamt = trs.Fields("ChqAmt").Value Else chqamt = 0

                    If IsDBNull(trs.Fields("Mop").Value) = False Then tMop = trs.Fields("Mop").Value Else tMop = ""
                    If IsDBNull(trs.Fields("Adjdetail").Value) = False Then tAddout = trs.Fields("Adjdetail").Value Else tAddout = ""
                    If IsDBNull(trs.Fields("TMop").Value) = False Then tMop1 = trs.Fields("TMop").Value Else tMop1 = ""
                    ' Without TMOP text the record is split by its own fields. For example, Total
                    ' 1000, ChqAmt 400 and Discount 50 give cash 550 and cheque 400. With no
                    ' cheque amount, Mop "C" puts Total minus Discount into cash, and any other
                    ' Mop puts it into cheque.
                    If LTrim(RTrim(tMop1)) = "" Then
                        If Val(chqamt) > 0 Then
                            tCash = Val(totbill) - Val(chqamt) - Val(tdisc)
                            tcheq = Val(chqamt)
                        Else
                            If tMop = "C" Then
                                tCash = Val(totbill) - Val(tdisc)
                                tcheq = 0
                            Else
                                tCash = 0
                                tcheq = Val(totbill) - Val(tdisc)
                            End If
                        End If
                        ' Only records split this way count as bills. Records that carry TMOP text
                        ' are not counted.
                        totbills = totbills + 1
                    Else
                        ' When TMOP has text, the record adds nothing to cash or cheque. It still
                        ' adds its Total and Discount to their columns and counts its party.
                        tCash = 0
                        tcheq = 0
                        ' Adjdetail and TMOP are comma lists matched by position. Each Adjdetail
                        ' item is read up to its first "/".
                        p_List = Split(tAddout, ",") : pstr = Split(tMop1, ",")
                        Dim valAdj() As Object
                        ' The loop runs over the TMOP items, so Adjdetail needs at least as many
                        ' items. tAdjAmt keeps only the last item's value.
                        For ctr = LBound(pstr) To UBound(pstr)
                            valAdj = Split(p_List(ctr), "/")
                            tAdjAmt = valAdj(0)
                        Next
                    End If
                    ' Codes are wrapped in pipes so a lookup for P1 does not match P12. For
                    ' example, P1, P12, P1 build the list ",|P1|,|P12|,|P1|" and a party count of
                    ' 2.
                    If IsDBNull(trs.Fields("Pcode").Value) = False Then tpcode = "|" & trs.Fields("Pcode").Value & "|" Else tpcode = ""
                    If InStr(tpss, tpcode) = 0 Then
                        totparty = Val(totparty) + 1
                    End If
                    tpss = tpss & "," & tpcode

                    ' Each cell holds formatted text. Val reads it back, the record's amount is
                    ' added, and the result is reformatted with two decimals. The format has no
                    ' thousands separator, so Val can reread it.
                    .MSHFlexGrid1.TextMatrix(row, 3) = Val(.MSHFlexGrid1.TextMatrix(row, 3)) + Val(totbill)
                    .MSHFlexGrid1.TextMatrix(row, 3) = Format(Val(.MSHFlexGrid1.TextMatrix(row, 3)), "########0.00")
                    ' tsr collects the grand total of the Total column across all groups.
                    tsr = Val(tsr) + Val(totbill)

                    .MSHFlexGrid1.TextMatrix(row, 4) = Val(.MSHFlexGrid1.TextMatrix(row, 4)) + Val(tCash)
                    .MSHFlexGrid1.TextMatrix(row, 4) = Format(Val(.MSHFlexGrid1.TextMatrix(row, 4)), "########0.00")
                    ' tphqr holds the grand total of the cash column.
                    tphqr = Val(tphqr) + Val(tCash)

                    .MSHFlexGrid1.TextMatrix(row, 5) = Val(.MSHFlexGrid1.TextMatrix(row, 5)) + Val(tcheq)
                    .MSHFlexGrid1.TextMatrix(row, 5) = Format(Val(.MSHFlexGrid1.TextMatrix(row, 5)), "########0.00")
                    ' tCqcar holds the grand total of the cheque column.
                    tCqcar = Val(tCqcar) + Val(tcheq)

                    .MSHFlexGrid1.TextMatrix(row, 6) = Val(.MSHFlexGrid1.TextMatrix(row, 6)) + Val(tdisc)
                    .MSHFlexGrid1.TextMatrix(row, 6) = Format(Val(.MSHFlexGrid1.TextMatrix(row, 6)), "########0.00")
                    ' parties holds the grand total of the discount column, not a party count.
                    parties = Val(parties) + Val(tdisc)

                    ' The party and bill counts are overwritten on each record with the running
                    ' values for the current Sno, so the last record of the group leaves the final
                    ' counts.
                    .MSHFlexGrid1.TextMatrix(row, 7) = Val(totparty)
                    .MSHFlexGrid1.TextMatrix(row, 8) = Val(totbills)
                    If IsDBNull(trs.Fields("Collectedby").Value) = False Then
                        .MSHFlexGrid1.TextMatrix(row, 9) = trs.Fields("Collectedby").Value.ToString
                    End If
                    ' cnt counts records read, not grid rows. It decides whether a grand total row
                    ' is added.
                    cnt = cnt + 1
                    trs.MoveNext()
                Loop
                ' A grand total is added only when at least two records were read. A single record
                ' gets no total row.
                If cnt > 1 Then
                    ' One empty row is added first as a gap, and the total goes on the row after
                    ' it.
                    row = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = row + 1
                    row = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = row + 1
                    .MSHFlexGrid1.TextMatrix(row, 2) = "GRAND TOTAL : "
                    For ccol = 2 To 6
                        ' A cell's colour is set by first selecting it through Row and Col. This
                        ' paints columns 2 to 6 of the total row.
                        .MSHFlexGrid1.Row = row : .MSHFlexGrid1.Col = ccol
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    Next
                    ' Only the four amount columns are totalled. The party and bill count columns
                    ' are left blank on this row.
                    .MSHFlexGrid1.TextMatrix(row, 3) = Format(Val(tsr), "########0.00")
                    .MSHFlexGrid1.TextMatrix(row, 4) = Format(Val(tphqr), "########0.00")
                    .MSHFlexGrid1.TextMatrix(row, 5) = Format(Val(tCqcar), "########0.00")
                    .MSHFlexGrid1.TextMatrix(row, 6) = Format(Val(parties), "########0.00")
                End If
            End If
            ' The recordset is closed only if it is still open (state 1), and then released.
            If Not IsNothing(trs) Then
                If trs.State = 1 Then trs.Close()
                trs = Nothing
            End If
            ' One empty trailing row is added. FixedRows then keeps row 0 as the header, and the
            ' current cell is moved to the first row below it.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1 : .MSHFlexGrid1.Col = 0
            ' Inside the With block, .Text and .Label3 belong to the form. The log gets the
            ' caption and at most the first 200 characters of the heading.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' This closes the progress window whose handle was taken on the first record. It is
            ' skipped when the run was cancelled, because that path has already returned.
            Call pmsCloseProcess(p_pgstatus)
        End With
        tconn.Close()
        trs = Nothing
        ' A collection is forced after the connection and recordset are released, so their COM
        ' objects can be freed.
        GC.Collect()
    End Sub
End Class
