' Formats quantities as cases and loose units, picks a sale rate from a recordset flag, and opens
' the loyalty program card list report, all inside the partial EvneVex class. MR_CardList_Main
' settles the report's date range in the shared cdt1/cdt2 fields. It then pushes a row describing
' the report onto the caller's display stack and hands off to LoyaltyCardList. Errors are not
' raised: each routine writes a semicolon-separated line through clsPmsErrorLog and returns its
' result as it stands.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports SKCL.SharedMethods
Partial Public Class EvneVex
	
    ''' <summary>
    ''' Splits Qty into whole cases of noofcase units plus leftover units, using Fix on the quotient
    ''' and Mod. Example: noofcase 12 and Qty 30 give "2-6" for type 0, "2" for type 1 and "6" for
    ''' type 2, while Qty 24 gives "2-0", "2" and "". A ReturnType other than 0, 1 or 2 yields "".
    ''' After an error the result is Nothing.
    ''' </summary>
    Public Function RG_CaseConv(ByVal noofcase As Double, ByVal Qty As Double, Optional ByVal ReturnType As Integer = 0) As Object
        'ReturnType=0 case convertion and lossbied
        'ReturnType=1 case convertion
        'ReturnType=2 lossbied
        On Error GoTo generr
        Dim obj As clsPmsErrorLog = New clsPmsErrorLog
        Dim retincard As String = ""
        Dim CONVERSIONRATE, QYT As Double
        CONVERSIONRATE = noofcase
        QYT = Qty
        ' A zero quantity or a rate of zero or below returns "0" at once, so the division and Mod
        ' run only with a positive rate.
        If QYT <> 0 And CONVERSIONRATE > 0 Then
            If ReturnType = 0 Then
                ' Str puts a leading space before non-negative numbers, and LTrim strips it.
                retincard = LTrim(Str(Fix(QYT / CONVERSIONRATE)))
                If Fix(QYT Mod CONVERSIONRATE) <> 0 Then
                    retincard = retincard & "-" & LTrim(Str(Fix(QYT Mod CONVERSIONRATE)))
                Else
                    retincard += "-0"
                End If
            Else
                If ReturnType = 1 Then
                    retincard = LTrim(Str(Fix(QYT / CONVERSIONRATE)))
                ElseIf ReturnType = 2 Then
                    If Fix(QYT Mod CONVERSIONRATE) <> 0 Then
                        retincard = LTrim(Str(Fix(QYT Mod CONVERSIONRATE)))
                    End If
                End If
            End If
        Else
            retincard = "0"
        End If

        Return retincard
genericerror:
        Exit Function
generr:
        obj.WriteErrorLog("Z_ERROR_Str_cs;RG_CaseConv;140;" & Err.Number & ";" & Err.Description)
        GoTo genericerror
        Exit Function
    End Function
    ''' <summary>
    ''' Returns OrgRate only when it is positive and some row, from the recordset's current position
    ''' onward, has schemewisetaxplan above zero; otherwise returns salerate. The scan moves rs and
    ''' leaves it on the first matching row or at EOF. After an error the result is 0 unless it was
    ''' already assigned.
    ''' </summary>
    Public Function RG_GetSaleRate(ByVal OrgRate As Double, ByVal salerate As Double, ByVal rs As ADODB.Recordset) As Double
        On Error GoTo generr
        Dim obj As clsPmsErrorLog = New clsPmsErrorLog
        Dim retval As Double = 0
        If OrgRate > 0 Then
            Dim bfound As Boolean = False
            Do Until rs.EOF
                If rs.Fields("schemewisetaxplan").Value > 0 Then
                    bfound = True
                    Exit Do
                End If
                rs.MoveNext()
            Loop
            If bfound = True Then
                retval = OrgRate
            End If
        End If
        ' retval stays 0 both when OrgRate is not positive and when no row qualified, so one
        ' fallback to salerate covers both cases.
        If retval > 0 Then
            RG_GetSaleRate = retval
            Exit Function
        Else
            RG_GetSaleRate = salerate
        End If
genericerror:
        Exit Function
generr:
        obj.WriteErrorLog("Z_ERROR_Str_cs;RG_GetSaleRate;187;" & Err.Number & ";" & Err.Description)
        GoTo genericerror
        Exit Function
    End Function
    'OPTION TO IMPLEMENT UNIVERSAL DATE
    Public Function MR_CardList_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error GoTo generr
        Dim retval As Object
        Dim obj As clsPmsErrorLog = New clsPmsErrorLog
        Dim CnObj_Main As ADODB.Connection
        CnObj_Main = New ADODB.Connection
        CnObj_Main.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim Recap_rs As ADODB.Recordset
            Recap_rs = New ADODB.Recordset
            Dim st As String
            Dim tDT1 As Date
            Dim udcdt1, udcdt2 As Date
            st = "SELECT yearfrom, yearto,prefix From company"
            Recap_rs.Open(st, CnObj_Main, ADODB.CursorTypeEnum.adOpenStatic)
            ' CDate("12:00:00 AM") equals the default Date value, so an unset argument date makes
            ' the range fall back to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = Recap_rs.Fields("yearfrom").Value
                udcdt1 = cdt1.AddDays(-1)
                cdt2 = Recap_rs.Fields("yearto").Value
                udcdt1 = cdt1.AddDays(1)
                tDT1 = Recap_rs.Fields("yearfrom").Value
                udcdt1 = cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Recap_rs.Close()
            ' This branch always calls the dialog; the other branch calls it only when a date is
            ' unset.
            If SK_ModGlobal.Sk_CallDateDialog(constring) = 5 Then
                CnObj_Main.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring) = 5 Then
                    CnObj_Main.Close()
                    Exit Function
                End If
            End If
        End If
        Dim FmtDt1, FmtDt2 As String
        FmtDt1 = Format(cdt1, "MM/dd/yyyy")
        FmtDt2 = Format(cdt2, "MM/dd/yyyy")
        ' Copies the shared fields back so the stack row and the report use the range as it stands
        ' after the date step.
        cddt1 = cdt1
        cddt2 = cdt2
        ' DispStack is ByVal, so the new depth reaches the caller only through retval11, while
        ' DispRecord's elements land in the caller's array. An index beyond the array's first
        ' bound goes to the error handler and skips the adds below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Loyalty Program CardList" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cddt1
        DispRecord(DispStack, 4) = cddt2
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2

        LoyaltyCardList(myform, constring, cddt1, cddt2, cdt1, cdt2, LoginOperator)

        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        CnObj_Main.close()
' The error handler also jumps here, so the caller receives retval11 in whatever state it had.
MR_CardList_Main:
        MR_CardList_Main = retval11
        Exit Function
generr:
        obj.WriteErrorLog("Z_ERROR_Str_cs;MR_CardList_Main;428;" & Err.Number & ";" & Err.Description)
        GoTo MR_CardList_Main
        Exit Function
    End Function

End Class
