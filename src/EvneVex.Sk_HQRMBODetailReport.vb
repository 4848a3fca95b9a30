' Builds a head-office summary grid. For each district in the caller's list it shows how many
' parties the district has, how many of them traded in the date range, the quantity they moved,
' and that quantity's share of the total across all listed districts. P_RTYPE picks the source: 1
' uses sale lines, 2 uses transfer-out lines, and 3 adds the two together. The grand total is
' computed once before the district loop because every row's percentage divides by it. A progress
' display opened on the first district is polled on each later one and can end the run early; a
' finished run appends a totals row and writes a user-log entry.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are pasted between # signs into every query, so they must be date text the
    ''' database reads as a literal; cdt1 and cdt2 only feed the headings. P_THQR goes inside IN
    ''' (...) as it stands, so it must be a comma-separated list of district numbers.
    ''' </summary>
    Public Sub Sk_HQRMBODetailReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_THQR As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' Errors never stop this method: each failing statement is skipped and execution moves on
        ' to the next line.
        On Error Resume Next
        Dim ProcessTimer As Integer
        Dim Errpmsdb As New clsPmsErrorLog
        Dim pmsCn As ADODB.Connection = New Connection
        pmsCn.Open(constring)

        Dim cRs As ADODB.Recordset = New Recordset
        Dim cRs1 As ADODB.Recordset = New Recordset
        Dim OSaleBal As Double
        Dim OtBal As Double
        Dim GRSale As Double
        Dim GrTBal As Double
        Dim GrCBal As Double
        Dim GrCash As Double
        Dim GrBank As Double
        Dim TotalSTk As Double
        Dim TotalRet As Double
        Dim cnt As Integer
        Dim CBal As Double
        Dim PBal As Double
        Dim PrCode As String
        Dim TMBO As Double
        Dim LMBO As Double
        Dim AMKT As Double
        Dim TAMKT As Double
        Dim TLMBO As Double
        Dim TM2L As Double
        Dim M2L As Double

        Dim PcodeArr As String(,)
        Dim TmArr As String(,)
        Dim NxtLocation As Integer
        Dim TotCnt As Integer
        Dim mpcode As String
        Dim MBOCnt As Integer
        Dim Tmbocount As Integer
        Dim rowcount As Integer

        Dim Sqlstr As String
        Dim Sql_Temp As String

        Dim RecCount As Long
        Dim SerialNo As Long
        Dim ProgBarText As String
        Dim ProgDetailText As String
        Dim PrgRMbNo As Integer
        Dim PrgRMbTot As Integer


        Dim ii As Integer, iNew As Integer ''loop_temp
        Dim indx As Integer ''' form 
        Dim dynapath As String ' path control
        Dim rptProductPath As String
        Dim Chkmkt As String
        Dim ProdNo As Integer
        Dim SalCnt As Integer
        Dim TSalCnt As Integer
        Dim CurDate As Date
        Dim Qty1 As Double
        Dim Qty2 As Double
        Dim Qty3 As Double
        Dim Partycode As String

        Dim MSale As Double
        Dim MTout As Double
        Dim MForSal As Double
        Dim MForIssue As Double
        Dim TMSale As Double
        Dim TMTout As Double
        Dim TMAFSal As Double
        Dim TMAFSal1 As Double
        Dim TMAFSal2 As Double
        Dim TMAFIssue1 As Double
        Dim TMAFIssue2 As Double
        Dim TMAFIssue As Double
        Dim CntPer As Double
        Dim TCntPer As Double
        Dim THQRcd As String

        ' With any LetterFormat other than 0 the form stays hidden, but the grid is still filled
        ' and the log entry is still written.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' The grid is rebuilt on every call with one header row and five columns; alignment 1 puts
        ' the name column on the left and 7 puts the numeric columns on the right.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.Cols = 5
        myform.MSHFlexGrid1.TextMatrix(0, 0) = "HQtr NAME"
        myform.MSHFlexGrid1.ColWidth(0) = 2000
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
        myform.MSHFlexGrid1.TextMatrix(0, 1) = "TOTAL MBO'S"
        myform.MSHFlexGrid1.ColWidth(1) = 1500
        myform.MSHFlexGrid1.ColAlignment(1) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 2) = "LIVE MBO'S"
        myform.MSHFlexGrid1.ColWidth(2) = 1500
        myform.MSHFlexGrid1.ColAlignment(2) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(2) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 3) = "SALE(Q)"
        myform.MSHFlexGrid1.ColWidth(3) = 1500
        myform.MSHFlexGrid1.ColAlignment(3) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(3) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 4) = "CONT.%"
        myform.MSHFlexGrid1.ColWidth(4) = 1500
        myform.MSHFlexGrid1.ColAlignment(4) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(4) = 7



        ' A new Font is built from the label's own name and size, so only the style changes to
        ' bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold) ''font bolding 
        myform.Label3.Text = "HQtr Wise MBO Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' This title is also the first value passed to the user log at the end.
        myform.Text = "|| HQtr Wise MBO (Special Report) ||"  ''Form Name display on Task Bar

        ' TMSale is the grand total over every district in P_THQR at once and serves as the
        ' denominator of each row's CONT.% cell. For type 3 it is the sale sum plus the
        ' transfer-out sum, taken from two separate queries.
        OSaleBal = 0
        If P_RTYPE = 1 Then ''new

            cRs = Nothing
            cRs = New ADODB.Recordset
            ' The district filter reaches District through the party's district number, so only
            ' parties belonging to the listed districts are summed.
            cRs.Open("Select Sum(Saledetail.Quantity) As Qty From ((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Party On Sale.Pcode = Party.Pcode) INNER JOIN District On Party.Partydistrict = District.districtno Where District.districtnO In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' Sum returns Null when no lines match, and a DBNull's ToString is empty, so that case
            ' becomes 0 instead of being assigned.
            If cRs.Fields("Qty").Value.ToString <> "" Then
                TMSale = cRs.Fields("Qty").Value
            Else
                TMSale = 0
            End If
            ' The recordset is closed only while open (State 1) and is then released, so the same
            ' variable can be reopened for the next query.
            If Not IsNothing(cRs) Then
                If cRs.State = 1 Then cRs.Close()
                cRs = Nothing
            End If
        Else
            If P_RTYPE = 2 Then
                cRs = Nothing
                cRs = New ADODB.Recordset
                cRs.Open("Select Sum(Transferoutdetail.Quantity) As Qty From ((Transferout INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Party On Transferout.Pcode = Party.Pcode) INNER JOIN District On Party.Partydistrict = District.districtno Where District.districtnO In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If cRs.Fields("Qty").Value.ToString <> "" Then
                    TMSale = cRs.Fields("Qty").Value
                Else
                    TMSale = 0
                End If
                If Not IsNothing(cRs) Then
                    If cRs.State = 1 Then cRs.Close()
                    cRs = Nothing
                End If
            Else
                If P_RTYPE = 3 Then
                    cRs = Nothing
                    cRs = New ADODB.Recordset
                    cRs.Open("Select Sum(Saledetail.Quantity) As Qty From ((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Party On Sale.Pcode = Party.Pcode) INNER JOIN District On Party.Partydistrict = District.districtno Where District.districtno In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If cRs.Fields("Qty").Value.ToString <> "" Then
                        MSale = cRs.Fields("Qty").Value
                    Else
                        MSale = 0
                    End If
                    If Not IsNothing(cRs) Then
                        If cRs.State = 1 Then cRs.Close()
                        cRs = Nothing
                    End If
                    cRs = Nothing
                    cRs = New ADODB.Recordset
                    cRs.Open("Select Sum(Transferoutdetail.Quantity) As Qty From ((Transferout INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Party On Transferout.Pcode = Party.Pcode) INNER JOIN District On Party.Partydistrict = District.districtno Where District.districtnO In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If cRs.Fields("Qty").Value.ToString <> "" Then
                        MTout = cRs.Fields("Qty").Value
                    Else
                        MTout = 0
                    End If
                    If Not IsNothing(cRs) Then
                        If cRs.State = 1 Then cRs.Close()
                        cRs = Nothing
                    End If

                    TMSale = Val(MSale) + Val(MTout)
                End If
            End If
        End If


        ' Districts are read in name order, which sets the row order of the grid.
        Sql_Temp = "SELECT * FROM DISTRICT " & " Where District.districtno In (" & P_THQR & ") ORDER BY DISTRICTNAME"


        cRs1 = Nothing
        cRs1 = New ADODB.Recordset
        cRs1.Open(Sql_Temp, pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' With an empty district list there is nothing to move to, so the loop does not run, no
        ' totals row is added, and ProcessTimer stays 0.
        cRs1.MoveFirst()  ''move first satting
        RecCount = cRs1.RecordCount


        ' Each pass appends one grid row and adds its cell values to the running totals.
        Do While Not cRs1.EOF
            ' AbsolutePosition is 1 on the first record, which opens the progress display; every
            ' later record asks pmsProcessStatus, and a True answer closes the recordset and
            ' connection and leaves at once, so the grid keeps only the rows built so far and no
            ' log entry is written.
            SerialNo = cRs1.AbsolutePosition
            ProgBarText = "HQtr Wise MBO Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(SerialNo) = 1 Then
                ProcessTimer = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", ProgBarText)
            Else
                If SK_ModGlobal.pmsProcessStatus(ProcessTimer, "") Then
                    If cRs1.State = 1 Then cRs1.Close()
                    If pmsCn.State = 1 Then pmsCn.Close()
                    Exit Sub
                End If
            End If

            ProgDetailText = "Gathering Information....."
            ''status col passing
            PrgRMbTot = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = PrgRMbTot + 1


            myform.MSHFlexGrid1.TextMatrix(PrgRMbTot, 0) = cRs1.Fields("districtname").Value
            myform.MSHFlexGrid1.Row = PrgRMbTot
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True

            If (cRs1.Fields("Districtno").Value.ToString <> "") Then
                THQRcd = cRs1.Fields("Districtno").Value
            End If


            cRs = Nothing
            cRs = New ADODB.Recordset
            ' Total MBOs counts every party of the district, whether or not it traded in the
            ' range.
            cRs.Open("Select Count(Pcode) As TMBO From Party Where Val(PartyDistrict) = '" & THQRcd & "'", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If cRs.Fields("TMBO").Value.ToString <> "" Then
                TMBO = cRs.Fields("TMBO").Value
            Else
                TMBO = 0
            End If
            If Not IsNothing(cRs) Then
                If cRs.State = 1 Then cRs.Close()
                cRs = Nothing
            End If

            myform.MSHFlexGrid1.TextMatrix(PrgRMbTot, 1) = TMBO
            ' Totals are read back from the grid cell through Val, so each total adds exactly what
            ' was displayed.
            TAMKT = Val(TAMKT) + Val(myform.MSHFlexGrid1.TextMatrix(PrgRMbTot, 1))

            ' Live MBOs are distinct party codes that traded in the range; a static cursor gives a
            ' real RecordCount, so the row count is the party count.
            If P_RTYPE = 1 Then
                cRs = Nothing
                cRs = New ADODB.Recordset
                cRs.Open("Select Distinct Sale.Pcode As Pcode From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Val(Party.PartyDistrict) = '" & THQRcd & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                rowcount = cRs.RecordCount
                If rowcount > 0 Then
                    LMBO = rowcount
                Else
                    LMBO = 0
                End If
                If Not IsNothing(cRs) Then
                    If cRs.State = 1 Then cRs.Close()
                    cRs = Nothing
                End If
            Else
                If P_RTYPE = 2 Then
                    cRs = Nothing
                    cRs = New ADODB.Recordset
                    cRs.Open("Select Distinct Transferout.Pcode As Pcode From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Val(Party.PartyDistrict) = '" & THQRcd & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    rowcount = cRs.RecordCount
                    If rowcount > 0 Then
                        LMBO = rowcount
                    Else
                        LMBO = 0
                    End If
                    If Not IsNothing(cRs) Then
                        If cRs.State = 1 Then cRs.Close()
                        cRs = Nothing
                    End If
                Else
                    If P_RTYPE = 3 Then
                        cRs = Nothing
                        cRs = New ADODB.Recordset
                        ' UNION drops duplicates, so a party with both a sale and a transfer-out
                        ' counts once: 3 sale parties and 2 transfer parties sharing 1 give 4.
                        cRs.Open("Select Distinct Sale.Pcode As Pcode From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Val(Party.PartyDistrict) = '" & THQRcd & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# UNIOn Select Distinct Transferout.Pcode As Pcode From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Val(Party.PartyDistrict) = '" & THQRcd & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        rowcount = cRs.RecordCount
                        If rowcount > 0 Then
                            LMBO = rowcount
                        Else
                            LMBO = 0
                        End If
                        If Not IsNothing(cRs) Then
                            If cRs.State = 1 Then cRs.Close()
                            cRs = Nothing
                        End If
                    End If
                End If
            End If

            myform.MSHFlexGrid1.TextMatrix(PrgRMbTot, 2) = LMBO
            TLMBO = Val(TLMBO) + Val(myform.MSHFlexGrid1.TextMatrix(PrgRMbTot, 2))

            ' The district's own quantity follows the same source rule as the grand total, so for
            ' type 3 sales and transfer-outs are summed again.
            If P_RTYPE = 1 Then
                cRs = Nothing
                cRs = New ADODB.Recordset
                ' The joins written in the WHERE clause match the inner joins used for the grand
                ' total, but here they filter on this one district only.
                cRs.Open("Select Sum(Saledetail.Quantity) As Qty From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Val(Party.PartyDistrict) = '" & THQRcd & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If cRs.Fields("Qty").Value.ToString <> "" Then
                    M2L = cRs.Fields("Qty").Value
                Else
                    M2L = 0
                End If
                If Not IsNothing(cRs) Then
                    If cRs.State = 1 Then cRs.Close()
                    cRs = Nothing
                End If
            Else
                If P_RTYPE = 2 Then
                    cRs = Nothing
                    cRs = New ADODB.Recordset
                    cRs.Open("Select Sum(Transferoutdetail.Quantity) As Qty From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Val(Party.PartyDistrict) = '" & THQRcd & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If cRs.Fields("Qty").Value.ToString <> "" Then
                        M2L = cRs.Fields("Qty").Value
                    Else
                        M2L = 0
                    End If
                    If Not IsNothing(cRs) Then
                        If cRs.State = 1 Then cRs.Close()
                        cRs = Nothing
                    End If
                Else
                    If P_RTYPE = 3 Then
                        cRs = Nothing
                        cRs = New ADODB.Recordset
                        cRs.Open("Select Sum(Saledetail.Quantity) As Qty From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Val(Party.PartyDistrict) = '" & THQRcd & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If cRs.Fields("Qty").Value.ToString <> "" Then
                            MForSal = cRs.Fields("Qty").Value
                        Else
                            MForSal = 0
                        End If
                        If Not IsNothing(cRs) Then
                            If cRs.State = 1 Then cRs.Close()
                            cRs = Nothing
                        End If
                        cRs = Nothing
                        cRs = New ADODB.Recordset
                        cRs.Open("Select Sum(Transferoutdetail.Quantity) As Qty From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Val(Party.PartyDistrict) = '" & THQRcd & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", pmsCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If cRs.Fields("Qty").Value.ToString <> "" Then
                            MForIssue = cRs.Fields("Qty").Value
                        Else
                            MForIssue = 0
                        End If
                        If Not IsNothing(cRs) Then
                            If cRs.State = 1 Then cRs.Close()
                            cRs = Nothing
                        End If
                        M2L = Val(MForSal) + Val(MForIssue)
                    End If
                End If
            End If

            myform.MSHFlexGrid1.TextMatrix(PrgRMbTot, 3) = M2L
            TM2L = Val(TM2L) + Val(myform.MSHFlexGrid1.TextMatrix(PrgRMbTot, 3))
            ' CntPer is reset for every row and stays 0 when either the grand total or the row
            ' quantity is 0, which avoids dividing by zero. Example: 50 out of a 400 total gives
            ' 12.5, shown as 12.50.
            CntPer = 0
            If Val(TMSale) > 0 Then
                If Val(M2L) > 0 Then
                    CntPer = (Val(M2L) / Val(TMSale)) * 100
                End If
            End If
            myform.MSHFlexGrid1.TextMatrix(PrgRMbTot, 4) = Format(Val(CntPer), "########0.00")
            TotalSTk = Val(TotalSTk) + Val(myform.MSHFlexGrid1.TextMatrix(PrgRMbTot, 4))

            cnt = cnt + 1
            cRs1.MoveNext()
        Loop
        If Not IsNothing(cRs1) Then
            If cRs1.State = 1 Then cRs1.Close()
            cRs1 = Nothing
        End If

        ' A totals row appears only with two or more districts. Rows grows twice to leave a blank
        ' spacer: with three districts the data occupies rows 1 to 3, row 4 stays empty and row 5
        ' holds the totals.
        If Val(cnt) > 1 Then
            PrgRMbNo = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = PrgRMbNo + 1
            PrgRMbNo = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = PrgRMbNo + 1

            myform.MSHFlexGrid1.TextMatrix(PrgRMbNo, 0) = "TOTAL : "
            myform.MSHFlexGrid1.Row = PrgRMbNo
            myform.MSHFlexGrid1.Col = 0
            ' Only columns 0 to 3 are highlighted and filled, so the CONT.% column gets no total.
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

            myform.MSHFlexGrid1.Row = PrgRMbNo
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

            myform.MSHFlexGrid1.Row = PrgRMbNo
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

            myform.MSHFlexGrid1.Row = PrgRMbNo
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow


            myform.MSHFlexGrid1.TextMatrix(PrgRMbNo, 1) = Val(TAMKT)
            myform.MSHFlexGrid1.TextMatrix(PrgRMbNo, 2) = Val(TLMBO)
            myform.MSHFlexGrid1.TextMatrix(PrgRMbNo, 3) = Val(TM2L)
        End If

        ' One more empty row follows the data in every case, and the header row is made fixed
        ' before the first data cell is selected.
        PrgRMbNo = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = PrgRMbNo + 1
        myform.MSHFlexGrid1.FixedRows = 1

        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0

        ' The log receives the form title and at most the first 200 characters of the heading;
        ' pmsCloseProcess then takes the handle returned for the first district.
        SK_ModGlobal.WriteUserlog(myform.Text, VB.Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        SK_ModGlobal.pmsCloseProcess(ProcessTimer)

        pmsCn.Close()
        cRs = Nothing
        cRs1 = Nothing
        GC.Collect()

    End Sub


End Class
