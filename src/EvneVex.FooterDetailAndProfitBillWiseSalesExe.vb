' Counts and lists the parties that have footer-detail entries of given types inside a date range,
' fills per-party amount arrays, and runs the bill-wise profit by sales executive report.
' Sk_AcNameInFooterdetail must run first: it sizes five arrays and puts party names in column 0.
' Sk_AcValueInFooterdetail then looks up each name for one voucher number and writes signed
' amounts into column 1. ProfitBillWiseSalesExe_Main settles the dates, takes a salesman and an
' invoice type from the shared picker, and pushes a display record. It hands back the class-level
' retval11 dictionary.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Data.SqlClient
Partial Public Class EvneVex
	

    ''' <summary>
    ''' Unlike its neighbours, this function traps errors: it closes the connection and rethrows the
    ''' original exception instead of carrying on.
    ''' </summary>
    Public Function Sk_AccountInFooterdetail(ByVal constring As String, ByVal P_Type As Object, ByVal P_Dt1 As String, ByVal P_Dt2 As String) As Long
        On Error GoTo Sk_Err
        Dim k As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim i As Double '' Control Variable
        Dim P_Counter As Integer
        cn = New ADODB.Connection
        cn.Open(constring)
        rs = New ADODB.Recordset
        rs = Nothing
        rs = New ADODB.Recordset
        ' P_Type is placed inside IN (...) unchanged, so the caller supplies already-quoted values
        ' such as 'A','B'. The dates go inside Jet # literals. Cursor type 3 is a static cursor,
        ' which is what makes RecordCount usable.
        rs.Open("Select Distinct Footerdetail.Pcode From Footerdetail Where Footerdetail.type In (" & P_Type & ") And Footerdetail.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "#", cn, 3, -1)
        i = rs.RecordCount
        P_Counter = 0
        If i > 0 Then
            ' Walking the rows gives the same count as RecordCount; zero rows gives 0.
            While Not rs.EOF
                P_Counter = P_Counter + 1
                rs.MoveNext()
            End While
        End If
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        If cn.State = 1 Then cn.Close()
        Sk_AccountInFooterdetail = P_Counter
        Exit Function
' Err.GetException captures the error before the cleanup runs, so the thrown exception is still
' the first failure.
Sk_Err:
        Dim P_Ex As Exception = Err.GetException()
        If Not IsNothing(cn) AndAlso cn.State = 1 Then cn.Close()
        Throw P_Ex
    End Function
    ''' <summary>
    ''' The five arrays are ByRef and are replaced by ReDim, so any earlier contents and totals are
    ''' lost. Nothing is assigned to the result, so it returns Nothing.
    ''' </summary>
    Public Function Sk_AcNameInFooterdetail(ByVal constring As String, ByVal P_Type As Object, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByRef P_Marray As Object, ByRef P_Marray_SMan As Object, ByRef P_Marray_GTot As Object, ByRef P_Marray_Day As Object, ByRef P_Marray_Tot As Object) As Object
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim i As Double '' Control Variable
        Dim P_Counter As Double
        Dim P_Lim As Double  ''Variable for P_Marray() Limit 
        cn = New ADODB.Connection
        cn.Open(constring)
        rs = New ADODB.Recordset
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open("Select Distinct Party.Pname As Party  From Footerdetail INNER JOIN Party On Footerdetail.Pcode = Party.Pcode Where Footerdetail.type In (" & P_Type & ") And Footerdetail.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# Order By Party.Pname ASC", cn, 3, -1)
        i = rs.RecordCount
        P_Lim = i - 1
        ' With no matching party, each array still gets a single row 0, left empty, so later loops
        ' over the bounds still run once.
        If P_Lim < 0 Then
            P_Lim = 0
        End If
        ' Each array is (P_Lim + 1) rows by 2 columns: column 0 holds the party name and column 1
        ' is left for amounts.
        ReDim P_Marray(P_Lim, 1)
        ReDim P_Marray_SMan(P_Lim, 1)
        ReDim P_Marray_GTot(P_Lim, 1)
        ReDim P_Marray_Day(P_Lim, 1)
        ReDim P_Marray_Tot(P_Lim, 1)
        If i > 0 Then
            P_Counter = 0
            While Not rs.EOF
                ' All five arrays get the same name in the same row, so a row index means the same
                ' party in every array.
                P_Marray(P_Counter, 0) = rs.Fields.Item("Party").Value
                P_Marray_SMan(P_Counter, 0) = rs.Fields.Item("Party").Value
                P_Marray_GTot(P_Counter, 0) = rs.Fields.Item("Party").Value
                P_Marray_Day(P_Counter, 0) = rs.Fields.Item("Party").Value
                P_Marray_Tot(P_Counter, 0) = rs.Fields.Item("Party").Value
                P_Counter = P_Counter + 1
                rs.MoveNext()
            End While
        End If
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        If cn.State = 1 Then cn.Close()
    End Function
    ''' <summary>
    ''' Expects arrays shaped by Sk_AcNameInFooterdetail. Only the first footer row for each
    ''' voucher, type and party is read.
    ''' </summary>
    Private Function Sk_AcValueInFooterdetail(ByVal constring As String, ByVal P_Mno As Object, ByVal P_Type As Object, ByVal P_Drtype As Long, ByRef P_Marray As Object, ByRef P_Marray_SMan As Object, ByRef P_Marray_GTot As Object, ByRef P_Marray_Day As Object, ByRef P_Marray_Tot As Object) As Object
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim j As Double '' Control Variable
        Dim i As Double '' Control Variable
        Dim P_Counter As Double ''
        Dim P_SAmount As String   '' Variable used for Avoiding Exp Value
        Dim Dramount As Double
        Dim Cramount As Double
        cn = New ADODB.Connection
        cn.Open(constring)
        rs = New ADODB.Recordset
        For i = LBound(P_Marray) To UBound(P_Marray)
            P_Counter = 0
            Dramount = 0
            Cramount = 0
            P_SAmount = Val(P_Marray(i, 0))
            P_SAmount = Val(P_Marray_SMan(i, 0))
            P_SAmount = Val(P_Marray_GTot(i, 0))
            P_SAmount = Val(P_Marray_Day(i, 0))
            ' The name in column 0 of P_Marray_Tot is the one used in the query below.
            P_SAmount = P_Marray_Tot(i, 0) & ""
            rs = Nothing
            rs = New ADODB.Recordset
            ' Lock type 2 is pessimistic. The voucher number and type have their quotes doubled,
            ' but the party name is inserted as stored.
            rs.Open("Select Footerdetail.Cramount As Cramount, Footerdetail.Dramount As dramount From Footerdetail INNER JOIN Party On Footerdetail.Pcode = Party.Pcode Where Footerdetail.mno = '" & Replace(P_Mno & "", "'", "''") & "' And Footerdetail.Type = '" & Replace(P_Type & "", "'", "''") & "' And Party.Pname = '" & P_SAmount & "'", cn, 3, 2)
            j = rs.RecordCount
            ' A party with no matching row keeps P_Counter at 0.
            If j > 0 Then
                If Not IsDBNull(rs.Fields.Item("dramount").Value) Then
                    Dramount = (rs.Fields.Item("dramount").Value)

                End If
                If Not IsDBNull(rs.Fields.Item("cramount").Value) Then
                    Cramount = (rs.Fields.Item("cramount").Value)

                End If
                ' With P_Drtype 1, debits are positive and credits negative; any other value flips
                ' the signs. If both amounts are above 0, the debit check runs second and sets the
                ' result. Example: P_Drtype 1, Cramount 250, Dramount 0 gives -250, stored as
                ' "-250.00".
                If P_Drtype = 1 Then
                    If Cramount > 0 Then                'credit
                        P_Counter = 0 - Val((Cramount))
                    End If
                    If Dramount > 0 Then
                        P_Counter = Val((Dramount))    ' Debit    
                    End If
                Else
                    If Cramount > 0 Then                'credit
                        P_Counter = Val((Cramount))
                    End If
                    If Dramount > 0 Then
                        P_Counter = 0 - Val((Dramount))    ' Debit    
                    End If
                End If

            End If
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If
            ' P_Marray column 1 is overwritten on each call. The other four arrays add the new
            ' amount to what they already hold, so repeated calls for several vouchers build
            ' running totals.
            P_Marray(i, 1) = Format(Val(P_Counter), "########0.00")
            P_Marray_SMan(i, 1) = Val(P_Marray_SMan(i, 1)) + Format(Val(P_Counter), "########0.00")
            P_Marray_GTot(i, 1) = Val(P_Marray_GTot(i, 1)) + Format(Val(P_Counter), "########0.00")
            P_Marray_Day(i, 1) = Val(P_Marray_Day(i, 1)) + Format(Val(P_Counter), "########0.00")
            P_Marray_Tot(i, 1) = Val(P_Marray_Tot(i, 1)) + Format(Val(P_Counter), "########0.00")

        Next
        If cn.State = 1 Then cn.Close()
    End Function
    ''' <summary>
    ''' Any exit before the report runs returns Nothing. Otherwise it returns the shared retval11,
    ''' cleared and refilled here.
    ''' </summary>
    Function ProfitBillWiseSalesExe_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim kErr As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        ' When this is False, a missing date falls back to the company's financial year and the
        ' date dialog always appears. When True, the dialog appears only if a date is missing.
        If UseReportDateUniv = False Then
            Dim RS_P As ADODB.Recordset
            Dim P_Query As String
            Dim Fdt As Date ''Financial Year Date
            RS_P = New ADODB.Recordset
            P_Query = "SELECT yearfrom, yearto,prefix From company"
            RS_P.Open(P_Query, cn, 3, -1)
            ' An unset date equals bare midnight, so it counts as missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = RS_P.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RS_P.Fields.Item("yearto").Value
                cdt1.AddDays(+1)
                Fdt = RS_P.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RS_P.Close()
            ' A dialog result of 5 is DialogResult.Ignore. It ends the function without running
            ' the report.
            If Sk_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If


        ' These month/day/year strings are the ones recorded on the display stack and passed to
        ' the report.
        Dim J As String = Format(cdt1, "MM/dd/yyyy")
        Dim K As String = Format(cdt2, "MM/dd/yyyy")
        Dim CusparQry As String ''For Check-NameSearch on NotInList Event of mCombo
        Dim CusparColWidth As String '' Multiple Col Width of Forms LosGrid in Check-NameSearch on NotInList Event of mCombo
        Dim CusparLabel As String '' Label of Check-NameSearch
        Dim AGN_broker_SMAN As String
        Dim B As Integer
        Dim AGN_SManName As String
        Dim ped As Object
        cddt1 = cdt1
        cddt2 = cdt2
        'Group by SALES MAN 
        CusparQry = "select pname,pcode from party where accounttype=30 order by pname"
        CusparColWidth = "2500,1500"
        CusparLabel = "Select SalesMan Wise Report "
        Sk_ModCusparty.Sk_LoadCusparty(CusparQry, 0, "Select SalesMan", CusparColWidth, "1", 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CusparLabel, "", "", False)
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        Else
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' Each ticked row overwrites the previous values, so with several ticked rows the last
            ' one wins. Column 2 is quoted into AGN_SManName, and column 3 goes to the report.
            For B = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(B, 1) = 1 Then
                    AGN_SManName = "'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(B, 2) + "'"
                    AGN_broker_SMAN = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(B, 3)
                End If
            Next
            ' If no row is ticked, both values stay empty; the user is told to choose a salesman
            ' and no report runs.
            If AGN_SManName.Trim = "" And AGN_broker_SMAN.Trim = "" Then
                MsgBox("Pls Select SalesMan...!!!")
                cn.Close()
                Exit Function
            End If
            ' The salesman grid is read before the picker closes, because the same form is then
            ' reloaded with a fixed two-item list.
            Sk_ModCusparty.SK_FrmCusparty.Close()
            CusparQry = "|SL|Distribution,Transferout"
            CusparColWidth = "1500"
            CusparLabel = "Select Invoice Type Report"
            Sk_ModCusparty.Sk_LoadCusparty(CusparQry, 1, "Select", CusparColWidth, "1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CusparLabel, "", "", False)
            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            Else
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    cn.Close()
                    Exit Function
                End If
                ' DispStack is raised first, so this record goes one slot above the caller's
                ' current top, and it is filled before the report runs.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Bill Wise Profit By Sales Exec |PMS|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = J
                DispRecord(DispStack, 4) = K
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(ped) ' Place this Variable in Last if date not Required
                DispRecord(DispStack, 8) = AGN_broker_SMAN

                ProfitBillWiseSalesExe(myform, constring, cdt1, cdt2, J, K, ped, AGN_broker_SMAN, LoginOperator)
                ' Clearing first stops Add from failing on the existing keys "1" and "2". Any
                ' caller still holding an earlier result sees it replaced.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                cn.Close()
                ProfitBillWiseSalesExe_Main = retval11
            End If
        End If
    End Function

End Class
