' Builds a stock report for a chosen date range, invoice types and rate column, then runs it and
' records its parameters so the report can be shown again. The date range comes from the caller,
' the company year or a date dialog. A selection form loaded by Sk_LoadCusparty is then read: its
' first grid gives the invoice types, its second the report kind and its third the rate
' expression. These values go to SK_ProductStockReport and into a new DispRecord row. The stack
' count and record array are returned through retval11.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports AxInterop.MSHierarchicalFlexGridLib
Partial Public Class EvneVex
    Function SK_ProductStockReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With errors ignored, a failing query, conversion or grid read does not stop the method;
        ' execution moves on to the next line.
        On Error Resume Next
        Dim msk1, cmno, cmname1, cmRegn As String
        Dim i As Integer
        Dim X As New clsPmsErrorLog
        Dim Conn As New ADODB.Connection
        Conn.Open(constring)
        ' Empties the target grid and captions before the dialogs appear, so a cancelled run
        ' leaves nothing stale on the form.
        myform.mshflexgrid1.rows() = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        ' cdt1 and cdt2 are not locals. Later steps read them as the report range, so they must be
        ' set before any dialog runs.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsmx As ADODB.Recordset
            rsmx = New ADODB.Recordset

            Dim limcondstr As String
            limcondstr = "SELECT yearfrom, yearto,prefix From company"
            rsmx.Open(limcondstr, Conn, ADODB.CursorTypeEnum.adOpenStatic)

            Dim retlimit As Date
            ' Comparing with "12:00:00 AM" catches a Date still at its default value. An unset
            ' range therefore falls back to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsmx.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsmx.Fields("yearto").Value
                cdt1.AddDays(1)
                retlimit = rsmx.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsmx.Close()

            Dim calldat As Object

            ' In this branch the date dialog always appears, even when valid dates were passed. A
            ' result of 5 exits without building a report.
            calldat = SK_ModGlobal.Sk_CallDateDialog(constring, 0)
            If calldat = 5 Then GoTo exit9


        Else
            ' Here the dialog appears only when either date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                Dim calldat As Object
                calldat = SK_ModGlobal.Sk_CallDateDialog(constring, 0)
                If calldat = 5 Then GoTo exit9
            End If
        End If
        Dim dispCdt1, dispCdt2 As String
        ' Text forms used for display. The Date values themselves are passed on separately.
        dispCdt1 = Format(cdt1, "MM/dd/yyyy")
        dispCdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim FldInvTy, FldCusParty, FldnetRate, FldCusParty1 As String
        Dim fld1() As String

        ' Comma-separated list of the 21 transaction types offered for selection in the form's
        ' first grid.
        msk1 = "SALE,"
        msk1 = msk1 & "PACKING SLIP,"
        msk1 = msk1 & "SAMPLE,"
        msk1 = msk1 & "PURCHASE INVOICE,"
        msk1 = msk1 & "CHALLAN,"
        msk1 = msk1 & "CREDIT NOTE,"
        msk1 = msk1 & "STOCK TRANSFER IN,"
        msk1 = msk1 & "STOCK TRANSFER OUT,"
        msk1 = msk1 & "REPLACE IN,"
        msk1 = msk1 & "REPLACE OUT,"
        msk1 = msk1 & "STOCK SHORTAGE,"
        msk1 = msk1 & "STOCK SURPLUS,"
        msk1 = msk1 & "GODOWN BREAKAGE/EXPIRY,"
        msk1 = msk1 & "STOCK HOLD,"
        msk1 = msk1 & "STOCK RELEASE,"
        msk1 = msk1 & "RETURN TO SUPPLIER,"
        msk1 = msk1 & "SALES RETURN,"
        msk1 = msk1 & "PACK RETURN,"
        msk1 = msk1 & "TOUT RETURN,"
        msk1 = msk1 & "PURCHASE RETURN,"
        msk1 = msk1 & "TIN RETURN"

        cmno = "1"
        cmname1 = "3000"
        cmRegn = ""

        ' Gives indexes 0 to 21, enough for one slot per listed type.
        ReDim fld1(21)
        Dim FINDstring As String
        Dim msk2, msk3 As String
        FldInvTy = " |SL|PRODUCT IN TRANSACTION,ALL PRODUCTS"
        FldCusParty = ""
        FldCusParty1 = "3000"

        FldnetRate = "|SL|PURCHASE RATE,SALE RATE,TRADE RATE,INST RATE,NET RATE,MRP RATE"
        FldCusParty = ""
        FldCusParty1 = "3000"
        FINDstring = "Select Invoice Type / Rate Wise Products"
        ' Shows the selection form. Its grids and reject box are read after this call returns, so
        ' the form must stay open until those reads are done.
        Sk_ModCusparty.Sk_LoadCusparty(msk1, 1, cmRegn, cmname1, cmno, 1, Conn, 0, "", "", FldInvTy, 1, FldCusParty, FldCusParty1, cmno, 2, Conn, FldnetRate, 1, FldCusParty, FldCusParty1, cmno, 2, Conn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, FINDstring, "", "", False)


        ' A ticked reject box ends the run with no report and no new DispRecord row.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo star9
        End If
        Dim cntr1 As Integer, cntr2 As Object
        cntr1 = 0
        ' One row means only the header, so there is nothing to select.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows() = 1 Then GoTo star9
        For cntr2 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows() - 1
            ' Column 1 holds 1 for a ticked row and column 2 holds the type name. Each name is
            ' stored at its row minus one, so positions are kept. For example, ticking rows 2 and
            ' 5 fills only fld1(1) and fld1(4).
            If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cntr2, 1)) = 1 Then
                fld1(cntr2 - 1) = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cntr2, 2)
                i = i + 1
                cntr1 = cntr1 + 1
            End If
        Next
        ' If nothing is ticked, every listed type is used.
        If cntr1 = 0 Then
            For cntr2 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows() - 1
                fld1(cntr2 - 1) = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cntr2, 2)
                i = i + 1
            Next
        End If
        If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 1 Then
            msk2 = "Transacted Products Stock Report"
        Else
            msk2 = "All Products Stock Report"
        End If

        ' Checks rows 1 to 6 in order, and the first ticked row decides the rate expression. If
        ' none is ticked, msk3 stays unassigned.
        If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1)) = 1 Then
            msk3 = "First(Stock.Purchaserate)"
        Else
            If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1)) = 1 Then
                msk3 = "First(Stock.SaleRate)"
            Else
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1)) = 1 Then
                    msk3 = "First(Stock.Traderate)"
                Else
                    If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(4, 1)) = 1 Then
                        msk3 = "First(Stock.InstRate)"
                    Else
                        If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(5, 1)) = 1 Then
                            msk3 = "First(Stock.NetRate)"
                        Else
                            If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(6, 1)) = 1 Then
                                msk3 = "First(Stock.Mrp)"
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Closed only after every grid has been read.
        Sk_ModCusparty.SK_FrmCusparty.Close()


        ' DispStack arrives by value, so the caller sees the new count only through retval11.
        DispStack = DispStack + 1
        ' The title is the same whichever report kind is in msk2. Entries 1 to 9 keep everything
        ' needed to rerun the report.
        DispRecord(DispStack, 0) = "Transacted Products Stock Report" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dispCdt1
        DispRecord(DispStack, 4) = dispCdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = fld1
        DispRecord(DispStack, 8) = msk2
        DispRecord(DispStack, 9) = msk3
        SK_ProductStockReport(myform, constring, dispCdt1, dispCdt2, cdt1, cdt2, fld1, msk2, msk3, LoginOperator, RptMenuPath, RptLegend)
        ' Cleared first so that only this run's count and record array are returned.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Conn.Close()
        SK_ProductStockReport_Main = retval11
' Both early exits arrive here without setting the return value, so the function returns Nothing.
' The check closes a connection still left open.
star9:
exit9:
        If Conn.State = ADODB.ObjectStateEnum.adStateOpen Then Conn.Close()
    End Function


End Class
