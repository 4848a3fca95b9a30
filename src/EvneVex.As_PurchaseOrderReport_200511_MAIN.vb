' Builds a purchase-order report. The main routine settles a date range in the shared cdt1 and
' cdt2 values, then asks the user for a report type, companies and products through a selection
' dialog. It logs the request on a display stack and hands off to a bill-wise or product-wise
' routine. The two helper functions query purchase or transfer-in data over that same cdt1 to cdt2
' window and read those shared values directly, so the range must be set before they are called.
' Each routine opens its own ADODB connection from the connection string it is given and closes it
' before returning. On Error Resume Next is used throughout, so execution carries on past any
' statement that fails.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns the value of the caller-supplied aggregate expression SumFld for one product code,
    ''' batch and party code, counting only header rows whose DateFld column lies between cdt1 and
    ''' cdt2. Tblname selects the purchase or transfer-in table pair. With any other Tblname the
    ''' query string stays empty, the Open and field reads fail and are skipped, and the result is
    ''' 0.
    ''' </summary>
    Public Function AS_GetDataFromPurchaseTIN_withbat(ByVal PrdCode As Long, ByVal btcno As String, ByVal cCode As Long, ByVal Tblname As String, ByVal SumFld As String, ByVal DateFld As String, ByVal constring As String) As Double
        ' If the query finds no row, or RetVal is DBNull, the assignment to actualvalue fails and
        ' is skipped, so the function returns 0 in those cases.
        On Error Resume Next
        Dim curvarAmt As Double
        Dim DbPath As String
        Dim objerrlog As New clsPmsErrorLog
        Dim Conn As New ADODB.Connection()
        Conn.Open(constring)
        Dim actualvalue As Double = 0
        Dim rsStock As Recordset
        Dim sqlStkctrn As String
        Dim a As Integer
        Dim strsqlStkctrn As String
        Dim strdetail As String = ""
        Dim rgrn As New ADODB.Recordset
        ' SumFld and DateFld are spliced into the SQL unchanged, so they must be valid expressions
        ' for this Access-style syntax. Single quotes in the batch number are doubled so that it
        ' stays inside its string literal. Dates go between # delimiters, month first. The left
        ' join to stock on product and batch lets SumFld refer to stock columns.
        If Tblname = "purchasedetail" Then
            strsqlStkctrn = "SELECT  " & SumFld & " AS RetVal, purchasedetail.pno1,purchasedetail.batchno FROM  (purchase LEFT OUTER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) left join stock on  purchasedetail.pno1=stock.pno1 and purchasedetail.batchno=stock.batchno  WHERE (purchasedetail.pno1 = " & PrdCode & ") AND (purchasedetail.batchno = '" & Replace(btcno, "'", "''") & "') AND (purchase.pcode = " & cCode & ") AND  (purchase." & DateFld & " BETWEEN #" & VB.Format(cdt1, "MM/dd/yyyy") & "# AND #" & VB.Format(cdt2, "MM/dd/yyyy") & "#) GROUP BY purchasedetail.pno1,purchasedetail.batchno"
        ElseIf Tblname = "transferindetail" Then
            If PrdCode = 238 Then
                a = a
            End If
            strsqlStkctrn = "SELECT  " & SumFld & " AS RetVal, transferindetail.pno1,transferindetail.batchno FROM  (transferin LEFT OUTER JOIN transferindetail ON transferin.sno = transferindetail.sno) left join stock on  transferindetail.pno1=stock.pno1 and transferindetail.batchno=stock.batchno  WHERE (transferindetail.pno1 = " & PrdCode & ") AND (transferindetail.batchno = '" & Replace(btcno, "'", "''") & "') AND (transferin.pcode = " & cCode & ") AND  (transferin." & DateFld & " BETWEEN #" & VB.Format(cdt1, "MM/dd/yyyy") & "# AND #" & VB.Format(cdt2, "MM/dd/yyyy") & "#) GROUP BY transferindetail.pno1,transferindetail.batchno"


        End If
        rgrn = Nothing
        rgrn = New ADODB.Recordset
        ' A static cursor is needed because ADO reports RecordCount as -1 for forward-only
        ' cursors, which would make the check below skip the value.
        rgrn.Open(strsqlStkctrn, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rgrn.RecordCount > 0 Then
            ' The query filters to a single product and batch and groups by those same two
            ' columns, so at most one row comes back and field 0 is its RetVal.
            actualvalue = rgrn.Fields(0).Value
        End If
        rgrn.Close()
        ' State 1 is adStateOpen; the check avoids closing a connection that never opened.
        If Conn.State = 1 Then
            Conn.Close()
        End If
        ' The function's own return value is a Double that starts at 0 and so is never DBNull,
        ' which means actualvalue is always copied into it here.
        If IsDBNull(AS_GetDataFromPurchaseTIN_withbat) = False Then
            AS_GetDataFromPurchaseTIN_withbat = actualvalue
        End If
    End Function

    ''' <summary>
    ''' Sums the total column of purchase or transferin headers for one party code, counting only
    ''' rows whose DateFld column lies between cdt1 and cdt2. Grouping by pcode after filtering to
    ''' one pcode yields one row or none. No row, an unrecognised Tblname or a failing query all
    ''' leave the result at 0.
    ''' </summary>
    Public Function AS_GetRequiredAmtForCompany_220511(ByVal cCode As Long, ByVal Tblname As String, ByVal DateFld As String, _
    ByVal constring As String) As Double
        On Error Resume Next
        Dim DbPath As String
        Dim objerrlog As New clsPmsErrorLog
        Dim Conn As New ADODB.Connection()
        Conn.Open(constring)
        Dim Total As Double = 0
        Dim rgrn As New ADODB.Recordset
        Dim strsqlStkctrn As String
        Dim strdetail As String = ""
        If Tblname = "purchase" Then
            strsqlStkctrn = "SELECT  sum(total) AS RetVal from purchase where pcode=" & cCode & " and (" & DateFld & " BETWEEN #" & VB.Format(cdt1, "MM/dd/yyyy") & "# AND #" & VB.Format(cdt2, "MM/dd/yyyy") & "#) GROUP BY pcode"
        ElseIf Tblname = "transferin" Then
            strsqlStkctrn = "SELECT  sum(total) AS RetVal from transferin where pcode=" & cCode & " and (" & DateFld & " BETWEEN #" & VB.Format(cdt1, "MM/dd/yyyy") & "# AND #" & VB.Format(cdt2, "MM/dd/yyyy") & "#) GROUP BY pcode"
        End If
        rgrn = Nothing
        rgrn = New ADODB.Recordset
        ' A static cursor is used so that RecordCount gives a real count rather than -1.
        rgrn.Open(strsqlStkctrn, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rgrn.RecordCount > 0 Then
            Total = rgrn.Fields(0).Value
        End If
        rgrn.Close()
        If Conn.State = 1 Then
            Conn.Close()
        End If
        ' If every matching total is null, the sum is DBNull, the assignment above fails and is
        ' skipped, and 0 is returned.
        AS_GetRequiredAmtForCompany_220511 = Total
    End Function
    ''' <summary>
    ''' Entry point for the purchase-order report. It requires that myform expose mshflexgrid1,
    ''' Label3 and text. DispStack is passed ByVal, so its increment reaches the caller only through
    ''' the returned retval11. DispRecord is an array, which is a reference type, so writes to its
    ''' elements are visible to the caller. Every early exit, and the rejected-dialog path, returns
    ''' Nothing.
    ''' </summary>
    Public Function As_PurchaseOrderReport_200511_MAIN(ByVal myform As Object, ByVal constring As String, _
        ByVal UseReportDateUniv As Object, _
    ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, _
    ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        On Error Resume Next

        Dim objerrlog As New clsPmsErrorLog
        Dim DbPath As String
        Dim conn As New ADODB.Connection()
        conn.Open(constring)
        ' Clears the grid and captions before the report routine refills them, so no rows from an
        ' earlier report remain.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        Dim selcomp As String
        Dim selitem As String
        Dim frmcapt As String
        Dim VEnumName As String
        Dim VEnumName1 As String

        Dim ccval As String
        Dim ccval1 As String
        Dim cval As String
        Dim cval1 As String
        Dim Mstritem As String
        Dim rrate As Double
        Dim asalerate As Double

        Dim Vndcode1 As String
        Dim Vndcode2 As String
        Dim Vndval As String
        Dim Prdval As String
        Dim Vndval1 As String
        Dim Prdval1 As String

        Dim mvnd As Long
        Dim mprd As Long
        Dim Pbool As Boolean
        Dim frm1 As Object
        frm1 = myform
        Dim rgrn1 As ADODB.Recordset
        Dim rgrn2 As ADODB.Recordset
        Dim rst2 As ADODB.Recordset
        Dim sqlcaption As String
        Dim M As Object, a, i, c, j As Integer
        Dim ilctr As Integer
        Dim ires As Integer
        Dim Mint As String
        Dim rptname As String
        Dim mstrFromDate As String
        Dim mstrToDate As String

        Dim caption1 As String
        Dim caption2 As String

        Dim ldefault1 As String
        Dim ldefault2 As String
        Dim ldefault3 As String
        Dim ldefault4 As String
        Dim invtypes As String
        Dim invtypesfld As String
        Dim invCaption As String
        Dim prodcaption As String
        Dim prodList As String
        Dim compcaption As String
        Dim CompList As String
        Dim comptypes As String
        Dim comptypesfld As String

        Dim strquery As String
        Dim brhid As Long
        Dim mcreateby As String
        Dim TDay As Integer
        Dim TMonth As Integer
        Dim TYear As Int32
        Dim strmon As String
        Dim invtypearr() As String
        Dim invcodearr() As String
        Dim invcntarr As Integer
        Dim dtfrom As Date
        Dim dtto As Date
        Dim asgstno1 As String
        Dim asgstno As Boolean
        Dim rgrn As Recordset
        Dim finrpt As Boolean
        Dim addedyr As String = ""
        Dim istock As Boolean
        Dim cylist As String
        Dim newbyte As Byte()

        Dim invdisp As String
        Dim prddisp As String
        Dim custdisp As String = ""

        Dim Frmct As Object
        Dim erflist As String
        Dim Pars As Object
        Dim dtSum As Double
        Dim mvatDelFldName As String

        Dim invtypeno As String
        'load default captions


        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, the company's yearfrom and yearto fill in the range if
        ' either supplied date is missing or equals the default Date value (midnight, shown as
        ' #12:00:00 AM#). Otherwise the supplied dates are kept.
        If UseReportDateUniv = False Then
            rgrn = New ADODB.Recordset
            strquery = "SELECT yearfrom, yearto,prefix From company"
            rgrn.Open(strquery, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then
                cdt1 = CDate(rgrn.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rgrn.Fields("yearto").Value)
                cdt1.AddDays(1)
                dtfrom = CDate(rgrn.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rgrn.Close()

           
            ' In this branch the date dialog is shown even when valid dates were supplied. A
            ' result of 5 closes the connection and ends the report; after any other result the
            ' range is read back from cdt1 and cdt2.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                If conn.State = 1 Then conn.Close()
                Exit Function
            End If
        Else
            ' When UseReportDateUniv is True, the dialog appears only if a date is missing or at
            ' its default value, and a result of 5 again ends the report.
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    If conn.State = 1 Then conn.Close()
                    Exit Function
                End If
            End If
        End If

        mstrFromDate = Format(cdt1, "MM/dd/yyyy")
        mstrToDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then
            Exit Function
        End If
        If IsDate(cdt2) = False Then
            Exit Function
        End If

        ''Types
        rst2 = New ADODB.Recordset
        ' These strings configure the four lists of the selection dialog. invtypes offers two
        ' report types; the code further down treats a tick on the first row as bill-wise and
        ' anything else as product-wise.
        invtypes = "|SL|BILL WISE,PRODUCT WISE"
        invtypesfld = ""
        invCaption = "3600"
        invtypeno = "0"
        ' The company list unions a BLANK entry with code 0, present whenever companyorder has
        ' rows, with each party that has an order dated in the range, sorted by name.
        sqlcaption = "SELECT pname, pcode FROM (SELECT 'BLANK' AS pname, 0 AS pcode From companyorder Union SELECT DISTINCT party.pname, companyorder_1.pcode FROM  (companyorder companyorder_1 INNER JOIN party ON companyorder_1.pcode = party.pcode)  where companyorder_1.[date] between #" & VB.Format(cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(cdt2, "MM/dd/yyyy") & "#) order by pname"
        comptypes = "COMPANY NAME,CODE"
        comptypesfld = "3600"
        compcaption = "0"
        ldefault1 = "GROUP BY COMPANY,BATCHWISE"
        ldefault4 = ""
        ldefault3 = "3600"
        ldefault2 = "0"
        ' The right outer joins keep order lines that have no matching product row, so such
        ' entries show a null product name.
        prodcaption = "SELECT distinct product.pname, companyorderdetail.pno1,product.noofcase FROM ((product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) RIGHT OUTER JOIN companyorder ON companyorderdetail.sno = companyorder.sno)  where companyorder.[date] between #" & VB.Format(cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(cdt2, "MM/dd/yyyy") & "# order by product.pname"
        prodList = "PRODUCTS,CODE,CASES"
        comptypesfld = "3600"
        compcaption = "0"
        frmcapt = "Select Invoice Type / Company / Product Wise"
        ' The dialog's choices are read back afterwards from the grids of SK_FrmCusparty. Column 1
        ' of each grid holds 1 for a ticked row, and row 0 is the header.
        Call Sk_LoadCusparty(invtypes, 1, invtypesfld, invCaption, invtypeno, 2, conn, 0, "", "", sqlcaption, 0, comptypes, comptypesfld, compcaption, 1, conn, prodcaption, 0, prodList, comptypesfld, compcaption, 1, conn, ldefault1, 1, ldefault4, ldefault3, ldefault2, 1, conn, "", 0, 0, 0, 0, 0, 0, 0, False, frmcapt, "", "", False)

        ' A ticked reject box closes the connection and falls through to the end of the function,
        ' returning Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            If conn.State = 1 Then conn.Close()
        Else
            ' A grid with a single row holds only its header, so there is nothing to choose and
            ' the report stops.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                If conn.State = 1 Then conn.Close()
                Exit Function
            End If
            ' A tick on row 1 of the type grid gives ires = 1 (bill-wise); otherwise ires is 2
            ' (product-wise). The string values are converted to Integer on assignment.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                ires = "1"
            Else
                ires = "2"
            End If

            ilctr = 0
            ' Joins the column 3 values of the ticked company rows with commas. If no row is
            ' ticked, every row is taken. For example, ticked rows holding 12 and 40 give "12,40".
            For M = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 1) = 1 Then
                    If VEnumName = "" Then
                        VEnumName = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 3)
                    Else
                        VEnumName = VEnumName & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 3)
                    End If
                    ilctr = 1
                End If
            Next M

            If ilctr = 0 Then
                For M = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If VEnumName = "" Then
                        VEnumName = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 3)
                    Else
                        VEnumName = VEnumName & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 3)
                    End If
                Next M
            End If

            ilctr = 0
            ' Builds the same company selection from column 2, with each value wrapped in single
            ' quotes, for example 'A','B'. As above, every row is used when none is ticked.
            For M = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 1) = 1 Then
                    If VEnumName1 = "" Then
                        VEnumName1 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 2) & "'"
                    Else
                        VEnumName1 = VEnumName1 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 2) & "'"
                    End If
                    ilctr = 1
                End If
            Next M

            If ilctr = 0 Then
                For M = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If VEnumName1 = "" Then
                        VEnumName1 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 2) & "'"
                    Else
                        VEnumName1 = VEnumName1 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(M, 2) & "'"
                    End If
                Next M
            End If

            ilctr = 0
            ' Joins the column 3 values of the ticked product rows, falling back to all rows when
            ' none is ticked.
            For M = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 1) = 1 Then
                    If Prdval = "" Then
                        Prdval = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 3)
                    Else
                        Prdval = Prdval & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 3)
                    End If
                    ilctr = 1
                End If
            Next M

            If ilctr = 0 Then
                For M = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If Prdval = "" Then
                        Prdval = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 3)
                    Else
                        Prdval = Prdval & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 3)
                    End If
                Next M
            End If

            ilctr = 0
            ' Builds the quoted column 2 product list with the same fallback to all rows.
            For M = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 1) = 1 Then
                    If Prdval1 = "" Then
                        Prdval1 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 2) & "'"
                    Else
                        Prdval1 = Prdval1 & ",'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 2) & "'"
                    End If
                    ilctr = 1
                End If
            Next M

            If ilctr = 0 Then
                For M = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If Prdval1 = "" Then
                        Prdval1 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 2) & "'"
                    Else
                        Prdval1 = Prdval1 & ",'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(M, 2) & "'"
                    End If
                Next M
            End If
            ' An empty company list can only come from a grid with no data rows; the report then
            ' ends without a message. An empty product list ends it with a message.
            If VEnumName = "" Then
                If conn.State = 1 Then conn.Close()
                Exit Function

            End If
            If Prdval = "" Then
                MsgBox("Product Not Found...Exiting...!!!", MsgBoxStyle.OkOnly)
                If conn.State = 1 Then conn.Close()
                Exit Function
            End If

            Dim actualammt As Boolean
            Dim valueamt As Boolean

            actualammt = False
            valueamt = False

            ' Rows 1 and 2 of the fourth grid set the two flags passed on below. valueamt decides
            ' which product-wise routine runs.
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                actualammt = True
            Else
                actualammt = False
            End If

            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                valueamt = True
            Else
                valueamt = False
            End If

            ' The connection is closed before handing off because each report routine receives
            ' only the connection string. The request is pushed onto DispRecord at the next stack
            ' slot in eight columns: title tag, form, connection string, company list, product
            ' list, flag text and the two dates. Both branches write identical entries; only the
            ' routine that is called differs.
            If ires = 1 Then
                If conn.State = 1 Then conn.Close()
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "PURCHASE ORDER->ORDER REPORT|PMS|" & 6
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = VEnumName
                DispRecord(DispStack, 4) = Prdval
                DispRecord(DispStack, 5) = CStr(actualammt)
                DispRecord(DispStack, 6) = CStr(cdt1)
                DispRecord(DispStack, 7) = CStr(cdt2)
                AS_BillWise_ProductOrder_200511(myform, constring, VEnumName, Prdval, actualammt)

            Else
                If conn.State = 1 Then conn.Close()
                DispStack = DispStack + 1

                DispRecord(DispStack, 0) = "PURCHASE ORDER->ORDER REPORT|PMS|" & 6
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = VEnumName
                DispRecord(DispStack, 4) = Prdval
                DispRecord(DispStack, 5) = CStr(actualammt)
                DispRecord(DispStack, 6) = CStr(cdt1)
                DispRecord(DispStack, 7) = CStr(cdt2)
                ' In product-wise mode, valueamt selects the variant whose name marks it as
                ' batch-wise; otherwise the plain product-wise routine runs.
                If valueamt = True Then
                    AS_ProductWise_ProductOrder_withbat(myform, constring, VEnumName, Prdval, actualammt)
                Else
                    AS_ProductWise_ProductOrder_200511(myform, constring, VEnumName, Prdval, actualammt)
                End If
            End If

            ' The dialog is closed only after the report routine returns, since its grids are read
            ' up to this point.
            SK_FrmCusparty.Close()
            frm1 = Nothing
            ' Key "1" carries the new stack depth and key "2" carries the record array back to the
            ' caller.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function
End Class
