' Runs a party- and brand-wise sale report by settling a date range, walking the user through two
' selection dialogs, and passing the chosen filters to AS_RaiseReport_231111. Control goes from
' the date dialog to a party dialog, which also fixes the product level and invoice type, then to
' a dialog for that product level. Any cancel or empty grid closes the connection and returns
' Nothing. The date range is shared through Module1.cdt1 and Module1.cdt2, and each dialog's
' choices are read from SK_FrmCusparty grids before that form is closed.
Imports ADODB

Partial Public Class EvneVex


#Region " AS_SaleReport_Party_BrandWise_231111_Main"
    'cmd - Function - Command Module - 664 : 7084  

    Function AS_SaleReport_Party_BrandWise_231111_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Resume Next covers only the creation of the error logger; the GoTo below replaces it for
        ' the rest of the function.
        On Error Resume Next

        Dim i As Object

        Dim myerror As New clsPmsErrorLog

        On Error GoTo AS_SaleReport_Party_BrandWise_231111_Main_Err

        Dim sqlquery, sdt1, sdt2 As String


        Dim cn As Connection

        cn = New Connection

        cn.Open(constring)
        ' Clears the target form's grid, label and caption so a cancelled run leaves no stale
        ' output behind.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        Dim rs As Recordset
        rs = New Recordset

        Dim storepartylimit As Date

        Dim wchk As Object

        wchk = 0

        Dim fshow As Object

        fshow = myform

        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        If UseReportDateUniv = False Then

            Dim rs1 As Recordset
            rs1 = New Recordset
            sqlquery = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(sqlquery, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A Date that is still at its default value of midnight counts as unset, so the
            ' company's financial year is used as the default range instead.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = CDate("12:00:00 AM") Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = CDate("12:00:00 AM") Then
                Module1.cdt1 = CDate(rs1.Fields("yearfrom").Value)
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = CDate(rs1.Fields("yearto").Value)
                Module1.cdt1.AddDays(1)
                storepartylimit = CDate(rs1.Fields("yearfrom").Value)
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            rs1.Close()

            ' The date dialog works on Module1.cdt1 and Module1.cdt2, and a result of 5 ends the
            ' run with the connection closed.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function

        Else

            ' With universal report dates, the dialog appears only when either date is unset.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = CDate("12:00:00 AM") Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = CDate("12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function

            End If
        End If

        sdt1 = Format(Module1.cdt1, "MM/dd/yyyy")
        sdt2 = Format(Module1.cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies, not the
        ' caller's values.
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2

        Dim SqlQuery1, cpartyNameList, cPartyCodeList, cCatagoryNameList, cCatagoryCodeList, cSubCatagoryNameList, cSubCatagoryCodeList, _
            cTypeNameList, cTypeAlignList, cTypeCodeList, cCatagoryHeaderList, cCatagoryWidthList, cCatagoryAlignList As String

        SqlQuery1 = "Select pname,pcode from party where accounttype=1 order by pname"
        cPartyCodeList = "PARTY NAME,CODE"
        cpartyNameList = "3600"
        cTypeCodeList = "0"
        cSubCatagoryNameList = "|SL|BRAND,SUB BRAND,GROUP,SUB GROUP"
        cSubCatagoryCodeList = "TYPE"
        cTypeNameList = "3600"
        cTypeAlignList = "0"
        cCatagoryNameList = "|SL|SALE,TOUT"
        cCatagoryCodeList = "Select Invoice Type / Party Name / Brand"

        ' The first dialog lists the account-type-1 parties, with a level choice among brand, sub
        ' brand, group and sub group, and an invoice-type choice between SALE and TOUT.
        Sk_LoadCusparty(SqlQuery1, 0, cPartyCodeList, cpartyNameList, cTypeCodeList, 1, cn, 0, "", "", cSubCatagoryNameList, 1, cSubCatagoryCodeList, cTypeNameList, cTypeAlignList, 2, cn, cCatagoryNameList, 1, cCatagoryHeaderList, cCatagoryWidthList, cCatagoryAlignList, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cCatagoryCodeList, "", "", False)
        ' The report stops if the dialog was rejected or its grid holds only the header row.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        End If

        Dim clocationList, cPartyList As String
        Dim INDEX1, cType_Int, cCatagory_Int As Integer

        clocationList = ""

        INDEX1 = 1
        cType_Int = 1
        cCatagory_Int = 3
        ' Builds a comma-joined list of column 3 values from the rows whose column 1 is 1. For
        ' example, checked rows with codes 12 and 40 give "12,40".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If (Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1) Then
                If clocationList = "" Then
                    clocationList = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    clocationList = clocationList & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                wchk = 1
            End If
        Next i

        ' If no row is checked, every row is included, so an empty selection means all rows.
        If wchk = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If clocationList = "" Then
                    clocationList = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    clocationList = clocationList & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
            Next i
        End If

        ' wchk is reset so it can be reused to track checked rows in the second dialog.
        wchk = 0

        ' The checks run in order, so the last checked level wins. If rows 2 and 4 are both
        ' checked, INDEX1 is 4. If none is checked, it stays 1 (brand).
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            INDEX1 = 1
        End If

        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            INDEX1 = 2
        End If

        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
            INDEX1 = 3
        End If

        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
            INDEX1 = 4
        End If

        ' cCatagory_Int is 1 for SALE only and 2 for TOUT only. When both or neither are checked,
        ' it stays 3.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
            cCatagory_Int = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            cCatagory_Int = 2
        End If

        ' The form has to be closed only after all three grids have been read.
        SK_FrmCusparty.Close()

        ' INDEX1 picks the prodlevel table and the column caption for the second dialog.
        If INDEX1 = 1 Then

            SqlQuery1 = "Select sname,sno from prodlevel1 order by sname"
            cPartyCodeList = "BRAND NAME,CODE"
            cpartyNameList = "3600"
            cTypeCodeList = "0"
            cCatagoryCodeList = "Select Brand"

        ElseIf INDEX1 = 2 Then

            SqlQuery1 = "Select sname,sno from prodlevel2 order by sname"
            cPartyCodeList = "SUB BRAND NAME,CODE"
            cpartyNameList = "3600"
            cTypeCodeList = "0"
            cCatagoryCodeList = "Select Sub Brand"

        ElseIf INDEX1 = 3 Then

            SqlQuery1 = "Select sname,sno from prodlevel3 order by sname"
            cPartyCodeList = "GROUP NAME,CODE"
            cpartyNameList = "3600"
            cTypeCodeList = "0"
            cCatagoryCodeList = "Select Group"

        ElseIf INDEX1 = 4 Then


            SqlQuery1 = "Select sname,sno from prodlevel4 order by sname"
            cPartyCodeList = "SUB GROUP NAME,CODE"
            cpartyNameList = "3600"
            cTypeCodeList = "0"
            cCatagoryCodeList = "Select Sub Group"

        End If

        ' This overwrites the per-level title, so the dialog shows the combined title whatever
        ' level was chosen.
        cCatagoryCodeList = "Select Brand/Sub Brand/Group/Sub Group"

        Sk_LoadCusparty(SqlQuery1, 0, cPartyCodeList, cpartyNameList, cTypeCodeList, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cCatagoryCodeList, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        End If

        Dim isbrand As Boolean
        isbrand = False

        ' isbrand becomes True only when at least one item was explicitly checked. If the all-rows
        ' fallback below is used, it stays False.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If (Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1) Then
                If cPartyList = "" Then
                    cPartyList = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    cPartyList = cPartyList & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                wchk = 1
                isbrand = True
            End If
        Next i


        If wchk = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cPartyList = "" Then
                    cPartyList = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    cPartyList = cPartyList & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
            Next i
        End If

        ' Reached when the chosen level's table returned no codes at all.
        If cPartyList = "" Then
            cn.Close()
            Exit Function
        End If

        SK_FrmCusparty.Close()

        ' Pushes a new display record holding the report title tag, form, connection string,
        ' dates, both code lists and the three choices, so the report can be raised again later.
        ' DispStack is ByVal, so the caller sees the new depth only through retval11.
        DispStack += 1
        DispRecord(DispStack, 0) = "BRAND PARTY WISE REPORT|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(Module1.cdt1)
        DispRecord(DispStack, 4) = CStr(Module1.cdt2)
        DispRecord(DispStack, 5) = clocationList
        DispRecord(DispStack, 6) = cPartyList
        DispRecord(DispStack, 7) = CStr(isbrand)
        DispRecord(DispStack, 8) = CStr(cCatagory_Int)
        DispRecord(DispStack, 9) = CStr(INDEX1)

        ' Builds the report from the same values just pushed, so the stack entry matches what is
        ' shown.
        AS_RaiseReport_231111(myform, constring, Module1.cdt1, Module1.cdt2, clocationList, cPartyList, isbrand, cCatagory_Int, INDEX1, _
                               LoginOperator)

        fshow.Show()
        fshow = Nothing

        ' retval11 is shared and is cleared before each use. Key "1" holds the stack depth and key
        ' "2" holds the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn.Close()

        AS_SaleReport_Party_BrandWise_231111_Main = retval11

        Exit Function
AS_SaleReport_Party_BrandWise_231111_Main_Err:

        ' Logs the failure under this command's identifier. The function then returns Nothing,
        ' just as it does on the cancel paths.
        myerror.PmsErrorMsgWrite("cmd - Function - Command Module - 664 : 7084_Err", wstuid, constring)
        ' The connection is closed only if it was created and opened before the error happened.
        If cn IsNot Nothing AndAlso cn.State = ObjectStateEnum.adStateOpen Then cn.Close()

        Exit Function


    End Function
#End Region
End Class
