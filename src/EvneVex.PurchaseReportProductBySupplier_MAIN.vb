Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' Clears the grid, settles the date range, asks for invoice types and suppliers, loads the
    ''' chosen suppliers into temp, runs the report and returns retval11 holding the stack depth
    ''' under "1" and the display records under "2". With On Error Resume Next a failing step is
    ''' skipped, not raised.
    ''' </summary>
    Public Function PurchaseReportProductBySupplier_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        'this reporting model
        'distributed first by supplier
        'finally picks up the product and displays
        On Error Resume Next

        Dim k As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""

        myform.text = ""
        Dim str1 As String
        Dim dt1 As String
        Dim dt2 As String
        Dim tempstr2 As String
        Dim templegend As String

        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset

        cdt1 = cddt1
        cdt2 = cddt2

        'when date is not used
        If UseReportDateUniv = False Then


            Dim rs7 As New ADODB.Recordset
            Dim dtemp As Date
            'calls the dateranges window
            str1 = "SELECT yearfrom, yearto,prefix From company"
            rs7.Open(str1, cn, CursorTypeEnum.adOpenStatic)
            ' An unset Date compares equal to "12:00:00 AM", so it counts as blank and the company
            ' year is used.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then  '--blank date field
                cdt1 = rs7.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs7.Fields("yearto").Value
                cdt1.AddDays(1)
                dtemp = rs7.Fields("yearfrom").Value 'taken temporary for displaying
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs7.Close()

            ' A return of 5 means cancel; leaving here adds no display record and returns nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then '---when cancel button is clicked
                cn.Close()
                Exit Function
            End If
        Else
            'when date is being used
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then  '--blank date field
                If Sk_CallDateDialog(constring, 0) = 5 Then '---when cancel button is clicked
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        'check for date fields
        If Not IsDate(cdt1) Then '--blank date field
            cn.Close()
            Exit Function
        End If
        If Not IsDate(cdt2) Then '--blank date field
            cn.Close()
            Exit Function
        End If

        str1 = "|SL|Purchase,TransferIn"

        tempstr2 = "1000"

        Dim list1 As String
        Dim title1 As String

        '-------used for reports by particular party
        list1 = "select party.pname,party.pcode from party where accounttype=2 ORDER BY pname"
        templegend = "2500,1000"
        title1 = "Select Invoice Type Supplier Wise Report"
        Call Sk_LoadCusparty(str1, 1, "Select Type", tempstr2, 1, 1, cn, 0, "", "", list1, 0, "SUPPLIER", templegend, 1, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, title1, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then '--user rejected ?
            cn.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.rows = -1 Then
                Exit Function
            End If
        End If
        '----------- ending the selection procedure---------

        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' Empties temp first so suppliers from an earlier run do not carry into this report.
        rs1.Open("delete * from temp", cn, CursorTypeEnum.adOpenDynamic)
        Dim ccc As Integer 'to keep track of no. of oparator selection
        Dim i As Integer
        ccc = 0
        i = 1
        ' Starts at row 1 to pass the header row.
        While i <= SK_FrmCusparty.MSHFlexGrid2.rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then  'get 1 value represents in checks
                rs2 = Nothing
                rs2 = New ADODB.Recordset
                'take it to a new temp table for later use
                Dim cmd As ADODB.Command
                cmd = New ADODB.Command
                cmd.ActiveConnection = cn
                ' The value goes in as a parameter, so quotes in the text cannot break the
                ' statement.
                ' Each checked supplier gives one temp row: the column 2 text in dstring and
                ' the column 3 number in dinteger.
                cmd.CommandText = "insert into temp (dstring, dinteger ) values( ?, ? )"
                cmd.Parameters.Append(cmd.CreateParameter("dstring", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)))
                cmd.Parameters.Append(cmd.CreateParameter("dinteger", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, , SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)))
                cmd.Execute()
                ccc = ccc + 1
            End If
            i = i + 1
        End While

        'check if a selection has been done or not
        If ccc = 0 Then
            MsgBox("Supplier Not Selected...!!!")
            cn.Close()
            Exit Function
        End If

        'getch checkbox value from flex grid
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            MsgBox("Not Selected...!!!")
            cn.Close()
            Exit Function
        End If


        ' Next slot on the display stack; the entry keeps the title, form, connection string and
        ' both dates, as plain text and as MM/dd/yyyy.
        DispStack = DispStack + 1 's.no.of call of sub on the display stack
        DispRecord(DispStack, 0) = "PRODUCT WISE PURCHASE (SUPPLIER DETAIL)" & "|PMS|" & 3 'report title| report origin form
        DispRecord(DispStack, 1) = myform 'form object
        DispRecord(DispStack, 2) = constring 'form constring of its current connection
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = dt1
        DispRecord(DispStack, 6) = dt2
        Call PurchaseReportProductBySupplier(myform, constring, cdt1, cdt2, dt1, dt2, LoginOperator)

        'saves the record
        retval11.add("1", DispStack)
        retval11.add("2", DispRecord)

        'closes the connection
        cn.Close()

        PurchaseReportProductBySupplier_MAIN = retval11

    End Function

End Class
