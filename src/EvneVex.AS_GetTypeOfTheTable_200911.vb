' Reads per-document-type settings from a database for the rest of the class. Each function opens
' its own ADODB connection from the given string, runs one static-cursor query, takes the first
' field of the first row and closes the connection. On Error Resume Next means a failed open or
' query never raises an error; the default result is returned instead.
#Region "Import"
Imports ADODB
Imports System.Data.OleDb
Imports System.Math
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility.VB6
#End Region

Partial Public Class EvneVex

    ''' <summary>
    ''' Returns the character length of the SALE series name taken from the first billseries row. It
    ''' returns 0 for other tags, for no rows or for a null length.
    ''' </summary>
    Private Function AS_GetBillSeriesLength_210911(ByVal constring As String, ByVal Tag As String) As Integer
        On Error Resume Next

        Dim objPmsEr As New clsPmsErrorLog

        Dim conn As New ADODB.Connection
        conn.Open(constring)

        Dim sql As String
        Dim rs As New ADODB.Recordset

        Dim Res As Integer = 0

        ' The match is exact and case-sensitive, so "sale" skips the query and returns 0.
        If Tag = "SALE" Then
            sql = "Select len(seriesname) as Ln from billseries where billtype='SALE'"
            If rs.State = 1 Then rs.Close()
            rs.Open(sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
            If rs.RecordCount > 0 Then
                ' Only the first row is read, so with several SALE series the rest are ignored; a
                ' series named "INV" gives 3.
                Res = IIf(IsDBNull(rs.Fields(0).Value) = True, 0, rs.Fields(0).Value)
            End If
            rs.Close()
        End If

        If conn.State = 1 Then conn.Close()
        Return Res

    End Function
    ''' <summary>
    ''' Looks up the report word or type for document type tp. It falls back to defVaule, a
    ''' comma-separated list of "type:value" pairs.
    ''' </summary>
    Private Function AS_GetTypeOfTheTable_200911(ByVal constring As String, ByVal tp As String, ByVal defVaule As String) As String
        On Error Resume Next

        Dim objPmsEr As New clsPmsErrorLog

        Dim conn As New ADODB.Connection
        conn.Open(constring)

        Dim sql As String
        Dim rs As New ADODB.Recordset
        Dim i As Integer
        Dim s() As String
        Dim ReturnVal As String
        s = Split(defVaule, ",")

        If tp = "SALE" Then
            sql = "select salereportword from parameter"
        Else
            If tp = "TOUT" Then
                sql = "select toutreportword from parameter"
            Else
                If tp = "TIN" Then
                    sql = "select tinreportword from parameter"
                Else
                    If tp = "PURCHASE" Then
                        sql = "select PurchaseReportWord from parameter"
                    Else
                        If tp = "PACKING SLIP" Then
                            sql = "select type from pack"
                        Else
                            If tp = "MONEY RECEIPT" Then
                                sql = "SELECT TYPE FROM [money]"
                            Else
                                If tp = "VOUCHER" Then
                                    sql = "SELECT type FROM voucher"
                                Else
                                    If tp = "JOURNAL" Then
                                        sql = "SELECT type FROM journal"
                                    Else
                                        If tp = "MULTI VOUCHER" Then
                                            sql = "SELECT type FROM Mjournal"
                                        Else
                                            If tp = "CHALLAN" Then
                                                sql = "SELECT type FROM challan"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' When no branch matched, sql is Nothing, which VB compares equal to "", so no query runs.
        If Not sql = "" Then
            If rs.State = 1 Then rs.Close()
            rs.Open(sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
            If rs.RecordCount > 0 Then
                ReturnVal = IIf(IsDBNull(rs.Fields(0).Value) = True, "", rs.Fields(0).Value)
            End If
            rs.Close()
        End If
        ' The fallback also runs when the query found no row or a null.
        If ReturnVal = "" Then
            For i = LBound(s) To UBound(s)
                Dim t() As String
                t = Split(s(i), ":")
                ' The first pair whose key equals tp wins: with defVaule
                ' "SALE:Invoice,TIN:Transfer In" and tp "TIN", the result is "Transfer In".
                If tp = t(0) Then
                    ReturnVal = t(1)
                    Exit For
                End If
            Next
        End If
        ' The connection is closed whether or not earlier steps failed.
        If conn.State = 1 Then conn.Close()
        Return ReturnVal
    End Function


End Class
