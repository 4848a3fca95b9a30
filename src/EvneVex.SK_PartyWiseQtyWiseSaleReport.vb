' Builds a party-by-quantity sales grid on the supplied form for a date range, with the month
' columns grouped into blocks of P_Cl months. It first walks the months twice. The first pass
' sizes the column arrays. The second pass builds the quoted month lists that feed the SQL IN
' clauses: FStr for the whole range and PCld(i) for each block. A distinct-party query then drives
' one grid row per party. For each party, one SUM query per source table fills the whole-range
' quantity column and one per block fills each block column, while running column totals are kept
' in mPF and MArr2. The method finishes with an optional grand-total row, a user-log entry and
' closing the progress display and the connection.
Partial Public Class EvneVex
    ''' <summary>
    ''' P_RTYPE picks the source: 1 reads Sale/Saledetail, 2 reads Transferout/Transferoutdetail,
    ''' and 3 adds the two together. P_Cl is the number of months per column block, and cdt1/cdt2
    ''' bound the months. p_Dt1, p_Dt2 and RptMenuPath are not read in this method, and RptLegend is
    ''' not read either.
    ''' </summary>
    Public Sub SK_PartyWiseQtyWiseSaleReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_Cl As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With this in force, any statement that raises an error is skipped and the next one runs,
        ' so no exception reaches the caller. A variable assigned by a failed statement keeps its
        ' earlier value.
        On Error Resume Next
        Dim gErr As New clsPmsErrorLog
        Dim CBO As New ADODB.Connection
        ' This one connection is shared by every recordset opened below and is closed only at the
        ' end of the method.
        CBO.Open(constring)
        Dim dDate, dEndDate As Date
        Dim I, j, K, L, M As Integer
        Dim mStr, mStr1 As String
        Dim PStr, PStr2, FStr, FStr2 As String
        Dim mQty, appQty As Double
        Dim MRec As Integer
        Dim mPF, ExPP, appExPP As Double
        Dim mExpnQty1, mExpnQty2, appExpnQty1, appExpnQty2 As Double
        Dim mExpnAmount, mExpnAmount2, appExpnAmount, appExpnAmount2 As Double
        Dim Rs, Rs2, Rs3 As New ADODB.Recordset
        Dim lCnt As Long
        Dim lProcess As Integer
        Dim cMessage As String
        Dim MVal As String
        Dim MArr() As Object
        Dim MArr2() As Object
        Dim mCtr, mCol As Integer
        Dim MNDate As String
        Dim MGrd() As Object
        Dim PCld() As Object
        Dim i1 As Integer
        Dim mPartyCode As Integer
        ' LetterFormat 0 shows the form while it fills. Any other value keeps it hidden, but the
        ' grid is still filled the same way.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "|| Party QTY Wise Sale Report (Special Report) ||"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Party QTY Wise Sale Report from : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' First pass: counts complete blocks of P_Cl months among the month steps strictly before
        ' cdt2. The count is only used to size PCld, MArr and MArr2.
        dDate = cdt1
        dEndDate = cdt2
        I = 0
        mCtr = 0
        Do While dDate < dEndDate
            mCtr = mCtr + 1
            If Val(mCtr) = Val(P_Cl) Then
                I = I + 1
                mCtr = 0
            End If
            dDate = DateAdd("m", 1, dDate)
        Loop
        ' The count is turned into an upper array bound, so I = 2 gives indexes 0 to 1, one per
        ' block. A range shorter than one block is clamped to 0 and still gets one slot.
        I = I - 1
        If I < 0 Then
            I = 0
        End If
        ReDim PCld(I)
        ReDim MArr(I)
        ReDim MArr2(I)
        ' Second pass: runs through the month containing cdt2 (Do Until dDate > dEndDate). It
        ' builds the block labels and SQL month lists in the same "MMM yy" text that the queries
        ' compare Format(Invdate,'MMM yy') against.
        dDate = cdt1
        dEndDate = cdt2
        mCol = 0
        mCtr = 0
        Do Until dDate > dEndDate
            ' MVal remembers the first month of the block now being filled, so it can become the
            ' left half of that block's header.
            If mCtr = 0 Then
                MVal = Format(dDate, "MMM/yy")
            End If
            mCtr = mCtr + 1
            ' PStr collects the quoted months of the current block, for example 'Jan xx' , 'Feb
            ' xx' , 'Mar xx', and is cleared each time a block completes.
            If PStr = "" Then
                PStr = "'" & Format(dDate, "MMM yy") & "'"
            Else
                PStr = PStr & " , '" & Format(dDate, "MMM yy") & "'"
            End If
            ' When a block reaches P_Cl months, its month list and its "first TO last" label are
            ' stored at index mCol. In the six-month example, blocks close at the third and sixth
            ' months and fill indexes 0 and 1.
            If Val(mCtr) = Val(P_Cl) Then
                PCld(mCol) = PStr
                MNDate = Format(dDate, "MMM/yy")
                MArr(mCol) = MVal & " TO " & MNDate
                mCol = mCol + 1
                mCtr = 0
                PStr = ""
            End If
            ' FStr is never cleared, so it ends up listing every month of the range and is used
            ' for the whole-range quantity and for choosing which parties appear.
            If FStr = "" Then
                FStr = "'" & Format(dDate, "MMM yy") & "'"
            Else
                FStr = FStr & " , '" & Format(dDate, "MMM yy") & "'"
            End If
            MNDate = Format(dDate, "MMM/yy")
            dDate = DateAdd("m", 1, dDate)
        Loop
        ' Months left over after the last full block get no column of their own. They are still
        ' included in FStr and so counted in the whole-range quantity column. mCtr is zeroed here
        ' because it is reused below to count parties.
        If Val(mCtr) > 0 Then
            mCtr = 0
            PStr = ""
        End If
        ' The grid starts with only a header row and three fixed columns: party name, HQ name and
        ' the whole-range quantity.
        With myform.MSHFlexGrid1
            .Rows = 1
            .set_Cols(3)
            .set_TextMatrix(0, 0, "PARTY NAME")
            .set_ColWidth(0, 3000)
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)
            .set_TextMatrix(0, 1, "HQtr NAME")
            .set_ColWidth(1, 1500)
            .set_ColAlignment(1, 1)
            .set_ColAlignmentFixed(1, 1)
            .set_TextMatrix(0, 2, "SALE (QTY)")
            .set_ColWidth(2, 2000)
            ' Alignment code 7 right-aligns the numeric column, while code 1 left-aligns the text
            ' columns and all headers.
            .set_ColAlignment(2, 7)
            .set_ColAlignmentFixed(2, 1)
            ' Adds one column per block, from column 3 onward, in the same order as PCld. The
            ' per-block loop below relies on that order by starting at M = 3.
            For I = LBound(PCld) To UBound(PCld)
                M = .get_Cols
                .set_Cols(M + 1)
                .set_TextMatrix(0, M, MArr(I))
                .set_ColWidth(M, 2000)
                .set_ColAlignment(M, 7)
                .set_ColAlignmentFixed(M, 1)
            Next I
        End With
        ' Picks each party that has at least one invoice in any month of FStr, together with its
        ' district name, sorted by party name. Type 3 uses UNION so a party found in both tables
        ' appears once.
        If P_RTYPE = 1 Then
            mStr = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode ,District.Districtname As HQR" & _
                    " From Sale,Party,District" & _
                    " Where Sale.Pcode = Party.Pcode" & _
                    " And Party.Partydistrict = District.Districtno" & _
                    " And Format(Sale.Invdate,'MMM yy') In " & "(" & FStr & ")" & " Order By Party.Pname"
        ElseIf P_RTYPE = 2 Then
            mStr = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode ,District.Districtname As HQR" & _
                    " From Transferout,Party,District" & _
                    " Where Transferout.Pcode = Party.Pcode" & _
                    " And Party.Partydistrict = District.Districtno" & _
                    " And Format(Transferout.Invdate,'MMM yy') In " & "(" & FStr & ")" & " Order By Party.Pname"
        ElseIf P_RTYPE = 3 Then
            mStr = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode ,District.Districtname As HQR" & _
                    " From Sale,Party,District" & _
                    " Where Sale.Pcode = Party.Pcode" & _
                    " And Party.Partydistrict = District.Districtno" & _
                    " And Format(Sale.Invdate,'MMM yy') In " & "(" & FStr & ")" & _
                    " Union" & _
                    " Select Distinct Party.Pname As Party,Party.Pcode As Pcode ,District.Districtname As HQR" & _
                    " From Transferout,Party,District" & _
                    " Where Transferout.Pcode = Party.Pcode" & _
                    " And Party.Partydistrict = District.Districtno" & _
                    " And Format(Transferout.Invdate,'MMM yy') In " & "(" & FStr & ")" & _
                    " Order By Party"
        End If
        Rs2 = Nothing
        Rs2 = New ADODB.Recordset
        ' A static cursor is used so that RecordCount and AbsolutePosition return real values for
        ' the progress handling below.
        Rs2.Open(mStr, CBO, ADODB.CursorTypeEnum.adOpenStatic)
        MRec = Rs2.RecordCount
        If MRec > 0 Then
            Do While Not Rs2.EOF
                ' On the first party the progress display is created. On later parties, a True
                ' result from pmsProcessStatus makes the method exit at once, before the totals
                ' row, the user log and the closing steps.
                lCnt = Rs2.AbsolutePosition
                MVal = "Party QTY Wise Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(lCnt) = 1 Then
                    lProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", MVal)
                Else
                    If pmsProcessStatus(lProcess, "") Then
                        Exit Sub
                    End If
                End If
                cMessage = "Gathering Information....."
                With myform.MSHFlexGrid1
                    ' Each party gets a new row L at the bottom, and all of that party's values
                    ' are written to row L.
                    L = .Rows
                    .Rows = L + 1
                    mPartyCode = Rs2.Fields("Pcode").Value
                    .set_TextMatrix(L, 0, Rs2.Fields("Party").Value)
                    .set_TextMatrix(L, 1, Rs2.Fields("HQR").Value)
                End With
                ' Whole-range quantity for this party over every month in FStr. The Amount sums
                ' are read into variables but are not written to the grid.
                If P_RTYPE = 1 Then
                    Rs = Nothing
                    Rs = New ADODB.Recordset
                    Rs.Open("Select Sum(Saledetail.Quantity) As Qty , Sum(Saledetail.Quantity * Saledetail.Rate - Saledetail.Discount) As Amount" & _
                            " From Sale,Saledetail" & _
                            " Where Sale.Invno = Saledetail.Invno" & _
                            " And Val(Sale.Pcode) = '" & mPartyCode & "'" & _
                            " And Format(Sale.Invdate,'MMM yy') In " & "(" & FStr & ")", CBO, _
                  ADODB.CursorTypeEnum.adOpenStatic)
                    ' A sum at or below zero, or an empty one, is stored as 0 quantity.
                    If Rs.Fields("Qty").Value > 0 Then
                        mQty = Rs.Fields("Qty").Value
                    Else
                        mQty = 0
                    End If
                    If Rs.Fields("Amount").Value > 0 Then
                        mExpnAmount = Rs.Fields("Amount").Value
                    Else
                        mExpnAmount = "0.00"
                    End If
                    If IsNothing(Rs) = False Then
                        If Rs.State = 1 Then Rs.Close()
                        Rs = Nothing
                    End If
                ElseIf P_RTYPE = 2 Then
                    Rs = Nothing
                    Rs = New ADODB.Recordset
                    Rs.Open("Select Sum(Transferoutdetail.Quantity) As Qty , Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate - Transferoutdetail.Discount) As Amount" & _
                            " From Transferout,Transferoutdetail" & _
                            " Where Transferout.Invno = Transferoutdetail.Invno" & _
                            " And Val(Transferout.Pcode) = '" & mPartyCode & "'" & _
                            " And Format(Transferout.Invdate,'MMM yy') In " & "(" & FStr & ")", CBO, _
                  ADODB.CursorTypeEnum.adOpenStatic)
                    If Rs.Fields("Qty").Value > 0 Then
                        mQty = Rs.Fields("Qty").Value
                    Else
                        mQty = 0
                    End If
                    If Rs.Fields("Amount").Value > 0 Then
                        mExpnAmount = Rs.Fields("Amount").Value
                    Else
                        mExpnAmount = "0.00"
                    End If
                    If IsNothing(Rs) = False Then
                        If Rs.State = 1 Then Rs.Close()
                        Rs = Nothing
                    End If
                ElseIf P_RTYPE = 3 Then
                    Rs = Nothing
                    Rs = New ADODB.Recordset
                    ' Type 3 sums Saledetail and Transferoutdetail separately for the same party
                    ' and months. It then adds the two, for example 40 sold plus 15 transferred
                    ' gives 55.
                    Rs.Open("Select Sum(Saledetail.Quantity) As Qty , Sum(Saledetail.Quantity * Saledetail.Rate - Saledetail.Discount) As Amount" & _
                            " From Sale,Saledetail" & _
                            " Where Sale.Invno = Saledetail.Invno" & _
                            " And Val(Sale.Pcode) = '" & mPartyCode & "'" & _
                            " And Format(Sale.Invdate,'MMM yy') In " & "(" & FStr & ")", CBO, _
                  ADODB.CursorTypeEnum.adOpenStatic)
                    If Rs.Fields("Qty").Value > 0 Then
                        mExpnQty1 = Rs.Fields("Qty").Value
                    Else
                        mExpnQty1 = 0
                    End If
                    If Rs.Fields("Amount").Value > 0 Then
                        mExpnAmount = Rs.Fields("Amount").Value
                    Else
                        mExpnAmount = "0.00"
                    End If
                    If IsNothing(Rs) = False Then
                        If Rs.State = 1 Then Rs.Close()
                        Rs = Nothing
                    End If
                    Rs = Nothing
                    Rs = New ADODB.Recordset
                    Rs.Open("Select Sum(Transferoutdetail.Quantity) As Qty , Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate - Transferoutdetail.Discount) As Amount" & _
                            " From Transferout,Transferoutdetail" & _
                            " Where Transferout.Invno = Transferoutdetail.Invno" & _
                            " And Val(Transferout.Pcode) = '" & mPartyCode & "'" & _
                            " And Format(Transferout.Invdate,'MMM yy') In " & "(" & FStr & ")", CBO, _
                  ADODB.CursorTypeEnum.adOpenStatic)
                    If Rs.Fields("Qty").Value > 0 Then
                        mExpnQty2 = Rs.Fields("Qty").Value
                    Else
                        mExpnQty2 = 0
                    End If
                    If Rs.Fields("Amount").Value > 0 Then
                        mExpnAmount2 = Rs.Fields("Amount").Value
                    Else
                        mExpnAmount2 = "0.00"
                    End If
                    If IsNothing(Rs) = False Then
                        If Rs.State = 1 Then Rs.Close()
                        Rs = Nothing
                    End If
                    mQty = Val(mExpnQty1) + Val(mExpnQty2)
                    mExpnAmount = Val(mExpnAmount) + Val(mExpnAmount2)
                End If
                With myform.MSHFlexGrid1
                    ' mPF keeps the running total of column 2 by reading back the cell just
                    ' written. It therefore adds exactly what is shown, and becomes the
                    ' grand-total figure.
                    .set_TextMatrix(L, 2, mQty)
                    mPF = Val(mPF) + Val(.get_TextMatrix(L, 2))
                    M = 3
                    For I = LBound(PCld) To UBound(PCld)
                        If P_RTYPE = 1 Then
                            Rs = Nothing
                            Rs = New ADODB.Recordset
                            Rs.Open("Select Sum(Saledetail.Quantity) As Qty , Sum(Saledetail.Quantity * Saledetail.Rate - Saledetail.Discount) As Amount" & _
                                    " From Sale,Saledetail" & _
                                    " Where Sale.Invno = Saledetail.Invno" & _
                                    " And Val(Sale.Pcode) = '" & mPartyCode & "'" & _
                                    " And Format(Sale.Invdate,'MMM yy') In " & "(" & PCld(I) & ")", CBO, _
                ADODB.CursorTypeEnum.adOpenStatic)
                            ' Appending "" turns a Null sum, which happens when the party has no
                            ' lines in that block, into an empty string that Val reads as 0.
                            If Val(Rs.Fields("Qty").Value & "") > 0 Then
                                mExpnQty1 = Rs.Fields("Qty").Value
                            Else
                                mExpnQty1 = 0
                            End If
                            If Rs.Fields("Amount").Value > 0 Then
                                mExpnAmount = Rs.Fields("Amount").Value
                            Else
                                mExpnAmount = "0.00"
                            End If
                            If IsNothing(Rs) = False Then
                                If Rs.State = 1 Then Rs.Close()
                                Rs = Nothing
                            End If
                        ElseIf P_RTYPE = 2 Then
                            Rs = Nothing
                            Rs = New ADODB.Recordset
                            Rs.Open("Select Sum(Transferoutdetail.Quantity) As Qty , Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate - Transferoutdetail.Discount) As Amount" & _
                                    " From Transferout,Transferoutdetail" & _
                                    " Where Transferout.Invno = Transferoutdetail.Invno" & _
                                    " And Val(Transferout.Pcode) = '" & mPartyCode & "'" & _
                                    " And Format(Transferout.Invdate,'MMM yy') In " & "(" & PCld(I) & ")", CBO, _
                ADODB.CursorTypeEnum.adOpenStatic)
                            If Val(Rs.Fields("Qty").Value & "") > 0 Then
                                mExpnQty1 = Rs.Fields("Qty").Value
                            Else
                                mExpnQty1 = 0
                            End If
                            If Rs.Fields("Amount").Value > 0 Then
                                mExpnAmount = Rs.Fields("Amount").Value
                            Else
                                mExpnAmount = "0.00"
                            End If
                            If IsNothing(Rs) = False Then
                                If Rs.State = 1 Then Rs.Close()
                                Rs = Nothing
                            End If
                        ElseIf P_RTYPE = 3 Then
                            Rs = Nothing
                            Rs = New ADODB.Recordset
                            Rs.Open("Select Sum(Saledetail.Quantity) As Qty , Sum(Saledetail.Quantity * Saledetail.Rate - Saledetail.Discount) As Amount" & _
                                    " From Sale,Saledetail" & _
                                    " Where Sale.Invno = Saledetail.Invno" & _
                                    " And Val(Sale.Pcode) = '" & mPartyCode & "'" & _
                                    " And Format(Sale.Invdate,'MMM yy') In " & "(" & PCld(I) & ")", CBO, _
                ADODB.CursorTypeEnum.adOpenStatic)
                            If Val(Rs.Fields("Qty").Value & "") > 0 Then
                                mExpnQty1 = Rs.Fields("Qty").Value
                            Else
                                mExpnQty1 = 0
                            End If
                            If Rs.Fields("Amount").Value > 0 Then
                                mExpnAmount = Rs.Fields("Amount").Value
                            Else
                                mExpnAmount = "0.00"
                            End If
                            If IsNothing(Rs) = False Then
                                If Rs.State = 1 Then Rs.Close()
                                Rs = Nothing
                            End If
                            Rs = Nothing
                            Rs = New ADODB.Recordset
                            Rs.Open("Select Sum(Transferoutdetail.Quantity) As Qty , Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate - Transferoutdetail.Discount) As Amount" & _
                                    " From Transferout,Transferoutdetail" & _
                                    " Where Transferout.Invno = Transferoutdetail.Invno" & _
                                    " And Val(Transferout.Pcode) = '" & mPartyCode & "'" & _
                                    " And Format(Transferout.Invdate,'MMM yy') In " & "(" & PCld(I) & ")", CBO, _
                ADODB.CursorTypeEnum.adOpenStatic)
                            If Val(Rs.Fields("Qty").Value & "") > 0 Then
                                mExpnQty2 = Rs.Fields("Qty").Value
                            Else
                                mExpnQty2 = 0
                            End If
                            If Rs.Fields("Amount").Value > 0 Then
                                mExpnAmount2 = Rs.Fields("Amount").Value
                            Else
                                mExpnAmount2 = "0.00"
                            End If
                            If IsNothing(Rs) = False Then
                                If Rs.State = 1 Then Rs.Close()
                                Rs = Nothing
                            End If
                            ' Type 3 sums the sale and transfer quantities for the block in
                            ' mExpnQty1, which is the variable written to the cell below.
                            mExpnQty1 = Val(mExpnQty1) + Val(mExpnQty2)
                            mExpnAmount = Val(mExpnAmount) + Val(mExpnAmount2)
                        End If
                        .set_TextMatrix(L, M, mExpnQty1)
                        MArr2(I) = Val(MArr2(I)) + Val(.get_TextMatrix(L, M))
                        M = M + 1
                    Next I
                End With
                ' mCtr now counts processed parties and decides whether a grand-total row is
                ' drawn.
                mCtr = mCtr + 1
                Rs2.MoveNext()
            Loop
        End If
        ' Rs2 is closed only if it still exists and is open (State 1), which avoids an error on a
        ' recordset that failed to open.
        If IsNothing(Rs2) = False Then
            If Rs2.State = 1 Then Rs2.Close()
            Rs2 = Nothing
        End If
        ' A grand-total row is added only when more than one party was listed. A single-party
        ' report therefore has no total row.
        If Val(mCtr) > 1 Then
            With myform.MSHFlexGrid1
                ' The first Rows increase leaves a blank spacer row. The second creates the total
                ' row L, which gets the label, mPF in column 2 and each MArr2 block total.
                L = .Rows
                .Rows = L + 1
                L = .Rows
                .Rows = L + 1
                .set_TextMatrix(L, 0, "G TOTAL : ")
                .Row = L
                .Col = 0
                ' Only the label cell and the whole-range total cell are highlighted in yellow, by
                ' making each one the current cell before setting its colour.
                .CellBackColor = Color.Yellow
                .set_TextMatrix(L, 2, mPF)
                .Col = 2
                .CellBackColor = Color.Yellow
                M = 3
                For I = LBound(PCld) To UBound(PCld)
                    .set_TextMatrix(L, M, MArr2(I))
                    M = M + 1
                Next I
            End With
        End If
        ' A trailing blank row is always added. This guarantees at least two rows, so the header
        ' can be marked as the fixed row.
        L = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = L + 1
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If
        If myform.MSHFlexGrid1.get_Cols > 1 Then
        End If
        ' Logs the form title and at most the first 200 characters of the range caption for the
        ' signed-in operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' Closes the progress display started on the first party. When no party was found it was
        ' never started, so lProcess is still 0 here.
        pmsCloseProcess(lProcess)
        myform = Nothing
        ' Closes the shared connection only after every recordset that used it has been released.
        CBO.Close()
        Rs = Nothing
        Rs2 = Nothing
        GC.Collect()
    End Sub
End Class
