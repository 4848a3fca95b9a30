' Collects the settings for a company/party/product comparative report and then runs it. A date
' range is settled first, either from the supplied dates, the company year or a date dialog. Two
' passes through the shared SK_FrmCusparty selection form follow: the first picks the date type,
' companies, a second party list and the grouping option; the second picks products of those
' companies. The choices become quoted or numeric lists, are pushed onto DispRecord so the report
' can be recalled, and are passed to SK_CompPartyProductReport. The first pass's grids must be
' read before the second SK_LoadCusparty call reuses the same form.
Imports ADODB
Imports System.Collections.Specialized
Partial Public Class EvneVex
    Public Function SK_CompPartyProductReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String) As Object
        On Error Resume Next
        Dim z As Object
        Dim plog As New clsPmsErrorLog
        Dim db As New ADODB.Connection
        db.Open(constring)
        ' Empties the caller's grid and caption so nothing from an earlier report stays visible if
        ' this run is cancelled.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim RsOfficer As New ADODB.Recordset
        Dim RsCategory As New ADODB.Recordset
        Dim RsProduct As New ADODB.Recordset
        Dim RsParty As New ADODB.Recordset
        ' The working range lives in cdt1 and cdt2, which every later step reads instead of the
        ' parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsCmpInfo As New ADODB.Recordset
            Dim sql As String
            sql = "SELECT yearfrom, yearto,prefix From company"
            rsCmpInfo.Open(sql, db, CursorTypeEnum.adOpenStatic)
            ' A Date that was never set compares equal to "12:00:00 AM", so this test catches
            ' ranges that were not supplied and falls back to the company year.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsCmpInfo.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCmpInfo.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim gyear As Integer = rsCmpInfo.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCmpInfo.Close()
            ' On this branch the date dialog is always shown; a result of 5 ends the function,
            ' which then returns Nothing.
            If SK_CallDateDialog(constring, 0) = 5 Then
                db.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the dialog appears only when a date is missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then
                    db.Close()
                    Exit Function
                End If
            End If
        End If
        Dim tdt1 As String
        Dim tdt2 As String
        ' Month-first text copies of the range are passed to the report alongside the Date values.
        tdt1 = Format(cdt1, "MM/dd/yyyy")
        tdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim cusparty As String
        Dim colwidth1 As String
        Dim listqry1 As String
        Dim combolist1 As String
        Dim totrows1b As String
        Dim colwidth1b As String
        Dim listqry1b As String
        Dim cusparty2 As String
        Dim totrows1a As String
        Dim SelectRows1a As String
        Dim totrows1 As String
        Dim cusparty3 As String
        Dim totrows2 As String
        Dim colwidth2 As String
        Dim listqry2 As String
        Dim SelectRows2 As String
        Dim cusparty6 As String
        ' These strings are used only by their position in the SK_LoadCusparty call, not by their
        ' names. combolist1 lists companies that own at least one product, listqry1b lists parties
        ' whose accounttype is 1, and cusparty3 offers the party-wise and product-wise grouping
        ' choices.
        cusparty = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        listqry1 = "SELECT"
        totrows1 = "3000"
        colwidth1 = "1"
        combolist1 = "Select Distinct Party.Pname From Party INNER JOIN Product On Product.Company = Party.Pcode Order By Party.Pname"
        cusparty6 = "COMPANY"
        totrows1b = "3500"
        colwidth1b = "1"
        listqry1b = "Select Party.Pname From Party Where Party.accounttype = (1) Order By Party.Pname"
        cusparty2 = "SALES PARTY"
        totrows1a = "3500"
        SelectRows1a = "1"
        cusparty3 = "|SL|PARTY WISE,PRODUCT WISE"
        totrows2 = "GROUP OPTION"
        colwidth2 = "3000"
        SelectRows2 = "1"
        listqry2 = "Select Invoice/ Company Party Product Wise"
        SK_LoadCusparty(cusparty, 1, listqry1, totrows1, colwidth1, 1, db, 0, "", "", combolist1, 0, cusparty6, totrows1b, colwidth1b, 1, db, listqry1b, 0, cusparty2, totrows1a, SelectRows1a, 1, db, cusparty3, 1, totrows2, colwidth2, SelectRows2, 2, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, listqry2, "", "", False)
        ' A ticked cbCheckReject means the form was dismissed, so the function closes the
        ' connection and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            db.Close()
            Exit Function
        Else
            Dim ijk As Integer
            Dim partytag As String
            Dim producttag As String
            Dim datetype As Integer
            ' Row 1 alone gives datetype 1 and row 2 alone gives 2. Both rows ticked, or neither,
            ' gives 3.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    datetype = 3
                Else
                    datetype = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    datetype = 2
                Else
                    datetype = 3
                End If
            End If
            ' ijk turns to 5 once any row is ticked. If no row is ticked, every row is taken.
            ' Example: rows A, B and C with only B ticked give "'B'", and with none ticked give
            ' "'A','B','C'".
            ijk = 0
            For z = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 1) = 1 Then
                    ijk = 5
                    Exit For
                End If
            Next
            For z = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If ijk = 0 Or SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 1) = 1 Then
                    If partytag = "" Then
                        ' Embedded apostrophes are doubled so the name stays one SQL literal, e.g.
                        ' O'Neil becomes 'O''Neil'.
                        partytag = "'" + Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 2), "'", "''") + "'"
                    Else
                        partytag = partytag + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 2), "'", "''") + "'"
                    End If
                End If
            Next
            ijk = 0
            ' The third grid is read the same way into producttag: a ticked subset, or every row
            ' when nothing is ticked.
            For z = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(z, 1) = 1 Then
                    ijk = 5
                    Exit For
                End If
            Next
            For z = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If ijk = 0 Or SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(z, 1) = 1 Then
                    If producttag = "" Then
                        producttag = "'" + Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(z, 2), "'", "''") + "'"
                    Else
                        producttag = producttag + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(z, 2), "'", "''") + "'"
                    End If
                End If
            Next
            Dim option1 As Integer
            ' If neither row is ticked, option1 stays 0. Row 2 is checked last, so it wins when
            ' both are ticked.
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                option1 = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                option1 = 2
            End If
            Dim listqry11 As String
            Dim colwidth11 As String
            Dim listqry12a As String
            Dim combolist11 As String
            Dim productcode As String
            ' Restricts the product list to products whose Company code belongs to a party chosen
            ' in the first grid.
            listqry11 = "SELECT Product.Pno1 , Product.Pno ,Product.Pname, Product.Groupname,Party.Pname From Product INNER JOIN Party On Product.Company = Party.Pcode Where Party.Pname In (" + partytag + ") Order By Product.Pname"
            colwidth11 = "NO,CODE,PRODUCT NAME,GROUP NAME,COMPANY"
            listqry12a = "1000,1200,3000,2000,3000"
            combolist11 = "1,1,1,1,1"
            listqry2 = "Product Company Wise"
            ' This call reloads SK_FrmCusparty, so from here on MSHFlexGrid1 holds product rows
            ' rather than the date-type choices.
            SK_LoadCusparty(listqry11, 0, colwidth11, listqry12a, combolist11, 1, db, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, listqry2, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                db.Close()
                Exit Function
            End If
            ijk = 0
            For z = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(z, 1) = 1 Then
                    ijk = 5
                    Exit For
                End If
            Next
            For z = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If ijk = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(z, 1) = 1 Then
                    If productcode = "" Then
                        ' Val turns column 2 into a number and yields 0 for text that is not
                        ' numeric. The list is left unquoted, e.g. "12,15".
                        productcode = Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(z, 2))
                    Else
                        productcode = productcode & "," & Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(z, 2))
                    End If
                End If
            Next
            ' DispStack is passed ByVal, so this increment reaches the caller only through
            ' retval11 below.
            DispStack = DispStack + 1
            ' Slot 0 holds the title tag, and slots 1 to 11 hold the report's arguments in call
            ' order so the report can be rebuilt from the record.
            DispRecord(DispStack, 0) = "Company/Party Wise Comparative Analysis|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = tdt1
            DispRecord(DispStack, 4) = tdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(datetype)
            DispRecord(DispStack, 8) = partytag
            DispRecord(DispStack, 9) = producttag
            DispRecord(DispStack, 10) = CStr(option1)
            DispRecord(DispStack, 11) = productcode
            SK_CompPartyProductReport(myform, constring, tdt1, tdt2, cdt1, cdt2, datetype, partytag, producttag, option1, productcode, LoginOperator)
            ' retval11 is cleared first so earlier keys do not linger. It then returns the new
            ' stack depth under "1" and the record array under "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            db.Close()
            Return retval11
        End If
    End Function
End Class
