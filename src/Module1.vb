' Shared application state lives here: the working folder, connection strings, an open ADODB
' connection, display buffers and a date-format flag. LoadMain builds an Access connection string
' from FILE and PWD, opens G_con on it, and only then sets UseDateInDMY. DecimalUpto24Num reads
' the parameter table through G_con, so LoadMain must have run first.
' asDatabaseDetailForCrystalReport splits G_con1's connection string into user, password, server
' and database values.
Imports ADODB
Imports System.Data.OleDb


Public Module Module1
    Public WArea As String
    Public ADOStrcnn As String = String.Empty
    Public cdt1, cdt2, h_cdt1 As Date
    Public G_con As ADODB.Connection
    Public G_con1 As OleDbConnection
    Public P_MasterStr As String
    Public DispRecord(70, 30)
    Public DispStack As Integer
    Public P_SALEINVNO As Object
    Public P_TOUTINVNO As Object
    Public Capx As String
    Public JK_FrmCustomeMsgBox1 As JK_FrmCustomeMsgBox
    Public LoginOperator As String
    Public FILE As String
    Public PWD As String = "test"
    Public UseDateInDMY As Boolean = False

    Public Sub LoadMain()
        ' Takes the folder the running executable was loaded from.
        WArea = My.Application.Info.DirectoryPath   '- ending with Bin Debug

        FILE = "D:\Sample\PMSWNET\pms17"
        ' ".accdb" is appended to FILE here, so FILE must hold the path without its extension.
        ADOStrcnn = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
            "Data Source=" & FILE & ".accdb;" & _
            "Persist Security Info=False;" & _
        "Jet OLEDB:Database Password=" & PWD

        G_con = New ADODB.Connection
        G_con.ConnectionString = ADOStrcnn
        ' If Open throws, the remaining lines of LoadMain do not run.
        G_con.Open()
        ' Credentials come from the SqlUserId and SqlPassword appSettings keys.
        Dim aconnet As String = "provider=sqloledb;" & _
               "Server=server\mssql8; " & _
               "Database=tsstest; " & _
               "User Id=" & System.Configuration.ConfigurationManager.AppSettings("SqlUserId") & "; " & _
               "password=" & System.Configuration.ConfigurationManager.AppSettings("SqlPassword")
        ' G_con1 is only constructed here, not opened.
        ' G_con1 = New OleDbConnection(aconnet)   (no OleDb provider under Mono; only the uncalled asDatabaseDetailForCrystalReport reads G_con1)
        ' Stays False if G_con.Open throws before reaching this line.
        UseDateInDMY = True

    End Sub

    Public Function DecimalUpto24Num(ByVal target)
        ' Any error, including a missing table or field, moves on to the next line.
        On Error Resume Next
        Dim rs1 As New ADODB.Recordset
        rs1.Open("SELECT * FROM parameter", G_con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' A failed read leaves decimalupto empty, so the value falls to two places.
        Dim decimalupto = rs1.Fields("decimalupto").Value
        rs1.Close()
        ' Settings 3 to 6 pick that many decimals and anything else picks two. For example, with
        ' 3, a target of "12.5" gives "12.500". A non-numeric target gives Val = 0, so "0.00" at
        ' the default.
        If decimalupto = 4 Then
            DecimalUpto24Num = Format(Val(target), "########0.0000")
        ElseIf decimalupto = 3 Then
            DecimalUpto24Num = Format(Val(target), "########0.000")
        ElseIf decimalupto = 5 Then
            DecimalUpto24Num = Format(Val(target), "########0.00000")
        ElseIf decimalupto = 6 Then
            DecimalUpto24Num = Format(Val(target), "########0.000000")
        Else
            DecimalUpto24Num = Format(Val(target), "########0.00")
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Returns four entries in a fixed order: user, password, server and database. Any entry whose
    ''' key is not found stays as "".
    ''' </summary>
    Function asDatabaseDetailForCrystalReport() As System.Collections.ArrayList
        Dim returnArraylist As New ArrayList()
        returnArraylist.Add("") '.Username = ""
        returnArraylist.Add("") '.Password = ""
        returnArraylist.Add("") '.ServerName = ""
        returnArraylist.Add("") '.DatabaseName = ""
        Dim constr As String = G_con1.ConnectionString
        Dim Allkeyandvalue() As String = Split(constr, ";")
        Dim vi As Integer
        For vi = 0 To Allkeyandvalue.Length - 1
            ' Matching is a case-insensitive substring test and the first match wins. The value is
            ' the text between the first and second "=", so "User Id=sa" gives "sa".
            If Allkeyandvalue(vi).Trim.ToUpper.Contains("USER ID") Then
                Dim temp As String() = Split(Allkeyandvalue(vi).Trim, "=")
                returnArraylist(0) = temp(1)
                Exit For
            End If
        Next
        'create pwd
        returnArraylist(1) = PWD

        For vi = 0 To Allkeyandvalue.Length - 1
            If Allkeyandvalue(vi).Trim.ToUpper.Contains("SERVER") Then
                Dim temp As String() = Split(Allkeyandvalue(vi).Trim, "=")
                returnArraylist(2) = temp(1)
                Exit For
            End If
        Next
        For vi = 0 To Allkeyandvalue.Length - 1
            ' Any segment containing "DATABASE" qualifies, so the segment order decides which
            ' value is taken.
            If Allkeyandvalue(vi).Trim.ToUpper.Contains("DATABASE") Then
                Dim temp As String() = Split(Allkeyandvalue(vi).Trim, "=")
                returnArraylist(3) = temp(1)
                Exit For
            End If
        Next
        Return returnArraylist
    End Function
End Module
