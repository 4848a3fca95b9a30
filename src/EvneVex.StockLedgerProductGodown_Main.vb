' Gathers the date range, product picks and godown pick for a godown-wise stock ledger, then hands
' them to StockLedgerProductGodown. The dates come from the caller, the company year or a date
' dialog. The choices are made on SK_FrmCusparty and staged in the temp table. cdt1 and cdt2 are
' not declared here, so they hold state shared with the rest of the class. DispStack and
' DispRecord come back in retval11 because both are passed ByVal.
Imports System.Collections.Specialized

Partial Public Class EvneVex

    Public Function StockLedgerProductGodown_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' From here on a failing statement is skipped and execution goes on, so a failed open or
        ' query does not stop the function.
        On Error Resume Next

        Dim g As Object

        Dim o As New clsPmsErrorLog

        Dim cn As New ADODB.Connection

        cn.Open(constring)
        ' Empties the caller's grid and captions before any report data is written to them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.Cols = 0


        myform.Label3.Text = ""

        myform.text = ""


        Dim frstr As String

        Dim ctitle As String
        Dim clwstr As String
        Dim crdrnostr As String
        Dim gcode As String
        Dim cpartystr, cmainstr, cgstr As String
        Dim cgstr1, cgstr2, cmstr As String


        Dim crs As New ADODB.Recordset
        Dim crs1 As New ADODB.Recordset
        Dim tdlsrs As New ADODB.Recordset
        Dim cssql As New ADODB.Recordset
        Dim ccdt1 As Date
        Dim gosrs As New ADODB.Recordset
        Dim psrs As New ADODB.Recordset
        Dim pblrs As New ADODB.Recordset

        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, unset dates are taken from the company year and the
        ' date dialog is always shown. Otherwise the dialog is shown only when a date is unset.
        If UseReportDateUniv = False Then
            Dim crs5 As New ADODB.Recordset
            frstr = "SELECT yearfrom, yearto,prefix From company"
            crs5.Open(frstr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A value that is not a date, or that is exactly midnight with no day part, counts as
            ' unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = crs5.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = crs5.Fields("yearto").Value
                cdt1.AddDays(1)
                ccdt1 = crs5.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            crs5.Close()
            ' A return of 5 from the dialog ends the function after the connection is closed.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If

        End If


        Dim vcsdt1 As String
        Dim vcsdt2 As String

        ' Month-first text for use in queries; the fifth of April becomes 04/05 followed by the
        ' year.
        vcsdt1 = Format(CDate(cdt1), "MM/dd/yyyy")
        vcsdt2 = Format(CDate(cdt2), "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        If Not IsDate(cdt1) Then
            cn.Close()
            Exit Function
        End If

        If Not IsDate(cdt2) Then
            cn.Close()
            Exit Function
        End If


        ' Clears the temp table so it holds only the products picked in this run.
        cssql.Open("delete * from temp", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


        Dim gin_chksel As Integer
        Dim gin_chksel1 As Integer
        Dim ptcode As String
        gin_chksel = 0
        gin_chksel1 = 0
        cpartystr = "SELECT product.pname As Product,party.pname As Company,product.groupname As Grp,Product.pno1 As Pno1, Product.pno As Pno FROM product LEFT JOIN party ON product.company = party.pcode Order By Product.Pname"
        crdrnostr = "PRODUCT NAME,COMPANY,GROUP,NO,CODE"

        cmainstr = "3500,3500,2000,1000,1000"
        cgstr2 = "1,1,1,1,1"

        cgstr = "SELECT GodownName As GName from Godown"
        cgstr1 = "SELECT Godown"

        cmstr = "2500"
        clwstr = "1"

        ctitle = "Select Product / Godown Wise Report"


        ' Opens the selection form with a five-column product list and a one-column godown list,
        ' each with its own query, headings, widths and flags.
        Call Sk_LoadCusparty(cpartystr, 0, crdrnostr, cmainstr, cgstr2, 1, cn, 1, "", "", "", 0, "", "", "", 0, Nothing, cgstr, 0, cgstr1, cmstr, clwstr, 2, cn, "", 0, "", "", "", 0, Nothing, "PRODUCT / GODOWN SELECTION", 0, 0, 0, 0, 0, 0, 0, False, ctitle, "", "", False)

        ' A reject tick, or a grid with only its header row, ends the run.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If


        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If

        ' Column 1 holds the tick. Each ticked row adds its column 5 value to ptcode and its
        ' column 2 text to temp. Two ticked rows with codes A1 and B2 give "A1,B2". Quotes are
        ' doubled so the text stays inside the SQL literal.
        For g = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 1) = 1 Then
                If ptcode = "" Then
                    ptcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 5)
                Else
                    ptcode = ptcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 5)
                End If
                crs.Open("insert into temp (dstring ) values( '" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 2), "'", "''") & "' )", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                gin_chksel = gin_chksel + 1
                gin_chksel1 = gin_chksel1 + 1
            End If
        Next g

        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        Dim r As Integer

        r = 0

        ' r counts the ticked godowns, but gcode keeps only the last ticked one. With three
        ' ticked, r is 3 and gcode is the third.
        For g = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(g, 1) = 1 Then
                gcode = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(g, 2)
                r = r + 1
            End If
        Next g



        SK_FrmCusparty.Close()


        If r = 0 Then
            cn.Close()
            Exit Function
        End If

        ' Pushes a new frame holding the title key and every argument of the report call, so the
        ' report can be rebuilt from the stack.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "GODOWN WISE PRODUCT LEDGER" & "|" & "PMS" & "|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = vcsdt1
        DispRecord(DispStack, 6) = vcsdt2
        DispRecord(DispStack, 7) = gcode
        DispRecord(DispStack, 8) = ptcode


        StockLedgerProductGodown(myform, constring, cdt1, cdt2, vcsdt1, vcsdt2, gcode, ptcode, LoginOperator)

        ' Slot "1" carries the raised stack depth and slot "2" the record array back to the
        ' caller.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn.Close()

        Return retval11
    End Function


End Class
