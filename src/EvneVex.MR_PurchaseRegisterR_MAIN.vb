' Builds a purchase register that spans several company databases. It settles the report period,
' then asks the user through three Sk_LoadCusparty dialogs for the companies, the purchase, date
' and value options, and the tax parties, and lays out the header row of myform's grid. For each
' chosen company, starting with the one behind constring, it opens that company's .accdb under
' WArea1 and rebuilds the period in that company's own years. It then writes a yellow caption row
' and hands the rows below to MR_PurchaseRegisterR, which returns the next free row. The arguments
' of each such call are also pushed onto DispRecord at the DispStack position. Each dialog's
' choices are read from SK_FrmCusparty's grids and Check1 before it is closed, and cancelling any
' dialog makes the function return Nothing.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.IO
Imports System.Data.OleDb
Imports System.Math
Partial Public Class EvneVex

    ''' <summary>
    ''' The dates, options and DispRecord entries gathered here are passed on to
    ''' MR_PurchaseRegisterR once per company. DispStack is passed ByVal, so the caller sees its
    ''' incremented value only through the returned retval11.
    ''' </summary>
    Public Function MR_PurchaseRegisterR_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "") As Object
        ' Every failing statement is skipped and execution goes on with the next one, so a failed
        ' open or query does not stop the report; later steps then work with whatever values were
        ' left.
        On Error Resume Next
        Dim kk As Object

        Dim IC As New clsPmsErrorLog
        Dim DBCom1 As New ADODB.Connection
        Dim DBCom2 As New ADODB.Connection ' MultiHead database
        DBCom1.Open(constring)
        ' Empties the target grid and its label so that nothing from an earlier run stays visible
        ' while the dialogs are open.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0) : myform.Label3.Text = ""

        myform.Text = ""
        Dim ConStrR As String
        Dim lblreport As String
        Dim rs2, rs1, rs5, rssdate, rsedate, DisCashType, rs0657, rs061, rs071, rs4 As New ADODB.Recordset
        Dim DbaseCode(8) As String
        Dim Dispatched, DispatchedFileName As String
        Dim mcnt As Object
        Dim mint As Integer
        Dim i, k As Object

        myform = myform
        cdt1 = cddt1
        cdt2 = cddt2
        Dim strlastday As Date
        Dim Sdate1 As String
        Dim edate1 As String
        If UseReportDateUniv = False Then
            Dim rscomp As New ADODB.Recordset
            Dim lblyear As String
            lblyear = "SELECT yearfrom, yearto,prefix From company"
            rscomp.Open(lblyear, DBCom1, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unset Date holds midnight of the minimum date, and the string "12:00:00 AM"
            ' converts to that same value, so this test treats missing dates like invalid ones and
            ' falls back to the company's financial year.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(rscomp.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rscomp.Fields("yearto").Value)
                cdt1.AddDays(1)

                ' strlastday is the company's yearfrom only when the fallback branch runs;
                ' otherwise it keeps Date's default. Either way it is passed on unchanged to
                ' MR_PurchaseRegisterR and stored in DispRecord.
                strlastday = CDate(rscomp.Fields("yearfrom").Value)
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscomp.Close()
            ' A result of 5 from the date dialog ends the function, which then returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If

        Else
            ' With UseReportDateUniv set, the date dialog is shown only when the incoming dates
            ' are unset or invalid.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If

        End If

        ' Sdate1 and edate1 here cover the current company only; inside the per-company loop they
        ' are recomputed from each company's own years.
        Sdate1 = Format(cdt1, "MM/dd/yyyy")
        edate1 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim strsql As String
        Dim strtitles As String
        Dim strwidths As String
        Dim strflds As String

        ' First dialog: lists the companies from CompanySub so the user can tick which databases
        ' to include.
        strsql = "SELECT cname,sno,dbname from CompanySub order by cname"
        strwidths = "1,1,1"
        strtitles = "3700,1000,2000"
        strflds = "COMPANY NAME,CODE,FILE"
        lblreport = "Select Company Wise Report"
        Sk_LoadCusparty(strsql, 0, strflds, strtitles, strwidths, 1, DBCom1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, lblreport, "", "", False)
        ' cbCheckReject marks a cancelled dialog. A grid of one row holds only its header, so
        ' there is nothing to pick.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function

        Dim CName As String
        Dim X As Integer

        X = 0

        'standard of disply of company name in report title
        strsql = "select name from company"
        rs4 = Nothing
        rs4 = New ADODB.Recordset
        rs4.Open(strsql, DBCom1, ADODB.CursorTypeEnum.adOpenStatic)
        CName = ""

        ' The value of connection property 7 is split on backslash and then on dot, keeping the
        ' text before the first dot of the last segment. For example, X\Y\Main.accdb gives Main,
        ' which becomes DbaseCode(0), the database behind constring.
        CName = DBCom1.Properties(7).Value
        Dim DbName1 As String
        Dim DbName2 As String

        Dim values() As String
        values = Split(CName, "\")
        DbName1 = values(values.Length - 1)
        values = Split(DbName1, ".")
        ' DbName2 starts with the quoted name of the current company, so the list built below
        ' always begins with it. Its entries line up with DbaseCode: entry 0 is the current
        ' company, and entry n is the nth ticked row.
        DbName2 = "'" & rs4.Fields("name").Value & "'"

        ' DbaseCode has nine slots (0 to 8): slot 0 for the current file and one slot per ticked
        ' company after it.
        DbaseCode(X) = values(0)
        X = X + 1
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Column 1 holds the tick (1 when selected). Column 2 supplies the caption name and
            ' column 4 the database file code used to build the path later.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If DbName2 = "" Then
                    DbName2 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                Else
                    DbName2 = DbName2 & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                End If
                DbaseCode(X) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                X = X + 1
            End If
        Next
        SK_FrmCusparty.Close()

        If X <= 0 Then
            MsgBox("NO Selection!!")
            Exit Function
        End If
        ' Empties temp333 once, before any company is processed.
        DBCom1.Execute("delete * from temp333")
        Dim InvoiceNo() As String
        Dim InvoiceCnt As Integer
        ' Splitting the quoted name list gives one caption per database, in the same order as
        ' DbaseCode. The quotes are stripped when the caption is written at the start of each
        ' company block.
        InvoiceNo = Split(DbName2, ",")
        InvoiceCnt = 0

        Dim strcaption As String
        strcaption = "|SL|PURCHASE, TRANSFERIN"
        Dim strf1 As String
        Dim strf2 As String
        Dim strf3 As String
        Dim strf4 As String
        Dim strf5 As String

        strf1 = "PURCHASE TYPE"
        strf2 = "2000"
        strf3 = "1"
        strf4 = "INV DATE,|SL|REC DATE"
        strf5 = "SELECT TYPE"
        Dim strf6 As String
        strf6 = "|SL|PUR VAL,NET PUR, ON AMT"
        strsql = "SELECT PurchaseType.PurchaseType,PurchaseType.Sno FROM PurchaseType ORDER BY PurchaseType.PurchaseType"
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(strsql, DBCom1, ADODB.CursorTypeEnum.adOpenStatic)
        ' Second dialog. Its four grids hold the two options of strcaption, the two date choices
        ' of strf4, the three value choices of strf6, and the purchase types. The purchase type
        ' query is passed only when PurchaseType has rows; otherwise that list is left empty.
        If rs2.RecordCount > 0 Then
            lblreport = "Select Invoice Type Date Wise"
            Sk_LoadCusparty(strcaption, 1, "SELECT TYPE", "3000", "1", 1, DBCom1, 0, "", "DAY WISE TOTAL", strf4, 1, strf1, strf2, "1", 2, DBCom1, strf6, 1, strf1, strf2, strf3, 2, DBCom1, strsql, 0, strflds, strtitles, strwidths, 1, DBCom1, "", 0, 0, 0, 0, 0, 0, 0, False, lblreport, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        Else
            lblreport = "Select Invoice Type Date Wise"
            Sk_LoadCusparty(strcaption, 1, "SELECT TYPE", "3000", "1", 1, DBCom1, 0, "", "DAY WISE TOTAL", strf4, 1, strf1, strf2, "1", 2, DBCom1, strf6, 1, strf1, strf2, strf3, 2, DBCom1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, lblreport, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        End If

        strflds = "PURCHASE TYPE, SNO"
        strtitles = "3000,1000"
        strwidths = "1,1"

        Dim DateRange As String
        Dim DateType2 As Integer
        Dim DateType4 As Integer
        DateType4 = 1

        ' When both the first and second options are ticked, or neither is, the result is 3; a
        ' single tick gives 1 for the first option or 2 for the second.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            DateType4 = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                DateType4 = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                DateType4 = 2
            End If
        End If

        ' Invdate is chosen when the first date row is ticked and sdate when the second is. With
        ' neither ticked, DateRange stays empty.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            DateRange = "Invdate"
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            DateRange = "sdate"
        End If

        ' DateType2 defaults to 3, the third value choice, when no row of the third grid is
        ' ticked.
        DateType2 = 3
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            DateType2 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            DateType2 = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
            DateType2 = 3
        End If

        Dim PurTypes As String
        PurTypes = ""

        ' PurTypes becomes a comma list of the Sno values in column 3 of the ticked purchase
        ' types, ready for an SQL IN list.
        If rs2.RecordCount > 0 Then

            Dim pt As Integer
            pt = 0
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                Exit Function
            End If

            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                    If PurTypes = "" Then
                        PurTypes = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    Else
                        PurTypes = PurTypes & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    End If
                    InvoiceCnt = InvoiceCnt + 1
                    pt = pt + 1
                End If
            Next

            ' With nothing ticked, every type is taken. The empty list is first set to 0, so codes
            ' 4 and 7 give "0,4,7".
            If pt = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If PurTypes = "" Then
                        PurTypes = 0
                    End If
                    If PurTypes = "" Then
                        PurTypes = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    Else
                        PurTypes = PurTypes & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    End If
                    InvoiceCnt = InvoiceCnt + 1
                Next
            End If
        End If
        ' When PurchaseType has no rows, PurTypes is "0".
        If PurTypes = "" Then
            PurTypes = 0
        End If

        Dim ConsolidatedType As Boolean

        ' Check1 on this dialog is the one offered as "DAY WISE TOTAL".
        If SK_FrmCusparty.Check1.Checked = True Then
            ConsolidatedType = True
        Else
            ConsolidatedType = False
        End If
        SK_FrmCusparty.Close()
        ' Third dialog: lists the parties with accounttype 20, and its Check1 is offered as "Show
        ' Tax Wise Qty".
        strsql = "SELECT party.pname,party.pcode FROM party  WHERE party.accounttype=20 ORDER BY party.pname"
        lblreport = "Select Party Wise Tax Report"
        Sk_LoadCusparty(strsql, 0, "SELECT TAX", "3000,1000", "1,1", 1, DBCom1, 0, "", "Show Tax Wise Qty", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, lblreport, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        Dim ptc As Integer
        Dim ParIDs As String
        ptc = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If

        ' ParIDs collects the pcode values from column 3 of the ticked parties. As with the
        ' purchase types, an empty selection means every listed party is used.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If ParIDs = "" Then
                    ParIDs = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    ParIDs = ParIDs & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If

                InvoiceCnt = InvoiceCnt + 1
                ptc = ptc + 1
            End If

        Next

        If ptc = 0 Then

            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If ParIDs = "" Then
                    ParIDs = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    ParIDs = ParIDs & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If

                InvoiceCnt = InvoiceCnt + 1
            Next
        End If

        Dim ShowOnAmt As Int32

        ' ShowOnAmt decides whether each party gets an extra QTY column, and so whether six or
        ' five header columns are reserved per party.
        If SK_FrmCusparty.Check1.Checked = True Then
            ShowOnAmt = 1
        Else
            ShowOnAmt = 0
        End If

        SK_FrmCusparty.Close()
        Dim CmlCol As Int32
        Dim RecordCnt As Int64
        Dim ttc As Int32
        mint = 0
        RecordCnt = 2

        ' Only after all dialogs have been read is the report grid resized; its final size is set
        ' once the header labels are known.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(3)
        rs061 = Nothing
        rs061 = New ADODB.Recordset
        rs061.Open("Select * from parameter", DBCom1, ADODB.CursorTypeEnum.adOpenStatic)
        rs071 = Nothing
        rs071 = New ADODB.Recordset
        ' Counts the selected tax parties so the header array can be sized before the party
        ' columns are added.
        rs071.Open("select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & ParIDs & ")", DBCom1, ADODB.CursorTypeEnum.adOpenStatic)
        ttc = rs071.Fields("qq").Value

        If ShowOnAmt = 1 Then
            ttc = ttc * 6
        Else
            ttc = ttc * 5
        End If

        ' ItemArray is 1-based; index 0 is never filled. There are 19 fixed labels, then ttc party
        ' labels, then 16 closing labels, so the last index used is ttc + 35, which is the array's
        ' upper bound. For example, 3 parties without QTY give ttc = 15 and col ends at 50.
        Dim ItemArray(ttc + 31 + 4) ' Additonal Fields Given
        Dim col As Integer

        strsql = "SELECT * from party where accounttype=20 AND PARTY.PCODE IN(" & ParIDs & ") order by pcode"
        rs071 = Nothing
        rs071 = New ADODB.Recordset
        rs071.Open(strsql, DBCom1, ADODB.CursorTypeEnum.adOpenStatic)
        col = 1
        ItemArray(col) = "INV NO"
        col = col + 1
        ItemArray(col) = "INV DATE"
        col = col + 1
        ItemArray(col) = "REC NO"
        col = col + 1
        ItemArray(col) = "REC DATE"
        col = col + 1
        ItemArray(col) = "NAME"
        col = col + 1
        ItemArray(col) = "ADDRESS"
        col = col + 1
        ItemArray(col) = "CITY"
        col = col + 1
        ItemArray(col) = "INV TYPE"
        col = col + 1
        ItemArray(col) = "DL NO"
        col = col + 1
        ' The two tax column titles come from the parameter table. A null value is skipped when
        ' the header is written, leaving that header cell blank.
        ItemArray(col) = rs061.Fields("LocalTaxname").Value
        col = col + 1
        ItemArray(col) = rs061.Fields("CentralTaxname").Value
        col = col + 1
        ItemArray(col) = "STOCK TRS"
        col = col + 1
        ItemArray(col) = "PURCHASE"
        col = col + 1
        ItemArray(col) = "DISC 1"
        col = col + 1
        ItemArray(col) = "DISC 2"
        col = col + 1
        ItemArray(col) = "TOT DISC"
        col = col + 1
        ItemArray(col) = "TOTAL"
        col = col + 1
        ItemArray(col) = "EXS & OT"
        col = col + 1
        ItemArray(col) = "FREE VAL"
        ' Each party adds PUR VAL, NET PUR, ON AMT, its name, and a combined label chosen by
        ' DateType2, plus QTY when ShowOnAmt is 1. This matches the multiplier of 6 or 5 used for
        ' ttc.
        If rs071.RecordCount > 0 Then
            rs071.MoveFirst()
            While rs071.EOF <> True
                col = col + 1
                ItemArray(col) = "PUR VAL"
                col = col + 1
                ItemArray(col) = "NET PUR"
                col = col + 1
                ItemArray(col) = "ON AMT"
                col = col + 1
                ItemArray(col) = rs071.Fields("pname").Value
                col = col + 1
                If DateType2 = 1 Then
                    ItemArray(col) = "PUR VAL+" + rs071.Fields("pname").Value
                ElseIf DateType2 = 2 Then
                    ItemArray(col) = "NET PUR+" + rs071.Fields("pname").Value
                Else
                    ItemArray(col) = "ON AMT+" + rs071.Fields("pname").Value
                End If

                If ShowOnAmt = 1 Then
                    col = col + 1
                    ItemArray(col) = "QTY"
                End If

                rs071.MoveNext()
            End While
        End If

        col = col + 1
        ItemArray(col) = "CASH DISC"
        col = col + 1
        ItemArray(col) = "FREIGHT / OTHER ADJ"
        col = col + 1
        ItemArray(col) = "OTHER ADJ"
        col = col + 1
        ItemArray(col) = "ROUND OFF"
        col = col + 1
        ItemArray(col) = "GROSS"
        col = col + 1
        ItemArray(col) = "NARRATION"
        col = col + 1
        ItemArray(col) = "ON AMT(T)"
        col = col + 1
        ItemArray(col) = "TAX(T)"
        col = col + 1
        ItemArray(col) = "ON AMT+TAX"
        col = col + 1
        ItemArray(col) = "TOTAL QTY"
        col = col + 1
        ItemArray(col) = "PRODUCT CODE"
        col = col + 1
        ItemArray(col) = "PUR TYPE"
        col = col + 1
        ItemArray(col) = "CGST"
        col = col + 1
        ItemArray(col) = "SGST"
        col = col + 1
        ItemArray(col) = "IGST"
        col = col + 1
        ItemArray(col) = "CESS"
        ' Row 0 is the fixed header and row 1 stays empty, which is why RecordCnt starts at 2 for
        ' the first company caption.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(col)
        myform.mshflexgrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 1800)
        myform.MSHFlexGrid1.set_ColWidth(1, 1200)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 3000)
        myform.MSHFlexGrid1.set_ColWidth(5, 1800)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1300)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)
        myform.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)
        myform.MSHFlexGrid1.set_ColWidth(14, 1500)
        myform.MSHFlexGrid1.set_ColWidth(15, 1500)
        myform.MSHFlexGrid1.set_ColWidth(16, 1500)
        myform.MSHFlexGrid1.set_ColWidth(17, 1500)
        ' For MSHFlexGrid alignment, 1 means left-centre and 7 means right-centre. Columns 0 to 10
        ' are left-aligned and 11 to 17 right-aligned.
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform.MSHFlexGrid1.set_ColAlignment(14, 7)
        myform.MSHFlexGrid1.set_ColAlignment(15, 7)
        myform.MSHFlexGrid1.set_ColAlignment(16, 7)
        myform.MSHFlexGrid1.set_ColAlignment(17, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(13, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(14, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(15, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(16, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(17, 7)

        ' Every column from 17 up to the last one, covering the party columns and the closing
        ' columns, gets width 1500 and right alignment before the last few are adjusted below.
        For k = 17 To col - 1
            myform.MSHFlexGrid1.set_ColWidth(k, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)
        Next
        ' Grid column kk shows ItemArray(kk + 1) because the array is 1-based.
        For kk = 0 To col - 1

            If (IsDBNull(ItemArray(kk + 1)) = False) Then
                myform.MSHFlexGrid1.set_TextMatrix(0, kk, ItemArray(kk + 1))
            End If
        Next
        ' Offsets count back from col: grid columns col-7 to col-1 show ItemArray(col-6) to
        ' ItemArray(col), which are TOTAL QTY through CESS.
        myform.MSHFlexGrid1.set_ColAlignment(col - 7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col - 7, 1)
        myform.MSHFlexGrid1.set_ColWidth(col - 7, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(col - 6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(col - 6, 7)
        myform.MSHFlexGrid1.set_ColWidth(col - 6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col - 5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(col - 5, 7)
        myform.MSHFlexGrid1.set_ColWidth(col - 5, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col - 4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(col - 4, 7)
        myform.MSHFlexGrid1.set_ColWidth(col - 4, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col - 3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(col - 3, 7)
        myform.MSHFlexGrid1.set_ColWidth(col - 3, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col - 2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(col - 2, 1)
        myform.MSHFlexGrid1.set_ColWidth(col - 2, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col - 1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(col - 1, 1)
        myform.MSHFlexGrid1.set_ColWidth(col - 1, 1500)
        ' get_Cols equals col here, so these calls set col-3 and col-2 to right alignment again
        ' and briefly col-1. Because later calls override earlier ones, the final state is col-3
        ' and col-2 right-aligned and col-1 left-aligned after the three lines below.
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(myform.MSHFlexGrid1.get_Cols - 3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(myform.MSHFlexGrid1.get_Cols - 2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(myform.MSHFlexGrid1.get_Cols - 1, 7)
        myform.MSHFlexGrid1.set_ColAlignment(col - 1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(col - 1, 1)
        myform.MSHFlexGrid1.set_ColWidth(col - 1, 1500)
        ' The form is shown with only the header row; the company blocks are filled in while it is
        ' visible.
        myform.Show()

        ' mint advances with i and indexes both DbaseCode and InvoiceNo, so each company's file
        ' and caption stay paired.
        For i = 0 To X - 1
            mcnt = DbaseCode(mint)
            If Not IsDBNull(mcnt) Then '' added for null xref values
                Dispatched = mcnt
            Else
                Dispatched = ""
            End If

            ' Adds a separator only when the code lacks a leading backslash. For example, WArea1
            ' "D:\W" with code "Acct2" gives D:\W\Acct2.accdb.
            If Microsoft.VisualBasic.Left(Dispatched, 1) = "\" Then
                DispatchedFileName = WArea1 & Dispatched & ".accdb"
            Else
                DispatchedFileName = WArea1 & "\" & Dispatched & ".accdb"
            End If

            ConStrR = Sk_GetConStrR(DispatchedFileName, D_pwd)
            ' State 1 means open. DBCom2 is reused for every company, so it is closed before being
            ' reopened on the next file.
            If DBCom2.State = 1 Then DBCom2.Close()

            DBCom2.Open(ConStrR)
            strsql = "select yearfrom,yearto from company"
            rs4 = Nothing
            rs4 = New ADODB.Recordset
            rs4.Open(strsql, DBCom2, ADODB.CursorTypeEnum.adOpenStatic)
            Dim cyearfrom As Date
            Dim cyearto As Date
            cyearfrom = Nothing
            cyearto = Nothing

            ' When the company table has no row, both years keep Date's default, and the rebuilt
            ' period falls in year 1.
            If rs4.RecordCount > 0 Then
                cyearfrom = rs4.Fields("yearfrom").Value
                cyearto = rs4.Fields("yearto").Value
            End If

            ' The connection is used only to read the years; MR_PurchaseRegisterR receives the
            ' connection string ConStrR, not this connection.
            If DBCom2.State = 1 Then DBCom2.Close()
            If rs4.State <> 0 Then rs4.Close()

            Dim cddd As String
            Dim cddm1 As String
            Dim cddy1 As String
            ' cddd holds the month and cddm1 the day of cdt1. DateSerial joins them with the year
            ' of this company's yearfrom. For example, day 1 of month 4 with yearfrom in year Y
            ' becomes DateSerial(Y, 4, 1), and the end date is built the same way from yearto.
            cddd = Format(cdt1, "MM")
            cddm1 = Format(cdt1, "dd")
            cddy1 = Format(cyearfrom, "yyyy")
            Dim cddd2 As String
            Dim cddm2 As String
            Dim cddy2 As String
            Dim lblyear22 As String
            Dim cddt11 As Date
            Dim cddt22 As Date
            cddd2 = Format(cdt2, "MM")
            cddm2 = Format(cdt2, "dd")
            cddy2 = Format(cyearto, "yyyy")
            cddt11 = DateSerial(cddy1, cddd, cddm1)
            Sdate1 = Format(cddt11, "MM/dd/yyyy")
            cddt22 = DateSerial(cddy2, cddd2, cddm2)
            edate1 = Format(cddt22, "MM/dd/yyyy")
            lblyear22 = Format(cyearfrom, "MMM yy") & "-" & Format(cyearto, "MMM yy")

            CmlCol = 0

            ' Writes the company caption in bold on yellow in column 2 of row RecordCnt. CmlCol
            ' then marks the first row of that company's data.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.Row = RecordCnt
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(RecordCnt, 2, Replace(InvoiceNo(mint), "'", ""))
            RecordCnt = RecordCnt + 1

            CmlCol = RecordCnt ' 100%
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            Dim RetFlag As Boolean
            Dim CancelFlag As Boolean

            RetFlag = False
            CancelFlag = False

            Dim BlankLineFlag As Boolean

            BlankLineFlag = True
            DBCom1.Close()

            ' DispRecord row DispStack stores a label at index 0 and, at indices 1 to 17, the same
            ' values that are passed to MR_PurchaseRegisterR just below, including the starting
            ' row and BlankLineFlag.
            DispStack = DispStack + 1

            DispRecord(DispStack, 0) = "MultiHead Purchase Register" & "|PMS|" & 6
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = ConStrR
            DispRecord(DispStack, 3) = CStr(ttc)
            DispRecord(DispStack, 4) = Sdate1
            DispRecord(DispStack, 5) = edate1
            DispRecord(DispStack, 6) = CStr(cdt1)
            DispRecord(DispStack, 7) = CStr(cdt2)
            DispRecord(DispStack, 8) = CStr(DateType4)
            DispRecord(DispStack, 9) = DateRange
            DispRecord(DispStack, 10) = CStr(DateType2)
            DispRecord(DispStack, 11) = PurTypes
            DispRecord(DispStack, 12) = CStr(ConsolidatedType)
            DispRecord(DispStack, 13) = CStr(strlastday)
            DispRecord(DispStack, 14) = ParIDs
            DispRecord(DispStack, 15) = CStr(ShowOnAmt)
            DispRecord(DispStack, 16) = CStr(RecordCnt) ' 100%
            DispRecord(DispStack, 17) = CStr(BlankLineFlag)
            ' MR_PurchaseRegisterR fills rows from RecordCnt onward and returns the next row
            ' index.
            RecordCnt = MR_PurchaseRegisterR(myform, ConStrR, ttc, Sdate1, edate1, cdt1, cdt2, DateType4, DateRange, (DateType2), PurTypes, (ConsolidatedType), (strlastday), ParIDs, ShowOnAmt, LoginOperator, RecordCnt, BlankLineFlag, "", "")
            ' The net effect is Rows = returned row + 1, leaving one empty separator row. For
            ' example, a return of 10 gives 11 rows, with the next caption on row 11.
            myform.MSHFlexGrid1.Rows = RecordCnt
            RecordCnt = RecordCnt + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Rows = RecordCnt

            mint = mint + 1

            ' When columns 0, 1 and 4 of the first data row are all empty, the company added no
            ' data and its caption at CmlCol - 1 is cleared. The white bold formatting here is
            ' applied to row RecordCnt, not to the caption row.
            If (myform.MSHFlexGrid1.get_TextMatrix(CmlCol, 0) = "" Or IsDBNull(myform.MSHFlexGrid1.get_TextMatrix(CmlCol, 0))) And (myform.MSHFlexGrid1.get_TextMatrix(CmlCol, 1) = "" Or IsDBNull(myform.MSHFlexGrid1.get_TextMatrix(CmlCol, 1))) And (myform.MSHFlexGrid1.get_TextMatrix(CmlCol, 4) = "" Or IsDBNull(myform.MSHFlexGrid1.get_TextMatrix(CmlCol, 4))) Then
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.Row = RecordCnt
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.White
                myform.MSHFlexGrid1.set_TextMatrix(CmlCol - 1, 2, "")
            End If

        Next

        ' State 1 means open; the main connection is closed before returning.
        If DBCom1.State = 1 Then DBCom1.Close()

        ' Passes "1" with DispStack and "2" with DispRecord to retval11.Add. retval11 is a
        ' class-level member and not a local, so what it already holds is not cleared here.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11
    End Function
End Class
