' Two report entry points share one pattern: open an ADO connection on the given string, clear the
' target form's grid, settle the report period in the class-level cdt1/cdt2 fields, then gather
' choices through SK_FrmCusparty dialogs filled by Sk_LoadCusparty. The period comes from the
' parameters, from the company table's yearfrom/yearto, or from the reporting-date dialog. The HSN
' bill copy entry turns the sale/transfer-out ticks into an invoice type, pushes the request onto
' the caller's display stack and runs RG_HSNBillCopyDateWise. The debit-note register entry asks
' twice, first for scope and return sources, then for parties, products and grouping, and
' dispatches to one of four register routines before showing the form. Each dialog's grids are
' read before SK_FrmCusparty is closed.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices
Imports ADODB
Imports System.Collections.Specialized
Partial Public Class EvneVex

    ''' <summary>
    ''' Settles the period, asks which invoice kinds to include, records the request on the display
    ''' stack and runs the HSN bill copy report; returns a dictionary with key "1" holding the new
    ''' stack depth and key "2" holding the record array.
    ''' </summary>
    Function RG_HSNBillCopyDateWise_Main(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Object, ByVal cddt1 As Object, ByVal cddt2 As Object, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As Object) As Object
        ' Under On Error Resume Next a failing statement is skipped and execution goes on, so a
        ' failed open or query does not stop the function.
        On Error Resume Next

        Dim l_ErrorLog As New clsPmsErrorLog
        Dim lastoperator As String
        Dim cn As New ADODB.Connection
        Dim rs1 As ADODB.Recordset
        Dim i As Integer
        Dim retval As ListDictionary
        Dim STRING1, c1, c2 As String
        Dim cstring As String
        Dim rel_year As Object
        Dim majorno, text0, text1 As String
        Dim InvoiceType As Integer

        cn.Open(constring)

        ' Clearing rows, columns and captions first keeps output of an earlier report off the form
        ' if this call exits early.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        ' cdt1 and cdt2 are class-level fields, not locals, so the values settled here are visible
        ' to other members of the class.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then

            Dim Txt0 As String
            rs1 = New ADODB.Recordset
            STRING1 = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(STRING1, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' CDate("12:00:00 AM") is midnight with no date part, the same value as an unassigned
            ' Date, so this test treats an unset bound like a missing one.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                ' With no usable bounds, the period defaults to the yearfrom/yearto of the first
                ' company row read.
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                Txt0 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs1.Close()

            ' On this path the reporting-date dialog is always shown, even when both bounds were
            ' valid; Cancel ends the function before any selection dialog opens.
            rel_year = SK_ModGlobal.Sk_CallDateDialog(constring, 0) 'call reporting date dialog

            If rel_year = DateButtonClick.CancelButton Then
                Exit Function
            End If
        Else
            ' When universal report dates are in use, the dialog only appears if a bound is
            ' missing or unset.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                rel_year = SK_ModGlobal.Sk_CallDateDialog(constring, 0) 'call reporting date dialog
                If rel_year = DateButtonClick.CancelButton Then
                    Exit Function
                End If
            End If
        End If

        Dim cdt1txt, cdt2txt As String

        ' Month-first text forms of the bounds are kept alongside the Date values; both are stored
        ' in the stack record and passed to the report.
        cdt1txt = Format(cdt1, "MM/dd/yyyy")
        cdt2txt = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' The option list after "|SL|" fills the selection grid; rows 1 and 2 of that grid are
        ' read back below.
        STRING1 = "|SL|SALE, TRANSFEROUT"
        c1 = "SELECT TYPE"
        c2 = "4000"

        majorno = "1"
        text0 = "Invoice Type Selection"

        Sk_LoadCusparty(STRING1, 1, c1, c2, majorno, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, text0, "", "", False)


        ' A rejected dialog ends the function with no report and no stack entry.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

            Exit Function
        End If

        ' A grid with one row holds only its header, so there is nothing to read.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If

        ' Column 1 holds 1 for a ticked row. Both rows ticked gives 3, only row 1 gives 1, only
        ' row 2 gives 2; with neither ticked InvoiceType keeps its default of 0.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            InvoiceType = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                InvoiceType = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    InvoiceType = 2
                End If
            End If
        End If

        SK_FrmCusparty.Close()
        cn.Close()

        ' DispStack is passed ByVal, so the incremented depth reaches the caller only through the
        ' returned dictionary. The new row stores a tag, the form, the connection string, both
        ' text dates, both dates via CStr and the invoice type.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "HSN BILL COPY|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt1txt
        DispRecord(DispStack, 4) = cdt2txt
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(InvoiceType)
        Call RG_HSNBillCopyDateWise(myform, constring, cdt1txt, cdt2txt, cdt1, cdt2, InvoiceType, LoginOperator)

        ' retval11 is a class-level dictionary reused by each call, so clearing it replaces
        ' whatever an earlier call returned.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return (retval11)

    End Function

    ''' <summary>
    ''' Settles the period, asks for company- or supplier-wise scope and which return sources to
    ''' add, then for the parties, products and grouping, and runs the matching product-wise
    ''' debit-note register before showing the form.
    ''' </summary>
    Function AS_ProductWiseDebitNoteRegister_090311_MAIN_G140318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                                                 ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim TRANSFERIN As String
        Dim RS_TABLE As ADODB.Recordset
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        myform.mshflexgrid1.Rows = 0

        myform.mshflexgrid1.set_Cols(0)
        Dim retval As ListDictionary
        Dim shift5 As Boolean
        Dim shift4 As Boolean
        Dim shift4p As Boolean
        Dim STRING1, c1, c2, majorno, TMPD_TAB As String
        Dim cdt1txt, cdt2txt As Object
        Dim textA1, c6, d6 As String
        Dim dlgbox As Object

        Dim choice As Object
        Dim passstring As Object
        Dim UFD As Object
        Dim Newstring0 As Object

        Dim constring1 As Object

        Dim globvar As Object

        Dim cdt1_2 As Object
        Dim cdt2_2 As Object
        Dim Where1 As Object
        Dim Where2 As Object
        Dim Where3 As Object

        Dim rs1 As ADODB.Recordset
        Dim CDT1txt1, CDT2txt1, CDT1txt2, CDT2txt2, c7, c8, text5, text5p, momcode, UserFiltercompany As Object
        Dim sum1, sum2, sum3p, sum4, sum5, sum6, pno1, text5p1 As Object
        Dim text2, text3, text4, sum7, sum8, sum9 As Object
        Dim text0, text1, sum0, sum3 As String
        Dim MultiFlag As Object
        Dim UseTransferIN As Boolean
        Dim UseTransferInX As Boolean
        Dim transfer As Boolean
        Dim TransferType As String
        Dim myform1 As Object
        myform1 = myform

        ' Same period settlement as the HSN entry, except that the dialog's return value is not
        ' checked, so choosing Cancel does not end this function.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rs1 = New ADODB.Recordset
            STRING1 = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(STRING1, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                ' The company's year start is also kept in the class-level field h_cdt1.
                h_cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            SK_ModGlobal.Sk_CallDateDialog(constring, 0) 'call reporting date dialog
        Else
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                SK_ModGlobal.Sk_CallDateDialog(constring, 0) 'call reporting date dialog
            End If
        End If

        cdt1txt = Format(cdt1, "MM/dd/yyyy")
        cdt2txt = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        If IsDate(cdt1) = False Then

            Exit Function
        End If

        If IsDate(cdt2) = False Then

            Exit Function
        End If

        Dim FrmDebitNote As Boolean
        Dim FrmTinDebitNote As Boolean
        Dim FrmPinDebitNote As Boolean

        Dim tmpCheckKey As String
        Dim WindowSaleReturn As String
        Dim WindowBreakage As String
        Dim WindowExpired As String
        Dim ProductMajorNo As String
        Dim OrderStr As String


        ProductMajorNo = "1"

        ' First dialog: row 1 company wise, row 2 supplier wise, with a second option window for
        ' the extra return sources.
        STRING1 = "|SL|COMPANY WISE,SUPPLIER WISE"
        c1 = ""
        c2 = "3500"
        majorno = "1"
        WindowSaleReturn = "INCLUDE PURCHASE RETURN,INCLUDE TIN RETURN"
        WindowBreakage = ""
        WindowExpired = "3500"

        Sk_LoadCusparty(STRING1, 1, c1, c2, majorno, 2, cn, 0, "", "", WindowSaleReturn, 1, WindowBreakage, WindowExpired, ProductMajorNo, 1, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        FrmDebitNote = True
        FrmTinDebitNote = False
        FrmPinDebitNote = False

        ' A tick on row 2 makes the register supplier wise; if both rows are ticked, supplier wise
        ' wins.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            FrmDebitNote = False
        Else
            FrmDebitNote = True

        End If
        ' Row 1 of the second grid adds purchase-based unions to the lists built below; row 2 adds
        ' transferin-based ones.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            FrmTinDebitNote = True
        Else
            FrmTinDebitNote = False
        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            FrmPinDebitNote = True
        Else
            FrmPinDebitNote = False
        End If

        tmpCheckKey = ""
        If FrmDebitNote = False Then
            tmpCheckKey = "Supp"
        Else
            tmpCheckKey = "Comp"
        End If
        If tmpCheckKey = "" Then
            Exit Function
        End If

        SK_FrmCusparty.Close()

        ' Company wise lists every party with accounttype 2 and every product, with no date
        ' filter.
        If FrmDebitNote = True Then
            STRING1 = "Select pname, pcode From party where accounttype=2 Order By pname"
            c1 = "COMPANY NAME,COMPANY CODE"
            c2 = "3600"
            majorno = "1,1"

            WindowSaleReturn = "select pname,pno1,company from product order by pname"
            WindowBreakage = "PRODUCT NAME,PRODUCT NO"
            WindowExpired = "3600"
            ProductMajorNo = "1,1,1"
        Else

            Dim textDN As String
            ' Supplier wise lists only parties with a debit note dated in the period; dates go
            ' into the SQL as #-delimited month-first literals.
            textDN = "SELECT DISTINCT party.pname,debit.pcode FROM (debit LEFT OUTER JOIN party ON debit.pcode = party.pcode) " & _
                    "WHERE debit.creditdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# ORDER BY party.pname"

            If FrmTinDebitNote = True Then
                textDN = textDN & vbCrLf & " Union  SELECT DISTINCT party_1.pname,purchase.pcode FROM (purchase LEFT OUTER JOIN party party_1 ON purchase.pcode = party_1.pcode) " & _
                    "WHERE purchase.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# ORDER BY party.pname"
            End If

            If FrmPinDebitNote = True Then
                textDN = textDN & vbCrLf & " Union  SELECT DISTINCT party_2.pname,transferin.pcode FROM (transferin LEFT OUTER JOIN party party_2 ON transferin.pcode = party_2.pcode) " & _
                "WHERE transferin.invdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# ORDER BY party.pname"
            End If

            Dim DriveStr As String
            DriveStr = ""
            ' The outer DISTINCT gives a party found in more than one source a single row.
            DriveStr = "Select distinct Pname, Pcode from (" & textDN & ") order by pname"

            STRING1 = DriveStr
            c1 = "SUPPLIER NAME,SUPPLIER CODE"
            c2 = "3600"
            majorno = "1,1"
            Dim text3B As String
            ' Products come from debit-note detail lines in the period, each row carrying the
            ' party code from the note header.
            text3B = "SELECT DISTINCT product.pname, debitdetail.pno1, debit.pcode FROM ((debit LEFT OUTER JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT OUTER JOIN product ON debitdetail.pno1 = product.pno1) " & _
                "WHERE (debit.creditdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#)"

            If FrmTinDebitNote = True Then
                ' Purchase return lines join on purchase.sno = creditno and filter on
                ' purchase.sdate, not the invdate used in the party list.
                text3B = text3B & vbCrLf & " Union SELECT DISTINCT product_1.pname, PurReturnDetail.pno1, Purchase.Pcode FROM  ((purchase INNER JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT OUTER JOIN product product_1 ON PurReturnDetail.pno1 = product_1.pno1) " & _
                "WHERE (purchase.sdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#)"
            End If
            If FrmPinDebitNote = True Then
                text3B = text3B & vbCrLf & " Union SELECT DISTINCT product_2.pname, TinReturnDetail.pno1, TransferIn.Pcode FROM ((transferin INNER JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) INNER JOIN product product_2 ON TinReturnDetail.pno1 = product_2.pno1) " & _
                "WHERE (transferin.sdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#) ORDER BY product.pname"
            End If

            WindowSaleReturn = text3B
            WindowBreakage = "PRODUCT NAME,PRODUCT NO"
            WindowExpired = "3600"
            ProductMajorNo = "1,1,1"
        End If


        ' Option labels and settings for the second dialog; sum3 is assigned twice and ends as
        ' "1".
        c6 = "PURCHASE RETURN,BREKAGE,EXPIRED"
        text1 = ""
        sum3p = "3500"
        sum3 = "2"
        textA1 = "GROUP BY INVOICE"
        text0 = ""
        sum0 = "3500"
        sum3 = "1"

        Sk_LoadCusparty(STRING1, 0, c1, c2, majorno, 1, cn, 0, "", "Only Price Difference", WindowSaleReturn, 0, WindowBreakage, WindowExpired, ProductMajorNo, 1, cn, c6, 1, text1, sum3p, sum3, 1, cn, textA1, 1, text0, sum0, dlgbox, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then

            cn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        ' A tick on row 1 of the fourth grid selects the invoice-grouped routines.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            UseTransferInX = True
        Else
            UseTransferInX = False

        End If

        ' Scope and grouping pick one of four routines. Company wise without grouping runs the
        ' first, and supplier wise with grouping runs the last; each gets both return-source
        ' flags.
        If UseTransferInX = False Then
            If FrmDebitNote = True Then
                AS_ProductWiseDebitNoteRegister_WithoutINVGroup_100311_G140318(myform, constring, FrmTinDebitNote, FrmPinDebitNote, True)
            Else
                AS_ProductWiseDebitNoteRegisterSuppWise_WithoutINVGroup_120311_G140318(myform, constring, FrmTinDebitNote, FrmPinDebitNote, True)
            End If
        Else
            If FrmDebitNote = True Then
                AS_ProductWiseDebitNoteRegister_INVGroup_100311_G140318(myform, constring, FrmTinDebitNote, FrmPinDebitNote, True)
            Else
                AS_ProductWiseDebitNoteRegisterSuppWise_INVGroup_110311_G140318(myform, constring, FrmTinDebitNote, FrmPinDebitNote, True)
            End If
        End If

        ' The selection dialog is closed only after the report routine has run, and the form is
        ' then shown with its results.
        SK_FrmCusparty.Close()

        myform1.Show()

        ' The connection is closed only if it is still open, because the report routines run
        ' between the earlier closes and this point.
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cn.Close()
        End If
        myform1 = Nothing
    End Function

End Class
