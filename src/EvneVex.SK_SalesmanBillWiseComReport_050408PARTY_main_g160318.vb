' Collects the choices for a salesman commission report and hands them to the report routine. It
' first settles the date range from the caller's dates, the company financial year or the date
' dialog, keeping the result in the shared fields cdt1 and cdt2. Next it fills the SK_FrmCusparty
' selection form through Sk_LoadCusparty with transaction types, salesman names from sales and
' transfer-outs in that range, and commission account groups. After the form closes, it reads the
' form's grids in a fixed order: type flags, then the second grid, then the third. The results are
' pushed onto DispRecord and passed to SK_SalesmanBillWiseComReport_050408PARTY_Original10102020.
Imports ADODB
Imports System.Data.SqlClient
Imports System.Data.Sql

Partial Public Class EvneVex
    Public Sub SK_SalesmanBillWiseComReport_050408PARTY_main_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional LetterFormat As Int32 = 0)
        ' With On Error Resume Next, a failing statement is skipped and the next one runs, so a
        ' missing column or an empty grid cell that CDbl cannot convert leaves a default value
        ' rather than raising an exception.
        On Error Resume Next
        Dim rsdatefm As Recordset, rsdate_date As ADODB.Recordset, rsitem As ADODB.Recordset
        Dim n As Object, qq1 As Object, cn1 As ADODB.Connection
        Dim mydate1 As Object, mydate2 As Object, RsSalespersonshow As Recordset, SalespersonShow As Object, TblInvName As Object, BlNo As Object, F1 As Object, F2 As Object, ItemRsTblName As Object, ItemBlNo As Object, RateValue As Object, DivideBy As Object, TranTypeSL As Object, C2 As Object, CC2 As Object
        Dim TblEjobNameXpt As Object, Tbl_EjobDateQry As String, Tbl_EJobPartyQry As String
        Dim j As Object, i As Object

        cn1 = New ADODB.Connection

        ADOStrcnn = constring
        cn1.Open(constring)
        ' Both the caller's grid and the selection form's grids are cleared, so nothing from an
        ' earlier run is read back below.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        n = 0
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        ' cdt1 and cdt2 are shared fields that the date dialog and this routine both use, so they
        ' are seeded from the arguments first.
        cdt1 = cddt1
        cdt2 = cddt2


        If UseReportDateUniv = False Then
            rsdatefm = New Recordset
            qq1 = "SELECT yearfrom, yearto,prefix From company"
            rsdatefm.Open(qq1, cn1, 3)

            ' A date equal to CDate("12:00:00 AM") is the default Date value, so an unset argument
            ' counts as missing, and the company's yearfrom and yearto become the range.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rsdatefm.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsdatefm.Fields("yearto").Value
                cdt1.AddDays(1)

                h_cdt1 = rsdatefm.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rsdatefm.Close()
            ' A dialog result of 5 ends the routine here, with the connection closed first.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn1.Close() : Exit Sub
        Else
            ' When the universal report dates are in use, the dialog appears only if one of them
            ' is missing; otherwise they are used as given.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn1.Close() : Exit Sub
            End If
        End If


        ' Month-first text matches the #...# date literals built into the SQL below.
        mydate1 = Format(cdt1, "MM/dd/yyyy")
        mydate2 = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2

        RsSalespersonshow = New Recordset
        qq1 = "SELECT parameter.* FROM parameter"
        RsSalespersonshow.Open(qq1, cn1, 3)
        If RsSalespersonshow.RecordCount > 0 Then
            RsSalespersonshow.MoveFirst()
        End If
        ' The salespersonshow value from the parameter table picks which query below finds the
        ' salesmen.
        SalespersonShow = RsSalespersonshow.Fields("salespersonshow").Value


        ''''''''''''''''''''''''''''''''''''''start sale,tfout to calculation   '''''''''''''''''''''''''''''''''


        TblInvName = "|SL|SALE, TRANSFEROUT"
        BlNo = "SELECT TYPE"
        F1 = "3000"
        F2 = "1"
        ' With setting 2 the salesman comes from each detail line, joined back to its invoice
        ' header for the date; otherwise it comes from the header itself. UNION merges sales and
        ' transfer-outs and drops duplicates, so a salesman found in both is listed once, sorted
        ' by name.
        If SalespersonShow = 2 Then
            TblEjobNameXpt = "Select Distinct Party.Pname As Name From (Saledetail Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)" & _
                    "INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & mydate1 & "# And #" & mydate2 & _
                     "# UNION Select Distinct Party.Pname As Name From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode)" & _
                     " INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & mydate1 & "# And #" & mydate2 & "# Order By Name"
        Else
            TblEjobNameXpt = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & mydate1 & "# And #" & mydate2 & _
                                                                        "# UNION Select Distinct Party.Pname As Name From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & mydate1 & "# And #" & mydate2 & "# Order By Name"
        End If

        ItemRsTblName = "SELECT PARTY"
        ItemBlNo = "4000"
        RateValue = "1"

        TranTypeSL = "|SL|ON SALE, ON COLLECTION"
        C2 = "SELECT TYPE"
        CC2 = "4000"
        DivideBy = "1"

        Dim QryAcGroup As Object, LbGroupAccNo As Object, LbGroupAccTbl As Object, LbGroupAccNoF1 As Object, LbSTr As String

        ' Only account groups that appear in CoMMission.AcGroup are offered.
        QryAcGroup = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        LbGroupAccNoF1 = "SELECT GROUP,GROUP NO"
        LbGroupAccNo = "3000,1000"
        LbGroupAccTbl = "1,1"


        ' From here on, the code reads only what the user left in SK_FrmCusparty: its reject
        ' checkbox and its three grids.
        Sk_LoadCusparty(TblInvName, 1, BlNo, F1, F2, 1, cn1, 0, "", "", TblEjobNameXpt, 0, ItemRsTblName, ItemBlNo, RateValue, 1, cn1, QryAcGroup, 0, LbGroupAccNoF1, LbGroupAccNo, LbGroupAccTbl, 1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        '''''''''''''''''''''''''''''''''''''''''''''''''''end'''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim CHK As String
        ' When the reject box is ticked, the connection is closed and nothing is reported.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn1.Close()
        Else

            Dim ValSlsTfOutOPT As Object

            ' And binds tighter than Or, so this reads as both rows ticked or neither ticked,
            ' which gives 3, sales and transfer-outs together. Row 1 alone gives 1 and row 2 alone
            ' gives 2.
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Or CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 0 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 0 Then

                ValSlsTfOutOPT = 3

            ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then  'JUST SALES

                ValSlsTfOutOPT = 1

            ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then  'jUst tfout

                ValSlsTfOutOPT = 2

            End If


            Dim RAJ As Object, J1 As Object, J3 As Object, CDNT As Object, AC1 As Object, S2 As Object, STra As Object, RECCHK As Object
            RECCHK = 0

            ' A grid with only its header row has nothing to choose, so the routine stops.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn1.Close() : Exit Sub '21/02/2014

            ' For each row ticked in column 1, the column 2 text is wrapped in single quotes with
            ' inner quotes doubled and joined with commas; A'B and C become 'A''B','C'.
            For J1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(J1, 1)) = 1 Then
                    ' AC1 starts as Nothing, which compares equal to "", so the first entry opens
                    ' the list without a leading comma.
                    If (AC1 = "") Then
                        AC1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(J1, 2), "'", "''") & "'"
                    Else
                        AC1 = AC1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(J1, 2), "'", "''") & "'"
                    End If
                    STra = STra + 1
                    RECCHK = RECCHK + 1
                End If
            Next

            ' If nothing is ticked, every row is taken, so no selection means no filter.
            If RECCHK = 0 Then
                For J1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If (AC1 = "") Then
                        AC1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(J1, 2), "'", "''") & "'"
                    Else
                        AC1 = AC1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(J1, 2), "'", "''") & "'"
                    End If
                    STra = STra + 1
                Next
            End If

            ' The count is reset so the third grid's ticks are counted from zero.
            RECCHK = 0

            'FOR PAARTY==================
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then cn1.Close() : Exit Sub  '21/02/2014

            ' Column 3 values of the third grid are joined with commas but not quoted, unlike the
            ' list above.
            For J1 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(J1, 1)) = 1 Then
                    If (CDNT = "") Then
                        CDNT = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(J1, 3)
                    Else
                        CDNT = CDNT & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(J1, 3)
                    End If
                    STra = STra + 1
                    RECCHK = RECCHK + 1
                End If
            Next

            If RECCHK = 0 Then
                For J1 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                    If (CDNT = "") Then
                        CDNT = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(J1, 3)
                    Else
                        CDNT = CDNT & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(J1, 3)
                    End If
                    STra = STra + 1
                Next
            End If

            ' The database reads for the selection are finished, so the connection is closed
            ' before the report call.
            cn1.Close()

            ' Row DispStack + 1 of DispRecord stores the title, form, connection string, formatted
            ' and raw dates, type option and quoted list.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "COMMISSION REPORT SUMMARY"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(mydate1)
            DispRecord(DispStack, 4) = CStr(mydate2)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(ValSlsTfOutOPT)
            DispRecord(DispStack, 8) = CStr(AC1)  'ADD PARTY


            ' The formatted dates, the option 1 to 3, both lists and SalespersonShow go on to the
            ' report routine.
            Call SK_SalesmanBillWiseComReport_050408PARTY_Original10102020(myform, constring, mydate1, mydate2, cdt1, cdt2, ValSlsTfOutOPT, AC1, S2, SalespersonShow, CDNT, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        End If

    End Sub
End Class
