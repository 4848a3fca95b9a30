' Reads settings from a parameter table through ADODB and runs a four-level product selection
' dialog. Each method opens its own connection from the connection string it is given and closes
' it before returning, so no connection is shared between calls. BatchName and DecimalUpto24Num22
' read the first parameter row to give a print label and a formatted number. NK_CHECK_LEVEL_DIALOG
' shows the dialog, gathers the chosen level numbers from its grid and turns them into a
' comma-separated list of product numbers. All three run under On Error Resume Next, so a failed
' statement is skipped rather than raised.
Imports System.Collections.Specialized
Imports Microsoft.VisualBasic

Partial Public Class EvneVex

    Public retval11 As New ListDictionary()

    Public Property MSFlexGridLib As Object
    ':-----------------------------------------------------------------------------------------------------
    ': RETURNS THE BATCH PRINT NAME FROM THE PARAMETER TABLE
    Public Function BatchName(ByVal constring As String) As Object
        On Error Resume Next
        Dim objerr As New clsPmsErrorLog
        Dim strcon As New ADODB.Connection
        Dim strsql As String
        Dim rstdecimalupto As ADODB.Recordset
        strcon.Open(constring)
        rstdecimalupto = New ADODB.Recordset
        strsql = "select * from parameter"
        ' Cursor type 3 is a static cursor and -1 leaves the lock type unspecified; only the first
        ' row of parameter is read.
        rstdecimalupto.Open(strsql, strcon, 3, -1)
        ' A null batchprintname falls back to the label "BATCH".
        If IsDBNull(rstdecimalupto.Fields("batchprintname").Value) Then
            BatchName = "BATCH"
        Else
            BatchName = rstdecimalupto.Fields("batchprintname").Value
        End If
        rstdecimalupto.Close()
        If strcon.State = 1 Then strcon.Close()
    End Function
    ':----------------------------------------------------------------------------------------------------------------------
    ': FORMATS A VALUE TO THE CONFIGURED NUMBER OF DECIMAL PLACES
    Public Function DecimalUpto24Num22(ByVal constring, ByVal target) As Object
        On Error Resume Next
        Dim objerr As New clsPmsErrorLog
        Dim strcon As New ADODB.Connection
        Dim rstbatchname As ADODB.Recordset
        strcon.Open(constring)
        rstbatchname = New ADODB.Recordset
        rstbatchname.Open("SELECT * FROM parameter", strcon, 3, -1)
        ' A setting of 3 to 6 gives that many decimal places, and any other value gives two. With
        ' 4, a target of "12.5" becomes "12.5000"; Val turns non-numeric text into 0, which gives
        ' "0.0000".
        ' A failed read leaves decimalupto empty, so the value falls to two places.
        Dim decimalupto = rstbatchname.Fields("decimalupto").Value
        ' In every branch the connection is closed before formatting, since the setting has
        ' already been read into decimalupto.
        If decimalupto = 4 Then
            If strcon.State = 1 Then strcon.Close()
            DecimalUpto24Num22 = Format(Val(target), "########0.0000")
        ElseIf decimalupto = 3 Then
            If strcon.State = 1 Then strcon.Close()
            DecimalUpto24Num22 = Format(Val(target), "########0.000")
        ElseIf decimalupto = 5 Then
            If strcon.State = 1 Then strcon.Close()
            DecimalUpto24Num22 = Format(Val(target), "########0.00000")
        ElseIf decimalupto = 6 Then
            If strcon.State = 1 Then strcon.Close()
            DecimalUpto24Num22 = Format(Val(target), "########0.000000")
        Else
            If strcon.State = 1 Then strcon.Close()
            DecimalUpto24Num22 = Format(Val(target), "########0.00")
        End If
    End Function
    '-------------------------------------------------------------
    'Purpose	:	Selects product level 1 to 4 -dialog based
    'Input		:	String Constring
    Public Function NK_CHECK_LEVEL_DIALOG(ByVal constring As String) As Object
        On Error Resume Next
        Dim objerr As New clsPmsErrorLog
        Dim conselect As New ADODB.Connection
        Dim rsttempint As ADODB.Recordset
        Dim rsttemprate As ADODB.Recordset
        Dim t As Object
        Dim k As Integer = 0
        Dim temp As String
        Dim temp5 As String = ""
        Dim boffound As Integer
        conselect.Open(constring) 'Open the connection
        Dim strsql, strhead, strcolumnwidth, strcolumnalign, straliasnames, strquery2, strhead2, strquery3, strhead3, strquery4, strquery5 As String
        rsttempint = New ADODB.Recordset
        rsttemprate = New ADODB.Recordset
        ' LevelProducts is checked first; when it has no rows, no dialog is shown and the empty
        ' temp5 is returned.
        strsql = "SELECT * FROM LevelProducts"
        rsttempint = Nothing
        rsttempint = New ADODB.Recordset
        ' The static cursor makes RecordCount available for the test below.
        rsttempint.Open(strsql, conselect, 3, -1)
        If rsttempint.RecordCount > 0 Then
            strsql = "SELECT  ProdLevel1.Sname,ProdLevel1.Sno FROM ProdLevel1 ORDER BY ProdLevel1.Sname  "
            strhead = "LEVEL1,SNO"
            strcolumnwidth = "3000,1500"
            strcolumnalign = "1,1"
            ' Each follow-up query also selects the parent level number, and the four queries go
            ' to Sk_LoadCusparty in level order with their headings, sharing the same widths and
            ' alignments.
            strquery2 = "SELECT ProdLevel2.Sname,ProdLevel2.Sno,ProdLevel2.LEVEL1NO FROM ProdLevel2 ORDER BY ProdLevel2.Sname ::2=1"
            strhead2 = "LEVEL2,SNO"
            strquery3 = "SELECT ProdLevel3.Sname,ProdLevel3.Sno,ProdLevel3.LEVEL2NO FROM ProdLevel3 ORDER BY ProdLevel3.Sname ::2=1"
            strhead3 = "LEVEL3,SNO"
            strquery4 = "SELECT ProdLevel4.Sname,ProdLevel4.Sno,ProdLevel4.LEVEL3NO FROM ProdLevel4 ORDER BY ProdLevel4.Sname ::2=1"
            strquery5 = "LEVEL4,SNO"
            straliasnames = " Select Level Wise Report "

            Sk_ModCusparty.Sk_LoadCusparty(strsql, 0, strhead, strcolumnwidth, strcolumnalign, 1, conselect, 0, "", "USE LEVEL", strquery2, 0, strhead2, strcolumnwidth, strcolumnalign, 1, conselect, strquery3, 0, strhead3, strcolumnwidth, strcolumnalign, 1, conselect, strquery4, 0, strquery5, strcolumnwidth, strcolumnalign, 1, conselect, "", 0, 0, 0, 0, 0, 0, 0, False, straliasnames, "", "", False)
            ' After the dialog, the choices are read from the controls of SK_FrmCusparty. If
            ' cbCheckReject is checked, the function leaves without reaching Return, so the caller
            ' gets Nothing rather than an empty string.
            If (Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True) Then
                If rsttempint.State = 1 Then rsttempint.Close()
                If conselect.State = 1 Then conselect.Close()
                Exit Function 'useful only for selection
            End If
            boffound = 0
            ' A grid with only its header row offers no levels, and this exit also returns
            ' Nothing.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                If rsttempint.State = 1 Then rsttempint.Close()
                If conselect.State = 1 Then conselect.Close()
                Exit Function

            End If

            ' A row counts as ticked when column 1 holds 1, and its column 3 value is appended.
            ' Ticked rows whose column 3 values are 4 and 9 give temp "4,9".
            For t = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(t, 1) = 1) Then
                    If temp = "" Then
                        temp = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(t, 3)
                    Else
                        temp = temp & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(t, 3)
                    End If
                    k = k + 1
                    boffound = boffound + 1
                End If
            Next
            ' When no row is ticked, every row's column 3 value is taken, so an empty selection
            ' means all levels.
            If boffound = 0 Then
                For t = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If temp = "" Then
                        temp = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(t, 3)
                    Else
                        temp = temp & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(t, 3)
                    End If
                    k = k + 1
                Next
            End If
            ' Product numbers are looked up only when Check1 is checked. The Like pattern matches
            ' any character other than a digit, comma, period, space or hyphen, so a list holding
            ' anything else is not placed into the IN clause. If either test fails, temp5 stays
            ' empty.
            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True And Not (temp Like "*[!0-9,. -]*") Then
                strsql = "SELECT LevelProducts.Pno1, LevelProducts.Levelno FROM LevelProducts WHERE LevelProducts.Levelno IN (" & temp & ") "
                rsttemprate = Nothing
                rsttemprate = New ADODB.Recordset
                rsttemprate.Open(strsql, conselect, 3, -1)
                If rsttemprate.RecordCount > 0 Then
                    rsttemprate.MoveFirst()
                    ' Each Pno1 is joined with commas in recordset order, and repeats are kept.
                    ' Rows with Pno1 12 and 30 give "12,30".
                    Do While rsttemprate.EOF <> True
                        If temp5 = "" Then
                            temp5 = rsttemprate.Fields("PNO1").Value
                        Else
                            temp5 = (temp5 & ",") & rsttemprate.Fields("PNO1").Value
                        End If
                        rsttemprate.MoveNext()
                    Loop
                End If
                If Not IsNothing(rsttemprate) Then
                    If rsttemprate.State = 1 Then rsttemprate.Close()
                    rsttemprate = Nothing
                End If

            End If
        End If
        If Not IsNothing(rsttempint) Then
            If rsttempint.State = 1 Then rsttempint.Close()
            rsttempint = Nothing
        End If
        If conselect.State = 1 Then conselect.Close()
        ' The result is the product number list, or an empty string when no lookup ran or it found
        ' no rows.
        Return temp5

    End Function

End Class
