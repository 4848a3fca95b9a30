' Helpers for an invoice report that build SQL fragments and look up single values by document
' type. Each function opens its own ADODB connection from the given connection string and closes
' it before returning, so no connection is shared between calls. The type argument is compared
' after UCase, so "Distribution" and "DISTRIBUTION" select the same branch. On Error Resume Next
' lets a failed open or query fall through to the function's initial return value instead of
' raising.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
	
	
	''' <summary>
	''' Returns an ORDER BY clause whose grouping keys always come in SalesMan, HeadQtr, CollectedBy
	''' order, followed by sdate,sno. For example, gSM and gCB set gives " Order by  SalesMan ,
	''' CollectedBy , sdate,sno".
	''' </summary>
	Private Function AS_GetOrderText_230911_g170318(ByVal constring As String, ByVal gSM As Boolean, ByVal gHQ As Boolean, ByVal gCB As Boolean) As String
        'UPGRADE_WARNING: On Error Resume Next has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-3E26-476E-8E82-FA3FA1058549"'
        On Error Resume Next
        Dim CONN As New ADODB.Connection
        CONN.Open(constring)
        Dim ordertext As String
        ordertext = ""
        If gSM = True Then
            ' An empty ordertext means no key has been added yet, so the first key gets no leading
            ' comma.
            If ordertext = "" Then
                ordertext = " SalesMan "
            Else
                ordertext = ordertext & ", SalesMan "
            End If
        End If
        If gHQ = True Then
            If ordertext = "" Then
                ordertext = " HeadQtr "
            Else
                ordertext = ordertext & ", HeadQtr "
            End If
        End If
        If gCB = True Then
            If ordertext = "" Then
                ordertext = " CollectedBy "
            Else
                ordertext = ordertext & ", CollectedBy "
            End If
        End If
        ' With no grouping flags set, the result is sorted only by date and then number.
        If ordertext <> "" Then
            ordertext = " Order by " & ordertext & ", sdate,sno"
        Else
            ordertext = " Order by  sdate,sno"
        End If
        If CONN.State = 1 Then CONN.Close()
        AS_GetOrderText_230911_g170318 = ordertext
    End Function
	
	''' <summary>
	''' Returns the prefix used when printing a document type, with "-" appended.
	''' </summary>
	Private Function PrintWord_290911_g170318(ByVal constring As String, ByVal tp As String) As String
        'UPGRADE_WARNING: On Error Resume Next has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-3E26-476E-8E82-FA3FA1058549"'
        On Error Resume Next
        Dim wd As String
        wd = ""
        Dim QrStr As String = ""
        Dim rs As New ADODB.Recordset
        Dim Conn As New ADODB.Connection
        Conn.Open(constring)
        ' Only DISTRIBUTION and TRANSFEROUT read a configurable word from the parameter table. Any
        ' other type gets "OPENING-" without a query.
        If UCase(tp) = "DISTRIBUTION" Then
            QrStr = "Select SaleReportWord from parameter"
            wd = "SALE-"
        Else
            If UCase(tp) = "TRANSFEROUT" Then
                QrStr = "Select ToutReportWord from parameter"
                wd = "TOUT-"
            Else
                QrStr = ""
                wd = "OPENING-"
            End If
        End If
        If QrStr <> "" Then
            rs.Open(QrStr, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' The value from the first column of the first row replaces the default. If the table
            ' has no rows, the literal default stays.
            If rs.RecordCount > 0 Then
                wd = rs.Fields(0).Value & "-"
            End If
            rs.Close()
        End If
        If Conn.State = 1 Then Conn.Close()
        PrintWord_290911_g170318 = wd
    End Function
	
	''' <summary>
	''' Looks up a document's date by its number and returns it as dd/MM/yy. The result is Nothing
	''' when no row matches.
	''' </summary>
	Private Function As_GetInvDate_290911_g170318(ByVal constring As String, ByVal tp As String, ByVal invno As String) As String
        'UPGRADE_WARNING: On Error Resume Next has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-3E26-476E-8E82-FA3FA1058549"'
        On Error Resume Next
        Dim wd As String
        Dim QrStr As String = ""
        Dim rs As New ADODB.Recordset
        Dim CONN As New ADODB.Connection
        CONN.Open(constring)
        If UCase(tp) = "DISTRIBUTION" Then
            ' Each single quote is doubled so that the number stays inside the SQL string literal.
            QrStr = "select invdate from sale where invno='" & Replace(invno, "'", "''") & "'"
        Else
            If UCase(tp) = "TRANSFEROUT" Then
                QrStr = "select invdate from transferout where invno='" & Replace(invno, "'", "''") & "'"
            Else
                If UCase(tp) = "OPENING" Then
                    ' Opening balances use a different table, number column and date column. DATE
                    ' is bracketed because it is a reserved word.
                    QrStr = "select [DATE] from openingbalance where no1='" & Replace(invno, "'", "''") & "'"
                End If
            End If
        End If
        ' If tp matches no branch, QrStr is empty. The open then fails, and the error is passed
        ' over.
        rs.Open(QrStr, CONN, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then
            wd = Format(rs.Fields(0).Value, "dd/MM/yy")
        End If
        rs.Close()
        If CONN.State = 1 Then CONN.Close()
        As_GetInvDate_290911_g170318 = wd
    End Function
	
	''' <summary>
	''' Returns the gross amount of the matching document, or 0 when no row matches. For opening
	''' balances, dramount is used instead.
	''' </summary>
	Private Function As_GetGross_300911_g170318(ByVal constring As String, ByVal tp As String, ByVal invno As String) As Double
        'UPGRADE_WARNING: On Error Resume Next has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-3E26-476E-8E82-FA3FA1058549"'
        On Error Resume Next
        Dim wd As Double
        wd = 0
        Dim QrStr As String = ""
        Dim rs As New ADODB.Recordset
        Dim CONN As New ADODB.Connection
        CONN.Open(constring)
        If UCase(tp) = "DISTRIBUTION" Then
            QrStr = "select gross from sale where invno='" & Replace(invno, "'", "''") & "'"
        Else
            If UCase(tp) = "TRANSFEROUT" Then
                QrStr = "select gross from transferout where invno='" & Replace(invno, "'", "''") & "'"
            Else
                If UCase(tp) = "OPENING" Then
                    QrStr = "select dramount from openingbalance where no1='" & Replace(invno, "'", "''") & "'"
                End If
            End If
        End If
        rs.Open(QrStr, CONN, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then
            ' A null field fails the conversion to Double. Under On Error Resume Next the
            ' assignment is skipped, so wd stays 0.
            wd = rs.Fields(0).Value
        End If
        rs.Close()
        If CONN.State = 1 Then CONN.Close()
        As_GetGross_300911_g170318 = wd
    End Function
End Class
