' Builds a salesman-wise outstanding-dues listing on the form's MSHFlexGrid1 and groups it by
' headquarters (HQR) within each salesman. It reads invoice-number prefixes from the Parameter
' table and builds three matching SELECTs, for opening balances, sales and transfers out. These
' are filtered by salesman names, optionally by HQR names, and by a due-date option, then joined
' with UNION according to P_RTYPE. One pass over the sorted recordset writes a yellow header row
' whenever the salesman or HQR changes and bold total rows at the group, salesman and grand
' levels. Those totals come from the formatted grid cells. A progress window opened on the first
' record can end the pass early. A normal run ends by writing the user log and closing the
' progress window.
Option Strict Off
Option Explicit On

Partial Public Class EvneVex
    ''' <summary>
    ''' P_TName and P_THQR are pasted straight inside SQL IN (...) lists, so each must already be a
    ''' quoted comma list such as 'A','B'. p_Dt1 and p_Dt2 go between # delimiters, while cdt1 and
    ''' cdt2 only feed the captions. vDueOpt picks the date filter: 3 gives a due-date range, 2
    ''' gives an age in days, and any other value gives no date filter. P_OBP above 0 gives the
    ''' party layout, P_HSB above 0 gives HQR group totals, and P_Ln = 1 double-spaces rows.
    ''' </summary>
    Public Sub SK_SalesmanOutstandingsAnalysis(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TName As Object, ByVal P_THQR As Object, ByVal P_Ndays As Object, ByVal P_HSB As Object, ByVal P_Ln As Object, ByVal P_OBP As Object, ByVal vDueOpt As Integer, ByVal LoginOperator As String)
        ' Every runtime error moves on to the next statement. If P_RTYPE is not 1, 2 or 3, for
        ' example, SqryStr stays empty and the open fails. Reading RecordCount then fails too,
        ' nofRec keeps 0, and only headers and totals logic run.
        On Error Resume Next
        Dim ErrObj As New clsPmsErrorLog
        Dim cncmain As New ADODB.Connection
        cncmain.Open(constring)
        Dim vShow As Object
        Dim tr1 As Integer, Xlp As String, Xlp1 As String
        Dim StrInvPft As String, StrOutPft As String
        Dim Sstr0 As String, Sstr0a As String, SqryStr As String, Sstr0b As String
        Dim iprint As Long, nofRec As Integer
        ' r4, r6 and r8 hold gross, paid and dues for the current HQR group. r9, r9b and r9S hold
        ' the same for the current salesman, and r4a, r6a and r8a hold them for the whole report.
        Dim r4 As Double, r6 As Double, r8 As Double, r5 As Double, r7 As Double, r8b As Double
        Dim r9 As Double, r9a As Double, r9b As Double, r9S As Double
        Dim r4a As Double, r6a As Double, r8a As Double
        ' SmCnt counts salesman groups seen so far, and RecCnt counts data rows in the current HQR
        ' group. r9a, declared above as a Double, counts HQR groups within the current salesman.
        Dim SmCnt As Integer, RecCnt As Integer, GrpCnt As Integer, vFlds As Integer
        ' Sstr9 and Sstr10 are the current and previous salesman, Sstr9a and Sstr9b the current
        ' and previous HQR, and Sstr11 and Sstr11a the current and previous party. Comparing each
        ' current value with its previous one is how group breaks are found.
        Dim Sstr9 As String, Sstr9a As String, Sstr9b As String, Sstr10 As String, Sstr11 As String, Sstr11a As String
        Dim Sstr7 As Object, xsic As Integer
        Dim rs1 As New ADODB.Recordset
        If vShow = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' These caption and window texts are what WriteUserlog records at the end, with the label
        ' cut to its first 200 characters.
        myform.Label3.Text = "SalesMan OutStanding Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| SalesMan OutStanding Analysis Special Report ||"
        With myform
            ' The grid is reset to a header row plus one blank row across 12 columns. The tr1
            ' taken just below is therefore 1, which the first salesman header relies on to leave
            ' row 1 blank.
            .MSHFlexGrid1.Rows = 2 : .MSHFlexGrid1.set_Cols(12) : .MSHFlexGrid1.fixedRows = 1
            If vFlds = 1 Then
                .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / HQtr / INV NO")
            Else
                .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / HQtr / INVNO")
            End If
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            ' In the MSHFlexGrid alignment settings, 1 is left-centre and 7 is right-centre, so
            ' text columns sit left and the day and amount columns sit right. Widths are in twips.
            .MSHFlexGrid1.set_ColAlignment(0, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColAlignment(1, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(2, 2500)
            .MSHFlexGrid1.set_ColAlignment(2, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "DUE DATE")
            .MSHFlexGrid1.set_ColWidth(3, 1100)
            .MSHFlexGrid1.set_ColAlignment(3, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "DAYS")
            .MSHFlexGrid1.set_ColWidth(4, 800)
            .MSHFlexGrid1.set_ColAlignment(4, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "GROSS")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 6, "PAID")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 7, "DUES AMT")
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColAlignment(7, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 8, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(8, 2500)
            .MSHFlexGrid1.set_ColAlignment(8, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 9, "CITY")
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColAlignment(9, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 10, "LR NO")
            .MSHFlexGrid1.set_ColWidth(10, 1000)
            .MSHFlexGrid1.set_ColAlignment(10, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 11, "LR DATE")
            .MSHFlexGrid1.set_ColWidth(11, 1100)
            .MSHFlexGrid1.set_ColAlignment(11, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(11, 1)
            tr1 = .mshflexgrid1.rows - 1
            rs1 = Nothing
            rs1 = New ADODB.Recordset
            ' SaleReportWord and ToutReportWord become SQL string literals with a trailing hyphen
            ' that is prefixed to sale and transfer numbers. A word INV with number 12 shows
            ' INV-12. A null word gives '' and the bare number.
            rs1.Open("Select * From Parameter", cncmain, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rs1.Fields("SaleReportWord").Value) = False Then
                StrInvPft = "'" & rs1.Fields("SaleReportWord").Value & "-'"
            Else
                StrInvPft = "''"
            End If
            If IsDBNull(rs1.Fields("ToutReportWord").Value) = False Then
                StrOutPft = "'" & rs1.Fields("ToutReportWord").Value & "-'"
            Else
                StrOutPft = "''"
            End If
            If IsNothing(rs1) = False Then
                ' State 1 is adStateOpen. The Parameter recordset is closed and released before
                ' rs1 is reused for the report query.
                If rs1.State = 1 Then rs1.Close()
                rs1 = Nothing
            End If
            Sstr0 = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrInvPft & " + Sale.Invno As Invno, Sale.Invdate As Invdate,Sale.duedate As duedate,Sale.gross As gross,Sale.Paid As Paid,party_1.Pname As SalesMan,Sale.remarks As Remarks,sale.lrno as lrno,sale.lrdate as lrdate FROM ((sale INNER JOIN party On Sale.pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.Salespersonno = party_1.pcode Where val(district.districtno) = '0' And Val(Sale.Pcode) = '0' And Sale.Gross > Sale.Paid "
            ' A non-blank P_THQR adds the district-name IN filter, and the sale and transfer
            ' queries then use INNER JOINs. With a blank P_THQR only salesman names filter, and
            ' the sale and transfer queries use LEFT JOINs.
            If LTrim(RTrim(P_THQR)) <> "" Then
                If vDueOpt = 3 Then
                    ' Each SELECT yields the same 13 columns in the same order so the UNION lines
                    ' up. In the opening-balance query party_1 is the customer and party is the
                    ' salesman, the reverse of the sale and transfer queries, yet the IN filter
                    ' still tests the salesman in both. Linv, the length of the raw number, lets
                    ' ORDER BY Linv, Invno put 9 before 10 even when numbers are text.
                    Sstr0 = "SELECT district.districtname As [HQR], party_1.pname As Party,party_1.City As City,'O-DIST-' + Openingbalance.no1 As Invno,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate,Openingbalance.duedate As duedate, Openingbalance.dramount As Gross, Openingbalance.paid As Paid,party.pname As Salesman, Openingbalance.narration As Remarks,'' as lrno,'' as lrdate FROM ((Openingbalance LEFT JOIN party AS party_1 ON Openingbalance.pcode = party_1.pcode) LEFT JOIN party ON Openingbalance.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0)) And Ltrim(rtrim(Party.Pname)) In (" & P_TName & ") And Ltrim(Rtrim(district.districtname)) In (" & P_THQR & ") And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' And Openingbalance.duedate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    Sstr0a = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrInvPft & " + Sale.Invno As Invno,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.duedate As duedate,Sale.gross As gross,Sale.Paid As Paid,party_1.Pname As SalesMan,Sale.remarks As Remarks,sale.lrno as lrno,sale.lrdate as lrdate FROM ((sale INNER JOIN party On Sale.pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Ltrim(Rtrim(district.districtname)) In (" & P_THQR & ") And Sale.Gross > Sale.Paid And Sale.duedate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    Sstr0b = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrOutPft & " + Transferout.Invno As Invno,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.duedate As duedate,Transferout.gross As gross,Transferout.Paid As Paid,party_1.Pname As SalesMan,Transferout.remarks As Remarks,Transferout.lrno as lrno,Transferout.lrdate as lrdate FROM ((Transferout INNER JOIN party ON Transferout.Pcode = party.pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Ltrim(Rtrim(district.districtname)) In (" & P_THQR & ") And Transferout.Gross > Transferout.Paid And Transferout.duedate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                Else
                    ' The age test counts days from the due date to today, falling back to the
                    ' invoice or opening date when the due date is null, and keeps rows at or over
                    ' Val(P_Ndays). Due 10 days ago with P_Ndays 7 gives 10 >= 7, so the row is
                    ' kept. A blank P_Ndays gives 0, which keeps anything due today or earlier.
                    If vDueOpt = 2 Then
                        Sstr0 = "SELECT district.districtname As [HQR], party_1.pname As Party,party_1.City As City,'O-DIST-' + Openingbalance.no1 As Invno,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate,Openingbalance.duedate As duedate, Openingbalance.dramount As Gross, Openingbalance.paid As Paid,party.pname As Salesman, Openingbalance.narration As Remarks,'' as lrno,'' as lrdate FROM ((Openingbalance LEFT JOIN party AS party_1 ON Openingbalance.pcode = party_1.pcode) LEFT JOIN party ON Openingbalance.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0)) And Ltrim(rtrim(Party.Pname)) In (" & P_TName & ") And Ltrim(Rtrim(district.districtname)) In (" & P_THQR & ") And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' And Datediff('d',(IIf(Openingbalance.duedate Is Not Null, CDate(Openingbalance.duedate), CDate(Openingbalance.Date))),#" & Format(Now, "MM/dd/yyyy") & "#) >= " & Val(P_Ndays)
                        Sstr0a = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrInvPft & " + Sale.Invno As Invno,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.duedate As duedate,Sale.gross As gross,Sale.Paid As Paid,party_1.Pname As SalesMan,Sale.remarks As Remarks,sale.lrno as lrno,sale.lrdate as lrdate FROM ((sale INNER JOIN party On Sale.pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Ltrim(Rtrim(district.districtname)) In (" & P_THQR & ") And Sale.Gross > Sale.Paid And Val(Datediff('d',(IIf(Sale.duedate Is Not Null, CDate(Sale.duedate), CDate(Sale.InvDate))),#" & Format(Now, "MM/dd/yyyy") & "#)) >= " & Val(P_Ndays)
                        Sstr0b = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrOutPft & " + Transferout.Invno As Invno,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.duedate As duedate,Transferout.gross As gross,Transferout.Paid As Paid,party_1.Pname As SalesMan,Transferout.remarks As Remarks,Transferout.lrno as lrno,Transferout.lrdate as lrdate FROM ((Transferout INNER JOIN party ON Transferout.Pcode = party.pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Ltrim(Rtrim(district.districtname)) In (" & P_THQR & ") And Transferout.Gross > Transferout.Paid And Datediff('d',(IIf(Transferout.duedate Is Not Null, CDate(Transferout.duedate), CDate(Transferout.InvDate))),#" & Format(Now, "MM/dd/yyyy") & "#) >= " & Val(P_Ndays)
                    Else
                        ' With any other vDueOpt, every row still owing (gross or dramount above
                        ' paid) is listed whatever its dates.
                        Sstr0 = "SELECT district.districtname As [HQR], party_1.pname As Party,party_1.City As City,'O-DIST-' + Openingbalance.no1 As Invno,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate,Openingbalance.duedate As duedate, Openingbalance.dramount As Gross, Openingbalance.paid As Paid,party.pname As Salesman, Openingbalance.narration As Remarks,'' as lrno,'' as lrdate FROM ((Openingbalance LEFT JOIN party AS party_1 ON Openingbalance.pcode = party_1.pcode) LEFT JOIN party ON Openingbalance.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0)) And Ltrim(rtrim(Party.Pname)) In (" & P_TName & ") And Ltrim(Rtrim(district.districtname)) In (" & P_THQR & ") And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution'"
                        Sstr0a = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrInvPft & " + Sale.Invno As Invno,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.duedate As duedate,Sale.gross As gross,Sale.Paid As Paid,party_1.Pname As SalesMan,Sale.remarks As Remarks,sale.lrno as lrno,sale.lrdate as lrdate FROM ((sale INNER JOIN party On Sale.pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Ltrim(Rtrim(district.districtname)) In (" & P_THQR & ") And Sale.Gross > Sale.Paid"
                        Sstr0b = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrOutPft & " + Transferout.Invno As Invno,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.duedate As duedate,Transferout.gross As gross,Transferout.Paid As Paid,party_1.Pname As SalesMan,Transferout.remarks As Remarks,Transferout.lrno as lrno,Transferout.lrdate as lrdate FROM ((Transferout INNER JOIN party ON Transferout.Pcode = party.pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Ltrim(Rtrim(district.districtname)) In (" & P_THQR & ") And Transferout.Gross > Transferout.Paid"
                    End If
                End If
            Else
                If vDueOpt = 3 Then
                    Sstr0 = "SELECT district.districtname As [HQR], party_1.pname As Party,party_1.City As City,'O-DIST-' + Openingbalance.no1 As Invno,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate,Openingbalance.duedate As duedate, Openingbalance.dramount As Gross, Openingbalance.paid As Paid,party.pname As Salesman, Openingbalance.narration As Remarks,'' as lrno,'' as lrdate FROM ((Openingbalance LEFT JOIN party AS party_1 ON Openingbalance.pcode = party_1.pcode) LEFT JOIN party ON Openingbalance.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0)) And Ltrim(rtrim(Party.Pname)) In (" & P_TName & ") And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' And Openingbalance.duedate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    Sstr0a = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrInvPft & " + Sale.Invno As Invno,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.duedate As duedate,Sale.gross As gross,Sale.Paid As Paid,party_1.Pname As SalesMan,Sale.remarks As Remarks,sale.lrno as lrno,sale.lrdate as lrdate FROM ((sale LEFT JOIN party On Sale.pcode = Party.Pcode) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN party AS party_1 ON sale.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Sale.Gross > Sale.Paid And Sale.duedate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    Sstr0b = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrOutPft & " + Transferout.Invno As Invno,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.duedate As duedate,Transferout.gross As gross,Transferout.Paid As Paid,party_1.Pname As SalesMan,Transferout.remarks As Remarks,Transferout.lrno as lrno,Transferout.lrdate as lrdate FROM ((Transferout LEFT JOIN party ON Transferout.Pcode = party.pcode) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN party AS party_1 ON Transferout.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Transferout.Gross > Transferout.Paid And Transferout.duedate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                Else
                    If vDueOpt = 2 Then
                        Sstr0 = "SELECT district.districtname As [HQR], party_1.pname As Party,party_1.City As City,'O-DIST-' + Openingbalance.no1 As Invno,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate,Openingbalance.duedate As duedate, Openingbalance.dramount As Gross, Openingbalance.paid As Paid,party.pname As Salesman, Openingbalance.narration As Remarks,'' as lrno,'' as lrdate FROM ((Openingbalance LEFT JOIN party AS party_1 ON Openingbalance.pcode = party_1.pcode) LEFT JOIN party ON Openingbalance.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0)) And Ltrim(rtrim(Party.Pname)) In (" & P_TName & ") And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' And Datediff('d',(IIf(Openingbalance.duedate Is Not Null, CDate(Openingbalance.duedate), CDate(Openingbalance.Date))),#" & Format(Now, "MM/dd/yyyy") & "#) >= " & Val(P_Ndays)
                        Sstr0a = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrInvPft & " + Sale.Invno As Invno,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.duedate As duedate,Sale.gross As gross,Sale.Paid As Paid,party_1.Pname As SalesMan,Sale.remarks As Remarks,sale.lrno as lrno,sale.lrdate as lrdate FROM ((sale LEFT JOIN party On Sale.pcode = Party.Pcode) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN party AS party_1 ON sale.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Sale.Gross > Sale.Paid And Val(Datediff('d',(IIf(Sale.duedate Is Not Null, CDate(Sale.duedate), CDate(Sale.InvDate))),#" & Format(Now, "MM/dd/yyyy") & "#)) >= " & Val(P_Ndays)
                        Sstr0b = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrOutPft & " + Transferout.Invno As Invno,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.duedate As duedate,Transferout.gross As gross,Transferout.Paid As Paid,party_1.Pname As SalesMan,Transferout.remarks As Remarks,Transferout.lrno as lrno,Transferout.lrdate as lrdate FROM ((Transferout LEFT JOIN party ON Transferout.Pcode = party.pcode) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN party AS party_1 ON Transferout.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Transferout.Gross > Transferout.Paid And Datediff('d',(IIf(Transferout.duedate Is Not Null, CDate(Transferout.duedate), CDate(Transferout.InvDate))),#" & Format(Now, "MM/dd/yyyy") & "#) >= " & Val(P_Ndays)
                    Else
                        Sstr0 = "SELECT district.districtname As [HQR], party_1.pname As Party,party_1.City As City,'O-DIST-' + Openingbalance.no1 As Invno,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate,Openingbalance.duedate As duedate, Openingbalance.dramount As Gross, Openingbalance.paid As Paid,party.pname As Salesman, Openingbalance.narration As Remarks,'' as lrno,'' as lrdate FROM ((Openingbalance LEFT JOIN party AS party_1 ON Openingbalance.pcode = party_1.pcode) LEFT JOIN party ON Openingbalance.Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0)) And Ltrim(rtrim(Party.Pname)) In (" & P_TName & ") And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution'"
                        Sstr0a = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrInvPft & " + Sale.Invno As Invno,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.duedate As duedate,Sale.gross As gross,Sale.Paid As Paid,party_1.Pname As SalesMan,Sale.remarks As Remarks,sale.lrno as lrno,sale.lrdate as lrdate FROM ((sale LEFT JOIN party On Sale.pcode = Party.Pcode) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN party AS party_1 ON sale.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Sale.Gross > Sale.Paid"
                        Sstr0b = "SELECT district.districtname As [HQR],party.pname As Party,party.City As City," & StrOutPft & " + Transferout.Invno As Invno,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.duedate As duedate,Transferout.gross As gross,Transferout.Paid As Paid,party_1.Pname As SalesMan,Transferout.remarks As Remarks,Transferout.lrno as lrno,Transferout.lrdate as lrdate FROM ((Transferout LEFT JOIN party ON Transferout.Pcode = party.pcode) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN party AS party_1 ON Transferout.Salespersonno = party_1.pcode Where Ltrim(Rtrim(Party_1.Pname)) In (" & P_TName & ") And Transferout.Gross > Transferout.Paid"
                    End If
                End If
            End If

            ' P_OBP above 0 adds Party to the sort so one party's rows sit together, which the
            ' party layout needs because it prints a party name only when the name differs from
            ' the previous row's. In both cases the sort starts with Salesman then HQR, which the
            ' single pass below needs so each group's rows arrive together. UNION also drops rows
            ' that are exact duplicates across the sources.
            If Val(P_OBP) > 0 Then
                If P_RTYPE = 1 Then
                    SqryStr = Sstr0 & " UNION " & Sstr0a & " Order By Salesman,HQR,Party,Invdate,Linv,Invno"
                Else
                    If P_RTYPE = 2 Then
                        SqryStr = Sstr0 & " UNION " & Sstr0b & " Order By Salesman,HQR,Party,Invdate,Linv,Invno"
                    Else
                        If P_RTYPE = 3 Then
                            SqryStr = Sstr0 & " UNION " & Sstr0a & " UNION " & Sstr0b & " Order By Salesman,HQR,Party,Invdate,Linv,Invno"
                        End If
                    End If
                End If
            Else
                ' P_RTYPE 1 adds sales to opening balances, 2 adds transfers out, and 3 adds both.
                If P_RTYPE = 1 Then
                    SqryStr = Sstr0 & " UNION " & Sstr0a & " Order By Salesman,HQR,Invdate,Linv,Invno"
                Else
                    If P_RTYPE = 2 Then
                        SqryStr = Sstr0 & " UNION " & Sstr0b & " Order By Salesman,HQR,Invdate,Linv,Invno"
                    Else
                        If P_RTYPE = 3 Then
                            SqryStr = Sstr0 & " UNION " & Sstr0a & " UNION " & Sstr0b & " Order By Salesman,HQR,Invdate,Linv,Invno"
                        End If
                    End If
                End If
            End If
            rs1 = Nothing
            rs1 = New ADODB.Recordset
            rs1.Open(SqryStr, cncmain, ADODB.CursorTypeEnum.adOpenStatic)

            ' A static cursor reports the real row count, so nofRec is 0 only for an empty result,
            ' and in that case the loop and its progress window are skipped.
            nofRec = rs1.RecordCount
            iprint = nofRec + 3
            Dim iprog As Long = 1, iz1 As Integer
            If nofRec > 0 Then
                Do While rs1.EOF = False
                    ' AbsolutePosition is 1 on the first record, so the progress window is created
                    ' there and its handle kept in xsic. Each later record polls it, and a True
                    ' result returns at once, leaving the grid as far as it was built.
                    iz1 = rs1.AbsolutePosition
                    iprog = iz1
                    Xlp = "SalesMan Wise / Route Wise OutStanding Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(iprog) = 1 Then
                        xsic = pmsSetProcess("Please Wait !!! Preparing Report.....", Xlp)
                    Else
                        If pmsProcessStatus(xsic, "") = True Then
                            Exit Sub
                        End If
                    End If

                    Xlp1 = "Gathering Information....."
                    ' A null Salesman keeps the previous row's value in Sstr9, so such a row stays
                    ' in the previous salesman's group.
                    If IsDBNull(rs1.Fields("Salesman").Value) = False Then
                        Sstr9 = rs1.Fields("Salesman").Value
                    End If
                    ' The salesman change test ignores case. It first closes the previous
                    ' salesman's last HQR group and the salesman itself, then opens the new
                    ' salesman with a blank line and a yellow header.
                    If UCase(Sstr9) <> UCase(Sstr10) Then
                        ' The group TOTAL is written only if the group had at least two rows and
                        ' P_HSB is above 0. A one-row group's total would just repeat that row.
                        If RecCnt > 1 And Val(P_HSB) > 0 Then
                            tr1 = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = tr1 + 1
                            .MSHFlexGrid1.set_TextMatrix(tr1, 0, "TOTAL : ")
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(tr1, 5, Format(Val(r4), "########0.00"))
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 5 : .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(tr1, 6, Format(Val(r6), "########0.00"))
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 6 : .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(tr1, 7, Format(Val(r8), "########0.00"))
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 7 : .MSHFlexGrid1.CellFontBold = True
                        End If
                        ' The salesman total appears here only when the salesman spanned more than
                        ' one HQR group. With a single group, r9, r9b and r9S equal the group's
                        ' r4, r6 and r8.
                        If r9a > 1 Then 'Salesman Total
                            tr1 = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = tr1 + 1
                            .MSHFlexGrid1.set_TextMatrix(tr1, 0, "SALESMAN TOTAL : ")
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(tr1, 5, Format(Val(r9), "########0.00"))
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 5 : .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(tr1, 6, Format(Val(r9b), "########0.00"))
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 6 : .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(tr1, 7, Format(Val(r9S), "########0.00"))
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 7 : .MSHFlexGrid1.CellFontBold = True
                        End If
                        ' When a previous salesman exists, tr1 moves to the end so the next line
                        ' adds a blank separator row. On the first record tr1 is still 1 from
                        ' setup, so no row is added and row 1 stays as the blank line.
                        If r9a > 0 Then
                            tr1 = .MSHFlexGrid1.Rows
                        End If
                        .MSHFlexGrid1.Rows = tr1 + 1
                        tr1 = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = tr1 + 1
                        .MSHFlexGrid1.set_TextMatrix(tr1, 0, rs1.Fields("Salesman").Value)
                        .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' Salesman and group totals and counters restart. Clearing Sstr9a and
                        ' Sstr9b forces the HQR check below to open a new group, even when the new
                        ' salesman's first HQR matches the last one.
                        r9 = 0 : r9b = 0 : r9S = 0 : r5 = 0 : r7 = 0 : r8b = 0 : r4 = 0 : r6 = 0 : r8 = 0
                        SmCnt = SmCnt + 1
                        GrpCnt = 0 : RecCnt = 0 : r9a = 0
                        Sstr9a = "" : Sstr9b = ""
                    End If
                    If IsDBNull(rs1.Fields("Salesman").Value) = False Then
                        Sstr10 = rs1.Fields("Salesman").Value
                    End If
                    If IsDBNull(rs1.Fields("HQR").Value) = False Then
                        Sstr9a = rs1.Fields("HQR").Value
                    Else
                        Sstr9a = "BLANK HQR"
                    End If
                    ' A null HQR is shown and compared as BLANK HQR, and the comparison ignores
                    ' case. A group TOTAL is written here only on an HQR change within one
                    ' salesman, because a salesman change has already reset RecCnt to 0.
                    If UCase(Sstr9a) <> UCase(Sstr9b) Then
                        If RecCnt > 1 And Val(P_HSB) > 0 Then
                            tr1 = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = tr1 + 1
                            .MSHFlexGrid1.set_TextMatrix(tr1, 0, "TOTAL : ")
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(tr1, 5, Format(Val(r4), "########0.00"))
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 5 : .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(tr1, 6, Format(Val(r6), "########0.00"))
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 6 : .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(tr1, 7, Format(Val(r8), "########0.00"))
                            .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 7 : .MSHFlexGrid1.CellFontBold = True
                        End If
                        ' Before this point tr1 is always the last row index, so Rows = tr1 + 1
                        ' changes nothing unless P_Ln = 1 and a previous group exists. In that
                        ' case a blank row goes before the HQR header.
                        If RecCnt > 0 And P_Ln = 1 Then
                            tr1 = .MSHFlexGrid1.Rows
                        End If
                        .MSHFlexGrid1.Rows = tr1 + 1
                        tr1 = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = tr1 + 1
                        .MSHFlexGrid1.set_TextMatrix(tr1, 0, "HQtr : " & Sstr9a)
                        .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        r5 = 0 : r7 = 0 : r8b = 0
                        r4 = 0 : r6 = 0 : r8 = 0
                        ' This count of HQR groups decides whether a salesman total is worth
                        ' printing.
                        r9a = r9a + 1 'HQtr
                        GrpCnt = 0 : RecCnt = 0
                    End If
                    If IsDBNull(rs1.Fields("HQR").Value) = False Then
                        Sstr9b = rs1.Fields("HQR").Value
                    Else
                        Sstr9b = "BLANK HQR"
                    End If
                    ' With P_Ln = 1 every data row after a group's first is preceded by a blank
                    ' row, which double-spaces the listing.
                    If P_Ln = 1 Then
                        If RecCnt > 0 Then
                            tr1 = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = tr1 + 1
                        End If
                    End If
                    tr1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = tr1 + 1
                    ' In the party layout the party name goes in column 0 and the city in column
                    ' 1, only on a party's first row. That comparison is exact and case-sensitive,
                    ' unlike the salesman and HQR checks. The invoice number and date move to
                    ' columns 8 and 9, and those header captions are rewritten to match on every
                    ' row.
                    If Val(P_OBP) > 0 Then
                        Sstr11 = rs1.Fields("Party").Value
                        If Sstr11 <> Sstr11a Then
                            .MSHFlexGrid1.set_TextMatrix(tr1, 0, rs1.Fields("Party").Value)
                            If vFlds = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / HQtr / PARTY")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / HQtr / PARTY")
                            End If
                            If IsDBNull(rs1.Fields("City").Value) = False Then
                                .MSHFlexGrid1.set_TextMatrix(tr1, 1, rs1.Fields("City").Value)
                            End If
                            .MSHFlexGrid1.set_TextMatrix(0, 1, "CITY")
                            .MSHFlexGrid1.set_ColWidth(1, 1500)
                        End If
                        Sstr11a = rs1.Fields("Party").Value
                        .MSHFlexGrid1.set_TextMatrix(tr1, 8, rs1.Fields("Invno").Value)
                        .MSHFlexGrid1.set_TextMatrix(0, 8, "INV NO")
                        .MSHFlexGrid1.set_ColWidth(8, 1300)
                        .MSHFlexGrid1.set_TextMatrix(tr1, 9, Format(rs1.Fields("Invdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(0, 9, "INV DATE")
                        .MSHFlexGrid1.set_ColWidth(9, 1100)
                    Else
                        ' In the default layout the invoice number leads in column 0 with its date
                        ' in column 1, the party goes in column 2, and the city goes in column 9
                        ' under the CITY header.
                        If IsDBNull(rs1.Fields("Party").Value) = False Then
                            .MSHFlexGrid1.set_TextMatrix(tr1, 2, rs1.Fields("Party").Value)
                        End If
                        If IsDBNull(rs1.Fields("City").Value) = False Then
                            .MSHFlexGrid1.set_TextMatrix(tr1, 9, rs1.Fields("City").Value)
                        End If
                        .MSHFlexGrid1.set_TextMatrix(tr1, 0, rs1.Fields("Invno").Value)
                        If IsDBNull(rs1.Fields("Invdate").Value) = False Then
                            .MSHFlexGrid1.set_TextMatrix(tr1, 1, Format(rs1.Fields("Invdate").Value, "dd/MM/yy"))
                        End If
                    End If
                    If IsDBNull(rs1.Fields("Duedate").Value) = False Then
                        .MSHFlexGrid1.set_TextMatrix(tr1, 3, Format(rs1.Fields("Duedate").Value, "dd/MM/yy"))
                    End If
                    ' Days overdue run from the due date, or the invoice date when that is null,
                    ' up to today. Negative values become 0, so a row due in 5 days shows 0 and
                    ' one due 12 days ago shows 12. If both dates are null, Sstr7 keeps the
                    ' previous row's value.
                    If IsDBNull(rs1.Fields("Duedate").Value) = False Then
                        Sstr7 = DateDiff("d", CDate(rs1.Fields("Duedate").Value), CDate(Format(Now, "dd/MM/yy")))
                    Else
                        If IsDBNull(rs1.Fields("Invdate").Value) = False Then
                            Sstr7 = DateDiff("d", CDate(rs1.Fields("Invdate").Value), CDate(Format(Now, "dd/MM/yy")))
                        End If
                    End If
                    If Sstr7 < 0 Then
                        Sstr7 = 0
                    End If
                    .MSHFlexGrid1.set_TextMatrix(tr1, 4, Val(Sstr7))
                    ' Amounts are written with a format that has no thousands separator and are
                    ' then read back with Val, which stops at the first comma. Every total
                    ' therefore adds the rounded figure shown: a gross of 100.456 shows and adds
                    ' 100.46.
                    .MSHFlexGrid1.set_TextMatrix(tr1, 5, Format(rs1.Fields("Gross").Value, "########0.00"))
                    r4 = Val(r4) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 5))
                    r9 = Val(r9) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 5)) 'Salesman
                    r5 = Val(r5) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 5))
                    r4a = Val(r4a) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 5)) 'Grand
                    .MSHFlexGrid1.set_TextMatrix(tr1, 6, Format(rs1.Fields("Paid").Value, "########0.00"))
                    r6 = Val(r6) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 6))
                    r9b = Val(r9b) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 6)) 'Salesman
                    r7 = Val(r7) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 6))
                    r6a = Val(r6a) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 6)) 'Grand
                    ' Dues are the two displayed cells subtracted and then reformatted, so gross
                    ' 1500.00 and paid 600.00 give 900.00. That figure is added to the group,
                    ' salesman and grand dues.
                    .MSHFlexGrid1.set_TextMatrix(tr1, 7, Val(.MSHFlexGrid1.get_TextMatrix(tr1, 5)) - Val(.MSHFlexGrid1.get_TextMatrix(tr1, 6)))
                    .MSHFlexGrid1.set_TextMatrix(tr1, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(tr1, 7)), "########0.00"))

                    r8 = Val(r8) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 7))
                    r9S = Val(r9S) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 7)) 'Salesman
                    r8b = Val(r8b) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 7))
                    r8a = Val(r8a) + Val(.MSHFlexGrid1.get_TextMatrix(tr1, 7)) 'Grand
                    If IsDBNull(rs1.Fields("Remarks").Value) = False Then
                        .MSHFlexGrid1.set_TextMatrix(tr1, 8, rs1.Fields("Remarks").Value)
                    End If
                    ' The LR number and date go to columns 10 and 11. The opening-balance query
                    ' supplies '' for both, so those rows show empty LR cells.
                    If IsDBNull(rs1.Fields("lrno").Value) = False Then
                        .MSHFlexGrid1.set_TextMatrix(tr1, 10, rs1.Fields("lrno").Value)
                    End If
                    If IsDBNull(rs1.Fields("lrdate").Value) = False Then
                        .MSHFlexGrid1.set_TextMatrix(tr1, 11, rs1.Fields("lrdate").Value)
                    End If
                    ' RecCnt drives both the two-row minimum for group totals and the P_Ln
                    ' spacing.
                    RecCnt = RecCnt + 1
                    rs1.MoveNext()
                Loop
            End If
            If IsNothing(rs1) = False Then
                If rs1.State = 1 Then rs1.Close()
                rs1 = Nothing
            End If
            ' This writes the TOTAL for the final HQR group. The condition reads as (SmCnt > 1) =
            ' False, so only with at most one salesman does tr1 move to the end first and add a
            ' blank line before the total.
            If RecCnt > 1 And Val(P_HSB) > 0 Then
                If SmCnt > 1 = False Then tr1 = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = tr1 + 1
                tr1 = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = tr1 + 1
                .MSHFlexGrid1.set_TextMatrix(tr1, 0, "TOTAL : ")
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(tr1, 5, Format(Val(r4), "########0.00"))
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 5 : .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(tr1, 6, Format(Val(r6), "########0.00"))
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 6 : .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(tr1, 7, Format(Val(r8), "########0.00"))
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 7 : .MSHFlexGrid1.CellFontBold = True
            End If
            ' The final salesman total prints when the last salesman spanned more than one HQR
            ' group, or whenever P_HSB is 0, since group totals are then off. With one salesman,
            ' one group and P_HSB 0, a blank line is added before it.
            If r9a > 1 Or Val(P_HSB) = 0 Then 'Salesman
                If Val(r9a) = 1 And Val(P_HSB) = 0 And Val(SmCnt) <= 1 Then
                    tr1 = .MSHFlexGrid1.Rows
                End If
                .MSHFlexGrid1.Rows = tr1 + 1
                tr1 = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = tr1 + 1
                .MSHFlexGrid1.set_TextMatrix(tr1, 0, "SALES MAN TOTAL : ")
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(tr1, 5, Format(Val(r9), "########0.00"))
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 5 : .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(tr1, 6, Format(Val(r9b), "########0.00"))
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 6 : .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(tr1, 7, Format(Val(r9S), "########0.00"))
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 7 : .MSHFlexGrid1.CellFontBold = True
            End If
            ' The grand total appears only when more than one salesman was listed, after a blank
            ' row. Its label and three amount cells are yellow, and only the label is bold.
            If SmCnt > 1 Then 'Grand
                tr1 = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = tr1 + 1
                tr1 = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = tr1 + 1
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(tr1, 0, "GRAND TOTAL : ")
                .MSHFlexGrid1.Row = tr1 : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(tr1, 5, Format(Val(r4a), "########0.00"))
                .MSHFlexGrid1.Col = 5 : .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(tr1, 6, Format(Val(r6a), "########0.00"))
                .MSHFlexGrid1.Col = 6 : .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(tr1, 7, Format(Val(r8a), "########0.00"))
                .MSHFlexGrid1.Col = 7 : .MSHFlexGrid1.CellBackColor = Color.Yellow
            End If
            ' In the party layout the two rightmost columns are moved to positions 2 and 3,
            ' shifting the columns between them one place right.
            If Val(P_OBP) > 0 Then
                .MSHFlexGrid1.set_ColPosition(.MSHFlexGrid1.get_Cols - 2, 2)
                .MSHFlexGrid1.set_ColPosition(.MSHFlexGrid1.get_Cols - 1, 3)
            End If
            ' A trailing blank row is added, the header is held as the single fixed row, and the
            ' cursor is put on row 1, the blank row left at setup.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' The user log gets the window title and the first 200 characters of the label. With
            ' no records xsic keeps its default 0 when passed to pmsCloseProcess.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(xsic)
        End With
        ' GC.Collect forces a garbage collection after the connection is closed and the recordset
        ' reference is dropped.
        cncmain.Close()
        rs1 = Nothing
        GC.Collect()
    End Sub
End Class
