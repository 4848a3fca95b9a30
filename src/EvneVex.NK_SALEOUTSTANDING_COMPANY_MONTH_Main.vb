' Gathers the date range and selections for a company-wise sale outstanding report, then runs it.
' The range comes from the caller's dates, from the company table's financial year, or from the
' shared date dialog. Companies with unpaid sale or transfer-out invoices in that range are then
' listed on the shared selection form, whose grids are read back for a print type, company codes
' and two flags. Those values are pushed as one row of the caller's display stack, passed to
' NK_SALEOUTSTANDING_COMPANY_MONTH, and returned with the new stack depth. A dialog result of 5, a
' checked reject box, an empty company grid or an empty code list closes the connection and ends
' the function early.
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    Public Function NK_SALEOUTSTANDING_COMPANY_MONTH_Main(ByVal myform As Object _
                                             , ByVal constring As String _
                                             , ByVal UseReportDateUniv As Boolean _
                                             , ByVal cddt1 As Date _
                                             , ByVal cddt2 As Date _
                                             , ByVal DispStack As Integer _
                                             , ByVal DispRecord(,) As Object _
                                             , ByVal LoginOperator As String _
                                             , Optional ByVal RptMenuPath As String = "" _
                                             , Optional ByVal RptLegend As String = "" _
                                             , Optional ByVal LetterFormat As Integer = 0) As Object

        ' Every runtime error is ignored and execution moves on to the next statement, so a failed
        ' open or query leaves later values at their defaults instead of stopping the function.
        On Error Resume Next

        Dim dbsub As New clsPmsErrorLog
        Dim connsub As New ADODB.Connection
        connsub.Open(constring)

        ' cdt1 and cdt2 are class-level fields shared with the date dialog and the report; they
        ' start from the caller's dates and may be replaced below.
        cdt1 = cddt1
        cdt2 = cddt2

        ' Set only when the range is taken from the company year; otherwise it keeps the default
        ' Date value when it is stored on the stack and passed to the report.
        Dim xdt1 As Date

        '####################################################'USE REPORT DATE MODULE
        If UseReportDateUniv = False Then        '====================================
            Dim rs1 As New ADODB.Recordset
            Dim sql As String

            '===================================================================
            sql = "SELECT yearfrom, yearto,prefix From company"
            ' The first row of company supplies the financial year bounds used when no usable
            ' range was given.
            rs1.Open(sql, connsub, ADODB.CursorTypeEnum.adOpenStatic)

            '################################################################
            'calculate yearfrom,yearto
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then


                ' A Date that equals "12:00:00 AM" is the default, unset value, so if either bound
                ' is missing, both bounds fall back to the company year.
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)

                xdt1 = rs1.Fields("yearfrom").Value

                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            ' After the company row is released, this branch always shows the date dialog; a
            ' result of 5 closes the connection and exits, so the function returns Nothing.
            rs1.Close()

            '####################################################
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then connsub.Close() : Exit Function
            '########################################################
        Else                         '###########################################################################

            '################ USE REPORT DATE UNIVERSAL ###########################################################
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then


                ' With the universal report date, the dialog appears only when a bound is unset;
                ' dates supplied by the caller skip it.
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    connsub.Close()
                    Exit Function

                End If


            End If
            '################################################################################################################
        End If         '############################################################################################


        Dim FDate As String
        Dim gdEnd As String

        Dim ctrl1 As String

        ' This month-first text sits between # marks in the SQL below, so the MM/dd/yyyy format
        ' must match what those date literals expect.
        FDate = Format(cdt1, ("MM/dd/yyyy"))
        gdEnd = Format(cdt2, ("MM/dd/yyyy"))

        cddt1 = cdt1
        cddt2 = cdt2

        '################################################################################
        'Call Cusparty Form                             '===========================================================================
        ctrl1 = "|SL|SALE, TRANSFEROUT"

        Dim SqlPur As String

        ' Lists each distinct company, meaning a party of account type 2 that is some product's
        ' company, having at least one sale in the range whose gross exceeds the amount paid. The
        ' union adds the same for transfer-outs, keeps a company found in both only once, and
        ' sorts the combined list by name.
        SqlPur = "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE" _
        & " FROM ((sale INNER JOIN saledetail ON sale.invno=saledetail.invno)INNER JOIN product ON product.pno1=saledetail.pno1)INNER JOIN party ON party.pcode=product.company WHERE party.accounttype=2 AND SALE.invdate between # " & FDate & "# and # " & gdEnd & "# AND SALE.GROSS > SALE.PAID"
        SqlPur = SqlPur & " union SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE" _
        & " FROM ((transferout INNER JOIN transferoutdetail ON transferout.invno=transferoutdetail.invno)INNER JOIN product ON product.pno1=transferoutdetail.pno1)INNER JOIN party ON party.pcode=product.company WHERE party.accounttype=2 AND transferout.invdate between # " & FDate & "# and # " & gdEnd & "# AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID ORDER BY pname"


        Dim CRHeading1 As String

        CRHeading1 = "INCLUDE CREDIT, INCLUDE DETAIL"

        Dim SQLRejection As String
        Dim SQLPartyName As String
        Dim CRHeading As String
        Dim RejectionAlign As String
        Dim PartyAlign As String
        Dim CRAlign As String
        Dim RejectionWidth As String
        Dim PartyWidth As String
        Dim CRWidth As String


        ' Headings, alignments and widths are comma lists matched by position; for example,
        ' PartyWidth gives the name column 5000 and the code column 1000.
        SQLRejection = "SELECT TYPE"
        SQLPartyName = "PARTY NAME, PCODE"
        CRHeading = "SELECT TYPE"
        RejectionAlign = "1"
        PartyAlign = "1,1"
        CRAlign = "1"
        RejectionWidth = "3000"
        PartyWidth = "5000,1000"
        CRWidth = "3000"
        Dim strHeading As String

        strHeading = "Select Invoice Type / Party Wise Report"

        ' Fills and shows the shared selection form from these queries on the open connection; the
        ' grids read below hold what the user chose there.
        Sk_ModCusparty.Sk_LoadCusparty(ctrl1, 1 _
        , SQLRejection, RejectionWidth, RejectionAlign, 1 _
        , connsub, 0 _
        , "", "" _
        , SqlPur, 0 _
        , SQLPartyName, PartyWidth, PartyAlign, 1 _
        , connsub, CRHeading1, 1 _
        , CRHeading, CRWidth, CRAlign, 1 _
        , connsub, "", 0, "" _
        , "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strHeading _
        , "", "", False _
        )

        '###################################################################    

        Dim distcode As String
        Dim i As Object, j As Object

        Dim CurCount As Integer

        Dim DefPrint As Integer


        ' A checked reject box ends the function and returns nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            If connsub.State = ADODB.ObjectStateEnum.adStateOpen Then connsub.Close()
            Exit Function
        Else        '######################################################################################
            'Get CallClass.Cusparty.ModCusparty Selected Data 

            '--- extract DefPrint

            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                ' Column 1 of grid rows 1 and 2 holds 0 or 1. Both set or both clear gives 3, only
                ' row 1 gives 1, and only row 2 gives 2.
                DefPrint = 3

            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then DefPrint = 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then DefPrint = 2
            End If
            '--- extract party code is done by checking flexgrid2 col 1

            '==============================================           
            Dim SelectiveCount As Integer

            CurCount = 0

            ' Rows = 1 means the grid has only its header row, so no company was listed.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then connsub.Close() : Exit Function

            ' Column 3 holds the company code, and checked rows build a comma list; for example,
            ' rows 1 and 3 checked with codes 12 and 40 give "12,40".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If distcode = "" Then
                        distcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        distcode = distcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    SelectiveCount = SelectiveCount + 1
                    CurCount = CurCount + 1
                End If

            Next i

            ' With nothing checked, every listed company is included instead.
            If CurCount = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If distcode = "" Then
                        distcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)

                    Else
                        distcode = distcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)

                    End If
                    SelectiveCount = SelectiveCount + 1

                Next j

            End If


            If distcode = "" Then connsub.Close() : Exit Function


            ''############################################################################################################################################
            Dim Offer As Integer
            Dim Payment As Integer

            ' Column 1 of rows 1 and 2 in the third grid becomes the 0/1 Offer and Payment flags.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = "1" Then
                Offer = 1

            Else
                Offer = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = "1" Then
                Payment = 1
            Else
                Payment = 0

            End If

            ''==========================================================

            If connsub.State = ADODB.ObjectStateEnum.adStateOpen Then connsub.Close()
            ' DispStack is passed by value, so the new depth reaches the caller only through the
            ' returned object, while DispRecord, an array, is changed in place.
            DispStack = DispStack + 1

            ' Columns 1 to 11 hold the values the report call below receives, in the same order,
            ' with the dates and flags stored as text.
            DispRecord(DispStack, 0) = "SALE OUTSTANDING REPORT|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = FDate
            DispRecord(DispStack, 4) = gdEnd
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(DefPrint)
            DispRecord(DispStack, 8) = distcode
            DispRecord(DispStack, 9) = CStr(Offer)
            DispRecord(DispStack, 10) = CStr(Payment)
            DispRecord(DispStack, 11) = CStr(xdt1)
            ' The connection is already closed at this point, so the report receives only the
            ' connection string.
            Call NK_SALEOUTSTANDING_COMPANY_MONTH(myform, constring, FDate, gdEnd, cdt1, cdt2, DefPrint, distcode, Offer, Payment, xdt1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            ' retval11 is a class-level object that carries the incremented stack depth and the
            ' updated record array back to the caller.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11

        End If


        ' The function's own value is never assigned in this method, so this returns Nothing.
        Return NK_SALEOUTSTANDING_COMPANY_MONTH_Main

    End Function
End Class
