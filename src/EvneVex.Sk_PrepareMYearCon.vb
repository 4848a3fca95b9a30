' Chooses a sale rate from a tax-plan recordset, and opens connections with their year ranges for
' a multi-year view. MR_GetSaleRate only walks the recordset it is given. Sk_PrepareMYearCon opens
' the current database and reads its year from Company. It then passes a query over temp333 to
' Sk_LoadCusparty. Last, it reads the rows left in SK_FrmCusparty.MSHFlexGrid1 and opens one
' connection per selected row, with from/to dates at the same index.
Imports System.Data.OleDb
Imports System.Math
Imports ADODB



Partial Public Class EvneVex

    ''' <summary>
    ''' Returns OrgRate when OrgRate is positive and a row from the current position onward has
    ''' schemewisetaxplan above zero; otherwise it returns salerate. Example: OrgRate 12.5, salerate
    ''' 10 and one such row give 12.5, while OrgRate 0 gives 10. The recordset is left on the
    ''' matched row or at EOF.
    ''' </summary>
    Public Function MR_GetSaleRate(ByVal OrgRate As Double, ByVal salerate As Double, ByVal rs As ADODB.Recordset) As Double
        On Error Resume Next
        Dim Mer As New clsPmsErrorLog
        Dim schemeWiseTaxPlan As Double
        schemeWiseTaxPlan = 0
        If OrgRate > 0 Then
            Dim Found As Boolean
            Found = False
            While rs.EOF = False
                ' Under Resume Next, a failing comparison runs on into the If body, so Err is
                ' cleared first and checked inside to keep an errored read from counting as a
                ' match.
                Err.Clear()
                If rs.Fields("schemewisetaxplan").Value > 0 Then
                    If Err.Number = 0 Then
                        Found = True
                        Exit While
                    End If
                End If
                rs.MoveNext()
            End While
            If Found = True Then
                schemeWiseTaxPlan = OrgRate
            End If
        End If
        If schemeWiseTaxPlan > 0 Then
            MR_GetSaleRate = schemeWiseTaxPlan
        Else
            MR_GetSaleRate = salerate
        End If
    End Function


    Public Function Sk_PrepareMYearCon(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date _
                                       , ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object _
                                       , ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")
        ' Errors never stop this routine, because each failing statement is skipped; the state
        ' check below is the one explicit guard on the opening connection.
        On Error Resume Next
        Dim Mer As New clsPmsErrorLog
        Dim mCon As New ADODB.Connection
        mCon.Open(constring)
        If mCon.State <> ADODB.ObjectStateEnum.adStateOpen Then Exit Function

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.Text = ""

        Dim myreturn As Object, myfrom As String, myTo As String, mainCaptn As String, mainCol As String, mainMwd As String
        Dim strMpstring As String, strMpstringKey As String, mn As Integer, mcn As Long, mCompCon As String

        With myform
            Call preMultiYear(constring, D_pwd, WArea1)
            Dim Mrs As New ADODB.Recordset
            Mrs = Nothing
            Mrs = New ADODB.Recordset
            Mrs.Open("Select * From Company", mCon, ADODB.CursorTypeEnum.adOpenStatic)

            Dim yFrom As String, yTo As String
            ' These dd/MM/yyyy strings later fill slot 0 of the date arrays as the current year.
            yFrom = Format(Mrs.Fields("yearfrom").Value, "dd/MM/yyyy")
            yTo = Format(Mrs.Fields("yearto").Value, "dd/MM/yyyy")
            If IsNothing(Mrs) = False Then
                If Mrs.State = ADODB.ObjectStateEnum.adStateOpen Then Mrs.Close()
                Mrs = Nothing
            End If

            mainCaptn = "Organisation Info,From Year,To Year,FYear,Constr"
            mainCol = "3000,1500,1500,1,1"
            mainMwd = "1,1,1,1,1"

            strMpstring = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"
            strMpstringKey = "Select Privious Year Organisation Info"

            Call Sk_LoadCusparty(strMpstring, 0, mainCaptn, mainCol, mainMwd, 1, mCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strMpstringKey, "", "", False)

            mCon.Close()

            ' A cancelled picker, or a grid with only its first row, ends the routine after mCon
            ' is already closed.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
            Dim strConns() As ADODB.Connection, dtf() As Date, dtt() As Date, mn1 As Integer, i As Object, cn As Integer, cncon As String
            If SK_FrmCusparty.MSHFlexGrid1.Rows > 1 Then
                If Not IsDBNull(strConns) And Not IsNothing(strConns) Then
                    For i = LBound(strConns) To UBound(strConns)
                        strConns(i).Close()
                    Next
                End If
                ' Counts rows whose column 1 holds a positive number; each such row gets its own
                ' slot.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) > 0 Then
                        cn = cn + 1
                    End If
                Next
                ' ReDim to cn gives cn + 1 entries: index 0 for the current database, and 1 to cn
                ' for the selected rows. Example: a first row plus three rows with two marked
                ' gives cn 2, so indexes run 0 to 2.
                ReDim strConns(cn)
                ReDim dtf(cn)
                ReDim dtt(cn)
                strConns(0) = New ADODB.Connection
                strConns(0).Open(constring)
                dtf(0) = yFrom
                dtt(0) = yTo

                mn1 = 1
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) > 0 Then
                        ' Column 6 is the row's connection string, and columns 3 and 4 are its
                        ' dates; mn1 keeps the three arrays aligned.
                        cncon = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                        strConns(mn1) = New ADODB.Connection
                        strConns(mn1).Open(cncon)
                        dtf(mn1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        dtt(mn1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                        mn1 = mn1 + 1
                    End If
                Next
            Else
                ' With no grid rows, only the current database and its year are set up.
                ReDim dtf(0)
                ReDim dtt(0)
                ReDim strConns(0)
                strConns(0) = New ADODB.Connection
                strConns(0).Open(constring)
                dtf(0) = yFrom
                dtt(0) = yTo
            End If
            ' Every connection opened above is closed before returning.
            For i = LBound(strConns) To UBound(strConns)
                strConns(i).Close()
            Next
        End With
    End Function


    

End Class
