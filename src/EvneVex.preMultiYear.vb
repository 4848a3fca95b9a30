' Rebuilds the temp333 table with one row for each data file listed in Companylist. For each
' listed file it builds an Access connection string with Sk_GetConStrR and opens the file on a
' second connection. It then reads that file's Company record and inserts the company text, year
' range, sortable start date and connection string into temp333 on the main connection. On Error
' Resume Next keeps the loop running past any failing statement.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class EvneVex

    Function preMultiYear(ByVal constring As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")
        ' When a statement fails, execution moves on to the next statement, so an unopenable file
        ' or a missing field does not stop the loop.
        On Error Resume Next
        Dim CmpAppStr As String
        Dim k_errlog As New clsPmsErrorLog
        Dim CnTemp As New ADODB.Connection
        CnTemp.Open(constring)

        Dim CnTemp1 As New ADODB.Connection
        ' This connection is closed and reopened in the loop against each listed file.
        CnTemp1.Open(constring)

        Dim rstCompany_Comp As New ADODB.Recordset
        Dim rstComplist_Comp As New ADODB.Recordset

        ' Emptying temp333 first means it holds only the rows written by this run.
        CnTemp.Execute("DELETE * From temp333")

        Dim DateFrom As String
        Dim cstring As String
        Dim dfile As String
        Dim cmp_no As String
        Dim area1 As String
        Dim dtcount As Double
        Dim todate As String

        rstCompany_Comp = Nothing
        rstCompany_Comp = New ADODB.Recordset
        rstCompany_Comp.Open("Select * From Company", CnTemp, ADODB.CursorTypeEnum.adOpenStatic)
        ' Both bounds come from the main database's first Company row, formatted as day/month/year
        ' text.
        DateFrom = Format(rstCompany_Comp.Fields("yearfrom").Value, "dd/MM/yyyy")
        todate = Format(rstCompany_Comp.Fields("yearto").Value, "dd/MM/yyyy")
        If Not IsNothing(rstCompany_Comp) Then
            If rstCompany_Comp.State = 1 Then rstCompany_Comp.Close()
            rstCompany_Comp = Nothing
        End If

        rstCompany_Comp = Nothing
        rstCompany_Comp = New ADODB.Recordset
        rstCompany_Comp.Open("Select * From Companylist", CnTemp, ADODB.CursorTypeEnum.adOpenStatic)
        ' The static cursor makes RecordCount available, and an empty Companylist skips the loop.
        dtcount = rstCompany_Comp.RecordCount
        If dtcount > 0 Then
            While rstCompany_Comp.EOF <> True
                If Not IsDBNull(rstCompany_Comp.Fields("Datafile").Value) Then
                    dfile = rstCompany_Comp.Fields("Datafile").Value
                Else
                    dfile = ""
                End If
                ' Both branches give the same result: with WArea1 "C:\Data", a Datafile of "A1" or
                ' "\A1" becomes "C:\Data\A1.accdb".
                If Left(dfile, 1) = "\" Then
                    area1 = WArea1 & dfile & ".accdb"
                Else
                    area1 = WArea1 & "\" & dfile & ".accdb"
                End If
                cstring = Sk_GetConStrR(area1, D_pwd)
                ' The previous file's connection is closed before the next file is opened.
                If CnTemp1.State = 1 Then CnTemp1.Close()
                CnTemp1.Open(cstring)

                If IsDBNull(rstCompany_Comp.Fields("companyno").Value) Then
                    cmp_no = rstCompany_Comp.Fields("companyno").Value
                Else
                    cmp_no = rstCompany_Comp.Fields("companyno").Value
                End If
                rstComplist_Comp = Nothing
                rstComplist_Comp = New ADODB.Recordset
                rstComplist_Comp.Open("Select * From Company", CnTemp1, ADODB.CursorTypeEnum.adOpenStatic)
                Dim Cnt As Double = 0
                CmpAppStr = ""
                Cnt = rstComplist_Comp.RecordCount
                ' Only the first Company row of each file is read. Single quotes are doubled so
                ' the text fits the SQL literal, and mfg gets yyyyMMdd (1 April 2023 becomes
                ' "20230401") so it sorts correctly as text.
                If Cnt > 0 Then
                    CmpAppStr = "insert into temp333 (dstring,pno,barcodepno,mfg,packing) values('" & Replace(rstComplist_Comp.Fields("companyinfo").Value & "", "'", "''") & "','" & Format(CDate(rstComplist_Comp.Fields("yearfrom").Value), "dd/MM/yyyy") & "','" & Format(CDate(rstComplist_Comp.Fields("yearto").Value), "dd/MM/yyyy") & "','" & Format(CDate(rstComplist_Comp.Fields("yearfrom").Value), "yyyyMMdd") & "','" & Replace(cstring, "'", "''") & "')"
                    CnTemp.Execute(CmpAppStr)
                End If
                rstCompany_Comp.MoveNext()
            End While
        End If
        If Not IsNothing(rstCompany_Comp) Then
            If rstCompany_Comp.State = 1 Then rstCompany_Comp.Close()
            rstCompany_Comp = Nothing
        End If
        System.Threading.Thread.Sleep(2000)
        If CnTemp.State = 1 Then CnTemp.Close()
        If CnTemp1.State = 1 Then CnTemp1.Close()

    End Function
    ''' <summary>
    ''' Builds an ACE OLEDB connection string for an .accdb path, with the password added verbatim
    ''' at the end.
    ''' </summary>
    Function Sk_GetConStrR(ByVal P_FIle As String, Optional ByVal D_pwd As String = "")
        Sk_GetConStrR = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
                                   "Data Source=" & P_FIle & ";" & _
                                   "Persist Security Info=False;" & _
                                   "Jet OLEDB:Database Password=" & D_pwd
    End Function


End Class
