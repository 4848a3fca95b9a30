' Collects the choices for a commission report through three selection dialogs, then hands them to
' the report routine. It opens an ADO connection on constring and settles the date range. It then
' shows the shared SK_FrmCusparty form three times: first for option ticks and a percentage, then
' for name, customer and group lists, then for individual bills. Each dialog's grids must be read
' before they are cleared and reloaded for the next step. cdt1, cdt2 and retval11 are not declared
' here, so they are state shared with the rest of the program, and the final selections go both
' into a new DispRecord row and to
' SK_SalesCoMMissionCompGroupWise_WorkingCopyChangedForMultiYear_17092020.
Partial Public Class EvneVex

    ''' <summary>
    ''' The function has no declared return type, so it returns Object. The successful path returns
    ''' retval11, while every Exit Function leaves the default Nothing. Callers must therefore test
    ''' for Nothing to tell a cancelled or empty selection from a completed one.
    ''' </summary>
    Function SK_SalesCoMMissionCompGroupWise_MAIN_WorkingCopyChangedForMultiYear_17092020(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With this in force, every runtime error is swallowed and the next statement runs. A
        ' failed query open or a missing field therefore leaves variables at their earlier values
        ' instead of stopping the function. The code after it relies on that fallthrough, for
        ' example when the parameter table has no row.
        On Error Resume Next

        Dim uuu As Object
        Dim uuu1 As Object
        Dim XllDel As Object
        Dim ppsstr As Object
        Dim wxc As Object

        Dim bj As New clsPmsErrorLog

        Dim bk As New ADODB.Connection
        ' Every exit below, early or final, closes this connection first. It is also passed to
        ' each Sk_LoadCusparty call so the dialog can run the list queries.
        bk.Open(constring)

        ' The host form's grid and captions are blanked before any dialog appears, so a cancelled
        ' run leaves that form empty rather than showing a previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        ' The incoming dates are copied into the shared cdt1 and cdt2, which the rest of the
        ' function uses and which are passed on to the report call.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim bl As Date
        Dim strO As String
        Dim CaptionStr As String
        Dim strO1 As String
        Dim PartyReferByStr As String
        Dim XStr2 As String
        Dim PartyStr As String
        Dim SqlStr As String
        Dim ItRefNoStr As String
        Dim PartyrefbyTmpStr As String
        Dim GroupwiseStr As String
        Dim Agrp As String
        Dim Smancom As String
        Dim SmancomStr As String
        Dim CStr21 As String
        Dim PercentStr As String
        Dim SmancomStrRefBy As String
        Dim SmancomAGrp As String
        Dim SmancomASmancom As String
        Dim PartyCommStr As String
        Dim CommTypeRefBy As String
        Dim CommTypeAGrp As String
        Dim CommTypeASel As String
        Dim InvoiceModeStr As String
        Dim XStr As String
        Dim SmancomStrRefByTmp As String
        Dim CommBaseAGrp As String
        Dim CStr2 As String
        Dim PartyListStr As String
        Dim SalesmanListStr As String
        Dim XStr1 As String
        Dim XStr11 As String
        Dim XStr3 As String

        Dim CheckLI As Integer
        Dim InvSroNo As Integer
        Dim CheckCI As Integer
        Dim RelUse As Integer
        Dim cntr1 As Integer
        Dim cntr As Integer
        Dim SSSStr As Double

        Dim CSS As ADODB.Recordset
        Dim Da1 As ADODB.Recordset
        Dim Rs1 As ADODB.Recordset

        Dim ChkTrans As Boolean
        Dim ER1 As Long

        Dim stext111x As String
        Dim strq22 As String

        ' When the universal report date is not used, the company's year bounds become the
        ' defaults. The date dialog is then always shown.
        If UseReportDateUniv = False Then

            Dim Companyrs As New ADODB.Recordset

            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            Companyrs.Open(SqlStr, bk, ADODB.CursorTypeEnum.adOpenStatic)

            ' An unset Date compares equal to the bare midnight time text, so this test treats
            ' both non-dates and never-set dates as missing. Only the first company row is read
            ' for the year bounds.
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = Companyrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = Companyrs.Fields("yearto").Value
                cdt1.AddDays(1)

                bl = Companyrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            Companyrs.Close()

            ' A dialog result of 5 ends the function after closing the connection. Any other
            ' result continues with whatever cdt1 and cdt2 now hold.
            If (SK_ModGlobal.Sk_CallDateDialog(constring, 0)) = 5 Then
                bk.Close()
                Exit Function
            End If

        Else

            ' With the universal report date in use, the dialog appears only when a date is
            ' missing. Valid incoming dates pass straight through.
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                If (SK_ModGlobal.Sk_CallDateDialog(constring, 0)) = 5 Then
                    bk.Close()
                    Exit Function
                End If
            End If
        End If

        ' The dates are formatted month first because they are embedded below between # signs as
        ' SQL date literals, which read that order. For example, 5 April 2020 becomes 04/05/2020.
        strO = Format(cdt1, "MM/dd/yyyy")
        strO1 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        CSS = New ADODB.Recordset
        Da1 = New ADODB.Recordset
        Rs1 = New ADODB.Recordset

        ChkTrans = False

        ' Each "|SL|" string is one option group for the first dialog, with its two choices
        ' separated by a comma. Ticks come back in rows 1 and 2 of the matching grid, MSHFlexGrid1
        ' to MSHFlexGrid4.
        PartyStr = "|SL|SALE, TRANSFEROUT"
        PartyrefbyTmpStr = "SELECT TYPE"
        Agrp = "3000"
        Smancom = "1"

        SmancomStr = "|SL|COMPANY WISE, GROUP WISE"
        SmancomStrRefBy = "SELECT TYPE"
        SmancomAGrp = "3000"
        SmancomASmancom = "1"

        PartyCommStr = "|SL|SALESMAN COMMISSION, PARTY COMMISSION"
        CommTypeRefBy = "SELECT TYPE"
        CommTypeAGrp = "3000"
        CommTypeASel = "1"

        InvoiceModeStr = "|SL|ON SALE, ON COLLECTION"
        SmancomStrRefByTmp = "SELECT TYPE"
        CommBaseAGrp = "3000"
        ' CommTypeASel is shared by the third and fourth groups, so both receive the same "1"
        ' here.
        CommTypeASel = "1"

        CaptionStr = "Select Invoice Type Report "

        SK_ModCusparty.Sk_LoadCusparty(PartyStr, 1, PartyrefbyTmpStr, Agrp, Smancom, 1, bk, 0, "COMM % ON SALE TOTAL", "", SmancomStr, 1, PartyReferByStr, SmancomAGrp, SmancomASmancom, 2, bk, PartyCommStr, 1, CommTypeRefBy, CommTypeAGrp, GroupwiseStr, 2, bk, InvoiceModeStr, 1, SmancomStrRefByTmp, CommBaseAGrp, CommTypeASel, 2, bk, "", 0, 0, 0, 0, 0, 0, 0, False, CaptionStr, "", "", False)

        ' A ticked reject box means the user backed out of the dialog; the connection is closed
        ' and the function returns Nothing.
        If (SK_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True) Then
            bk.Close()
            Exit Function
        End If

        ' A tick is read as column 1 holding 1. Only SALE ticked gives InvSroNo 1 and only
        ' TRANSFEROUT gives 2. Both ticked, or neither, gives 3, which covers both sources. For
        ' example, rows 1 and 2 both 0 lead to 3.
        If Not (SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) And Not (SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                InvSroNo = 1
            ElseIf SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                InvSroNo = 2
            End If
        Else

            InvSroNo = 3
        End If

        ' If neither row is ticked, CheckCI stays 0 and CStr2 stays empty. That skips the Ref By
        ' handling below and is stored as such in DispRecord.
        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            CheckCI = 1
            CStr2 = "COMPANY WISE "
        ElseIf SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            CheckCI = 2
            CStr2 = "GROUP WISE "
        End If


        ' Row 1 is tested first, so when both commission types are ticked the salesman commission
        ' wins.
        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            CStr21 = "SALESMAN COMMISSION"
        ElseIf SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            CStr21 = "PARTY COMMISSION"
        End If

        ' Without a commission type no list queries can be chosen, so the run stops here.
        If CStr21 = "" Then
            bk.Close()
            Exit Function
        End If

        'CheckLI = 0 means percentage applied on sale total
        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            CheckLI = 0
        ElseIf SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
            ' If neither base row is ticked, CheckLI keeps its default 0, the same value as the
            ' on-sale choice.
            CheckLI = 1
        End If

        ' Val reads the leading number in the box and stops at the first non-numeric character; an
        ' empty box gives 0.
        SSSStr = Val(SK_ModCusparty.SK_FrmCusparty.Text1.Text)
        ER1 = 0

        ' Only the company-wise layout uses Ref By as a column heading. This block makes sure
        ' party accounts of type 2 have a Ref By value and records that in ChkTrans.
        If CheckCI = 1 Then
            'finding value of InReportUseRefbyForCompany
            SqlStr = "SELECT FieldValue1 FROM Internalpara where FieldName1='InReportUseRefbyForCompany'"
            CSS = Nothing
            CSS = New ADODB.Recordset
            CSS.Open(SqlStr, bk, ADODB.CursorTypeEnum.adOpenStatic)

            ' uuu stays 0 when the internal parameter row is absent, which is handled the same as
            ' a flag that is switched off.
            uuu = 0
            uuu1 = 0
            If Not CSS.EOF Then
                If CSS.RecordCount > 0 Then
                    uuu = CSS.Fields("FieldValue1").Value
                End If
            End If

            If uuu = 0 Then
                SqlStr = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                CSS = Nothing
                CSS = New ADODB.Recordset
                CSS.Open(SqlStr, bk, ADODB.CursorTypeEnum.adOpenStatic)

                If Not CSS.EOF Then
                    If CSS.RecordCount > 0 Then
                        uuu1 = 1
                        'There is one flag called InReportUseRefbyForCompany in internalpara,
                        'by default it will be 0.
                        'The commission report uses the refby field from the customer account as company name.
                        'Some people fill the refby field, some leave it empty.
                        'If at least one party account has data in the refby field, the empty ones are
                        'filled with the first six characters of the party name and the flag is switched on.
                        SqlStr = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                        Da1 = Nothing
                        Da1 = New ADODB.Recordset
                        ' The UPDATE runs through Recordset.Open; ADO executes the action
                        ' statement, and no rows come back.
                        Da1.Open(SqlStr, bk, ADODB.CursorTypeEnum.adOpenStatic)

                        SqlStr = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                        ' ER1 receives the number of rows that Execute changed.
                        bk.Execute(SqlStr, ER1)
                        XllDel = ""
                        XllDel = "Ref By Field is updated successfuly with" + Chr(13) + "first six characters of company name" + Chr(13) + "If further changes needed in Ref By field," + Chr(13) + "plz change from account master."
                        stext111x = XllDel
                        strq22 = "&OK"
                        ppsstr = ShowCustomeMsgBoxJK(stext111x, strq22, "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)

                        ChkTrans = True

                    End If
                End If

            End If


            ' This branch is reached only when the flag is off and no type-2 party has a Ref By
            ' value. In that case nothing is changed without the user's consent.
            If uuu1 = 0 And uuu = 0 Then
                ppsstr = 0
                XllDel = ""
                XllDel = "In this report we will use company name as column name." + Chr(13) + vbLf + "As usual company name length may exceed 10 characters." + Chr(13) + vbLf + "Here we will use Ref By or Pcode from account master" + Chr(13) + vbLf + "as company name. Kindly Confirm to put first six" + Chr(13) + vbLf + "characters of company name in Ref By automatically."
                stext111x = XllDel

                strq22 = "&Confirm,&Cancel"
                ppsstr = ShowCustomeMsgBoxJK(stext111x, strq22, "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)

                ' Only a return of 1 runs the same flag and fill updates as the automatic path
                ' above. Any other answer leaves ChkTrans False.
                If ppsstr = 1 Then
                    SqlStr = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                    Da1 = Nothing
                    Da1 = New ADODB.Recordset
                    Da1.Open(SqlStr, bk, ADODB.CursorTypeEnum.adOpenStatic)
                    SqlStr = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                    bk.Execute(SqlStr, ER1)
                    XllDel = ""
                    XllDel = "Ref By Field is updated successfuly." + Chr(13) + "If further changes needed in Ref By field," + Chr(13) + "plz change from account master."
                    stext111x = XllDel
                    strq22 = "&OK"
                    ppsstr = ShowCustomeMsgBoxJK(stext111x, strq22, "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)

                    ChkTrans = True
                End If

            End If

            ' A flag that was already on counts the same as one switched on just now. ChkTrans is
            ' therefore True whenever company wise is chosen and Ref By is in use.
            If uuu = 1 Then
                ChkTrans = True
            End If
        End If

        SqlStr = "SELECT parameter.* FROM parameter"
        CSS = Nothing
        CSS = New ADODB.Recordset
        CSS.Open(SqlStr, bk, ADODB.CursorTypeEnum.adOpenStatic)

        ' The first parameter row supplies salespersonshow. If the table is empty, the field read
        ' fails silently and RelUse stays 0, which follows the invoice-header branch below.
        If CSS.RecordCount > 0 Then
            CSS.MoveFirst()
        End If

        RelUse = CSS.Fields("salespersonshow").Value

        If Not IsNothing(CSS) Then
            If CSS.State = 1 Then CSS.Close()
            CSS = Nothing
        End If

        ' From here SqlStr, PartyStr and SmancomStr are reused as list queries. SqlStr lists names
        ' on invoices whose party code evaluates to zero, with no date limit. PartyStr covers
        ' sales in the date range and SmancomStr covers transfers out in the range.
        If CStr21 = "SALESMAN COMMISSION" Then
            'choosing whether the report takes the salesman from the sale detail or from the sale
            If RelUse = 2 Then

                ' With RelUse 2, the salesman is taken from each detail line, so one invoice can
                ' contribute several salesmen. The detail is joined back to its invoice for the
                ' date filter.
                SqlStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On " + "SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE " + "ON SALE.INVNO=SALEDETAIL.INVNO " + "Where Val(Sale.Pcode) = '0'"
                PartyStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On " + "SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE " + "ON SALE.INVNO=SALEDETAIL.INVNO " + "Where Sale.Invdate Between #" + strO + "# And #" + strO1 + "#"
                SmancomStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From (TransferoutDETAIL Inner join Party On " + "TransferoutDETAIL.Salespersonno = Party.Pcode) " + "INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO " + "Where Transferout.Invdate Between #" + strO + "# And #" + strO1 + "#"

            Else
                ' Any other RelUse takes the salesman from the invoice header, giving at most one
                ' salesman per invoice.
                SqlStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On " + "Sale.Salespersonno = Party.Pcode " + "Where Val(Sale.Pcode) = '0'"
                PartyStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On " + "Sale.Salespersonno = Party.Pcode " + "Where Sale.Invdate Between #" + strO + "# And #" + strO1 + "#"
                SmancomStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On " + "Transferout.Salespersonno = Party.Pcode " + "Where Transferout.Invdate Between #" + strO + "# And #" + strO1 + "#"

            End If
        ElseIf CStr21 = "REFBY COMMISSION" Then
            SqlStr = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On " + "Sale.doctorno = doctor.sno " + "Where Val(Sale.Pcode) = '0'"
            PartyStr = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On " + "Sale.doctorno = doctor.sno " + "Where Sale.Invdate Between #" + strO + "# And #" + strO1 + "#"
            SmancomStr = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Transferout Inner join doctor On " + "Transferout.doctorno = doctor.sno " + "Where Transferout.Invdate Between #" + strO + "# And #" + strO1 + "#"

        ElseIf CStr21 = "PARTY COMMISSION" Then
            ' For party commission, the listed names are the invoice parties themselves, and the
            ' code column holds the party code.
            SqlStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On " + "Sale.Pcode = Party.Pcode " + "Where Val(Sale.Pcode) = '0'"
            PartyStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On " + "Sale.Pcode = Party.Pcode " + "Where Sale.Invdate Between #" + strO + "# And #" + strO1 + "#"
            SmancomStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On " + "Transferout.Pcode = Party.Pcode " + "Where Transferout.Invdate Between #" + strO + "# And #" + strO1 + "#"

        End If

        'party wise list is on pcode
        PartyCommStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On " + "Sale.Pcode = Party.Pcode " + "Where Val(Sale.Pcode) = '0'"
        InvoiceModeStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On " + "Sale.Pcode = Party.Pcode " + "Where Sale.Invdate Between #" + strO + "# And #" + strO1 + "#"

        ItRefNoStr = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On " + "Transferout.Pcode = Party.Pcode " + "Where Transferout.Invdate Between #" + strO + "# And #" + strO1 + "#"


        ' InvSroNo picks which sources are combined. UNION also drops names that appear in both
        ' parts. For example, with 2 the zero-code sales are joined with the transfers in the date
        ' range, and with 3 both dated sources are used.
        If InvSroNo = 1 Then

            SalesmanListStr = SqlStr & " UNION " & PartyStr & " Order By Name"
            PartyListStr = PartyCommStr & " UNION " & InvoiceModeStr & " Order By Name"

        ElseIf InvSroNo = 2 Then
            SalesmanListStr = SqlStr & " UNION " & SmancomStr & " Order By Name"
            PartyListStr = PartyCommStr & " UNION " & ItRefNoStr & " Order By Name"

        ElseIf InvSroNo = 3 Then
            SalesmanListStr = PartyStr & " UNION " & SmancomStr & " Order By Name"
            PartyListStr = InvoiceModeStr & " UNION " & ItRefNoStr & " Order By Name"

        End If

        ' The four grids are cleared before the dialog is reused, so option ticks from the first
        ' step cannot be read as selections in the second.
        SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Clear()

        PartyrefbyTmpStr = "SELECT SALESMAN,CODE"
        SmancomStrRefBy = "SELECT PARTY,CODE"
        ' Only account groups that have at least one row in the commission table are offered.
        InvoiceModeStr = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount " + "INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        SmancomStrRefByTmp = "SELECT GROUP,GROUP NO"
        CommBaseAGrp = "3000,1000"
        CommTypeASel = "1,1"

        CaptionStr = "Select SalesMan Party Wise Report"

        ' The second dialog fills MSHFlexGrid1 with names and codes, MSHFlexGrid2 with customers
        ' and MSHFlexGrid3 with groups. Its text box now holds the deduction percentage, which is
        ' read after the grids.
        SK_ModCusparty.Sk_LoadCusparty(SalesmanListStr, 0, PartyrefbyTmpStr, "3000,1000", "1,1", 1, bk, 0, "TDS DEDUCTION %", "", PartyListStr, 0, PartyReferByStr, "3000,1000", "1,1", 1, bk, InvoiceModeStr, 0, SmancomStrRefByTmp, CommBaseAGrp, CommTypeASel, 1, bk, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CaptionStr, "", "", False)
        If (SK_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True) Then
            bk.Close()
            Exit Function
        End If

        cntr = 0

        ' A grid with only its header row has nothing to choose from, so the run stops.
        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            bk.Close()
            Exit Function
        End If



        ' Column 2 is the name and column 3 the code. Names are quoted with inner quotes doubled,
        ' and codes are left bare for a numeric IN list. For example, ticking A'ONE (code 12) and
        ' RAM (code 15) gives XStr1 'A''ONE','RAM' and XStr11 12,15.
        For wxc = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 1) = 1 Then
                If XStr1 = "" Then
                    XStr1 = "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 2), "'", "''") & "'"
                Else
                    XStr1 = XStr1 & "," & "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 2), "'", "''") & "'"
                End If

                'salesman code numbers
                If XStr11 = "" Then
                    XStr11 = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 3)
                Else
                    XStr11 = XStr11 & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 3)
                End If

                cntr1 = cntr1 + 1
                cntr = cntr + 1

            End If
        Next wxc


        ' When nothing was ticked, every listed row is taken, so an empty selection means all of
        ' them.
        If cntr = 0 Then
            For wxc = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If XStr1 = "" Then
                    XStr1 = "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 2), "'", "''") & "'"
                Else
                    XStr1 = XStr1 & "," & "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 2), "'", "''") & "'"
                End If

                If XStr11 = "" Then
                    XStr11 = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 3)
                Else
                    XStr11 = XStr11 & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 3)
                End If

                cntr1 = cntr1 + 1

            Next wxc
        End If

        cntr = 0

        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            bk.Close()
            Exit Function
        End If

        ' Only customer names are collected, since the bill query filters customers on
        ' party.pNAME.
        For wxc = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(wxc, 1) = 1 Then
                If XStr = "" Then
                    XStr = "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(wxc, 2), "'", "''") & "'"

                Else
                    XStr = XStr & "," & "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(wxc, 2), "'", "''") & "'"
                End If

                cntr1 = cntr1 + 1
                cntr = cntr + 1

            End If
        Next wxc


        ' As with the first grid, an empty selection here takes all customers.
        If cntr = 0 Then
            For wxc = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If XStr = "" Then
                    XStr = "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(wxc, 2), "'", "''") & "'"

                Else
                    XStr = XStr & "," & "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(wxc, 2), "'", "''") & "'"

                End If

                cntr1 = cntr1 + 1
            Next wxc
        End If

        cntr = 0

        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            bk.Close()
            Exit Function
        End If

        ' Groups are collected by their code in column 3, unquoted. They are not used in the bill
        ' query but are passed to the report.
        For wxc = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(wxc, 1) = 1 Then
                If XStr2 = "" Then
                    XStr2 = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(wxc, 3)
                Else
                    XStr2 = XStr2 & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(wxc, 3)
                End If

                cntr1 = cntr1 + 1
                cntr = cntr + 1

            End If
        Next wxc


        ' As with the other grids, no ticks means every group is included.
        If cntr = 0 Then
            For wxc = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If XStr2 = "" Then
                    XStr2 = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(wxc, 3)
                Else
                    XStr2 = XStr2 & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(wxc, 3)
                End If

                cntr1 = cntr1 + 1
            Next wxc
        End If

        If XStr1 = "" Then
            bk.Close()
            Exit Function
        End If

        ' This must be read before the grids are cleared and the form is reused for bills, because
        ' the same text box is overwritten by the next dialog.
        PercentStr = Val(SK_ModCusparty.SK_FrmCusparty.Text1.Text)

        SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Clear()

        ' The bill query combines three filters: customer names from XStr, the date range, and the
        ' codes in XStr11. For salesman commission the codes match the salesman field; for party
        ' commission they match the invoice party code.
        If CStr21 = "SALESMAN COMMISSION" Then

            If RelUse = 2 Then

                ' Joining the detail lines means an invoice with several matching lines can be
                ' returned more than once.
                If InvSroNo = 1 Then
                    SqlStr = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname " + "FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)" + "left join party on sale.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND SALE.INVDATE between # " + strO + "# and # " + strO1 + "# AND saleDETAIL.salespersonNO IN (" + XStr11 + ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"

                ElseIf InvSroNo = 2 Then
                    SqlStr = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME " + "FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)" + "left join party on TRANSFEROUT.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND TRANSFEROUT.INVDATE between # " + strO + "# and # " + strO1 + "# AND TRANSFEROUTDETAIL.salespersonNO IN (" + XStr11 + ") ORDER BY TRANSFEROUT.CSNO,TRANSFEROUT.INVNO"

                Else
                    'ordering bills by type, then series and bill no
                    SqlStr = "Select INVNO,CSNO,SERIESNAME,TYPE from(" + "SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname " + "FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)" + "left join party on sale.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND SALE.INVDATE between # " + strO + "# and # " + strO1 + "# AND saleDETAIL.salespersonNO IN (" + XStr11 + ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO" + " UNION " + "SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME " + "FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)" + "left join party on TRANSFEROUT.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND TRANSFEROUT.INVDATE between # " + strO + "# and # " + strO1 + "# AND TRANSFEROUTDETAIL.salespersonNO IN (" + XStr11 + ")) ORDER BY " + "type,seriesname,CSNO,INVNO"

                End If
            Else

                If InvSroNo = 1 Then
                    ' Blank or null series names sort as 'A', so unnamed series fall among the
                    ' earliest series before ordering by CSNO and invoice number.
                    SqlStr = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname " + "FROM salE left join party on sale.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND SALE.INVDATE between # " + strO + "# and # " + strO1 + "# AND sale.salespersonNO IN (" + XStr11 + ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"

                ElseIf InvSroNo = 2 Then
                    SqlStr = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME " + "FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND TRANSFEROUT.INVDATE between # " + strO + "# and # " + strO1 + "# AND TRANSFEROUT.salespersonNO IN (" + XStr11 + ") ORDER BY TRANSFEROUT.CSNO,INVNO"

                Else

                    SqlStr = "Select INVNO,CSNO,SERIESNAME,TYPE from(" + "SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname " + "FROM salE left join party on sale.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND SALE.INVDATE between # " + strO + "# and # " + strO1 + "# AND sale.salespersonNO IN (" + XStr11 + ") ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO" + " UNION " + "SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME " + "FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND TRANSFEROUT.INVDATE between # " + strO + "# and # " + strO1 + "# AND TRANSFEROUT.salespersonNO IN (" + XStr11 + ")) ORDER BY type,seriesname,CSNO,INVNO"

                End If
            End If
        Else

            ' The party-commission bill queries have the same three shapes, with the code filter
            ' on the invoice PCODE instead of the salesman.
            If InvSroNo = 1 Then
                SqlStr = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname " + "FROM salE left join party on sale.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND SALE.INVDATE between # " + strO + "# and # " + strO1 + "# AND sale.PCODE IN (" + XStr11 + ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,INVNO"

            ElseIf InvSroNo = 2 Then
                SqlStr = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME " + "FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND TRANSFEROUT.INVDATE between # " + strO + "# and # " + strO1 + "# AND TRANSFEROUT.PCODE IN (" + XStr11 + ") ORDER BY TRANSFEROUT.CSNO,INVNO"

            Else
                'ordering bills by type, then series and bill no
                SqlStr = "Select INVNO,CSNO,SERIESNAME,TYPE from(" + "SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname " + "FROM salE left join party on sale.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND SALE.INVDATE between # " + strO + "# and # " + strO1 + "# AND sale.PCODE IN (" + XStr11 + ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO" + " UNION " + "SELECT 'B' as type,transferout.invno AS INVNO,TRANSFEROUT.CSNO,'' as SERIESNAME " + "FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode " + "WHERE party.pNAME IN(" + XStr + ") AND TRANSFEROUT.INVDATE between # " + strO + "# and # " + strO1 + "# AND TRANSFEROUT.PCODE IN (" + XStr11 + ")) ORDER BY type,seriesname,CSNO,INVNO"

            End If
        End If

        CaptionStr = "Select Bill Wise Report"

        ' The third dialog uses only its first list, which holds the bills from the query above.
        SK_ModCusparty.Sk_LoadCusparty(SqlStr, 0, "SELECT BILL NO", "3000", "1", 1, bk, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CaptionStr, "", "", False)

        If (SK_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True) Then
            bk.Close()
            Exit Function
        End If
        cntr = 0

        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            bk.Close()
            Exit Function
        End If

        ' Selected invoice numbers are quoted as text, and an empty selection again takes every
        ' listed bill.
        For wxc = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 1) = 1 Then
                If XStr3 = "" Then
                    XStr3 = "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 2), "'", "''") & "'"
                Else
                    XStr3 = XStr3 & "," & "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 2), "'", "''") & "'"
                End If

                cntr1 = cntr1 + 1
                cntr = cntr + 1

            End If
        Next wxc


        If cntr = 0 Then
            For wxc = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If XStr3 = "" Then
                    XStr3 = "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 2), "'", "''") & "'"
                Else
                    XStr3 = XStr3 & "," & "'" & Replace(SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(wxc, 2), "'", "''") & "'"
                End If

                cntr1 = cntr1 + 1
            Next wxc
        End If

        ' The form is closed only after all three dialogs have been read, because every selection
        ' above comes from its grids.
        SK_ModCusparty.SK_FrmCusparty.Close()
        ' DispStack is passed ByVal, so the new depth reaches the caller only through retval11.
        ' DispRecord is an array, so these writes land in the caller's array, which must already
        ' have a row DispStack+1 and at least 20 columns.
        DispStack = DispStack + 1

        ' The row tag is built by appending 5 to the text, which gives COMMISSION REPORT|PMS|5.
        DispRecord(DispStack, 0) = "COMMISSION REPORT|PMS|" & 5

        ' Columns 1 to 19 hold the same values, in the same order, as the first nineteen arguments
        ' of the report call below. Numbers and dates are stored as text, so InvSroNo 3 is kept as
        ' "3".
        DispRecord(DispStack, 1) = myform

        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strO
        DispRecord(DispStack, 4) = strO1
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)

        DispRecord(DispStack, 7) = CStr(InvSroNo)

        DispRecord(DispStack, 8) = CStr(CheckCI)
        DispRecord(DispStack, 9) = CStr2
        DispRecord(DispStack, 10) = CStr21
        DispRecord(DispStack, 11) = CStr(SSSStr)

        DispRecord(DispStack, 12) = XStr1

        DispRecord(DispStack, 13) = XStr
        DispRecord(DispStack, 14) = PercentStr
        DispRecord(DispStack, 15) = XStr3
        DispRecord(DispStack, 16) = CStr(CheckLI)

        DispRecord(DispStack, 17) = CStr(RelUse)

        DispRecord(DispStack, 18) = XStr2

        DispRecord(DispStack, 19) = ChkTrans

        ' The report routine receives the final selections directly, not through DispRecord, along
        ' with the operator and report menu details.
        SK_SalesCoMMissionCompGroupWise_WorkingCopyChangedForMultiYear_17092020(myform, constring, strO, strO1, cdt1, cdt2, InvSroNo, CheckCI, CStr2, CStr21, SSSStr, XStr1, XStr, PercentStr, XStr3, CheckLI, RelUse, XStr2, ChkTrans, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is shared, so it is cleared before it is refilled. It ends with two entries
        ' pairing the labels "1" and "2" with the new depth and the array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' The connection is closed here on the successful path, and before each early exit.
        bk.Close()

        Return retval11

    End Function

End Class
