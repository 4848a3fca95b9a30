' Builds a sales report of invoice type SALE, TOUT or both on a caller's form. It opens an ADO
' connection, clears the form, settles the date range and lets the user pick invoice types in a
' picker form. It then turns the picked rows into a type code and pushes an entry onto the
' caller's display stack. It hands the form and type to AS_PreparReport_111211, shows the form,
' and returns the stack and record in retval11. If the picker is rejected or empty, it closes the
' connection and returns nothing.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
    Public Function as_SalesVsCompanyVsSalesMan_111211_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution goes on, so a failed query or grid read
        ' does not stop the function.
        On Error Resume Next
        Dim clspmserror As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim RS1 As ADODB.Recordset, rs As ADODB.Recordset
        Dim cdt3 As Date
        Dim cdt4 As Date
        Dim disp As String
        Dim sqlstmt As String
        Dim slno As Double, tmpsql As String
        ' The connection stays open for the picker and the date checks, and is closed before the
        ' dialog exits, the users2 exit and the normal return.
        cn.Open(constring)

        ' Clears the grid's rows and columns and the caption texts so nothing from an earlier run
        ' is left when the report fills the form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim amt As Double
        Dim ret As Integer
        Dim msgtxt As String
        Dim resp As Integer, TmpText As String
        Dim datefrom As Date, dateto As Date

        Dim compari As String, compariD As String
        Dim ctrlgrp As String, ctrlgrpD As String, cusparty As String, cuspartyD As String


        Dim invtyp As String, invtypD As String, taxconsidered As String
        Dim itmcode As String, itmcodeD As String


        With myform
        .Label3.Text = ""

        Dim filnam As String, fnam As String
        Dim cdt1Prev As Date, cdt2Prev As Date
        Dim UseReportDateUnive2 As Boolean


        Dim strsql As String, recact As Long
        Dim Txtgstno As String, slno1 As Integer
        Dim invtyp1 As String, isnew As Boolean

        Dim cdt1prevm As String, cdt2prevm As String, responseprev As String
        Dim cdt1m As String, cdt2m As String, sqlmstr As String
        Dim cdt3Prev As Date, cdt4Prev As Date, prefix As String
        cdt1 = cddt1
        cdt2 = cddt2
        Dim tmpstr As String, Reply As String


        Dim ConsigneeString As String
        Dim isuserout As Boolean, isUsernew As Boolean, isUserChgName As Boolean, isusernochg As Boolean

        Dim ConsigneeName As String, TransCode As String, TransName As String, Rate As Double

        Dim Lineno As Double
        Dim cdt1Mast As String, cdt2Mast As String
        Dim intMsg As Integer      '' for setting the purpose of date setting
        Dim dateselected As Integer
        Dim file As Object, tmpfilnam As String
        Dim FileNumber As String, invtypbef As String
        Dim tmpqty As Double
        Dim tmpvchtyp As Integer, opbal As Double
        Dim wherestr As String
        Dim tmpinvtyp As String, hdnfldtxt As String
        Dim vchset As String, groupstr As String, orderstr As String
        Dim tmpopbal As Double, LATERBAL As Double
        Dim prefixname As String
        Dim stgrp As String, reactval As Double
        Dim reactad As Double

        Dim sno As Double, tcar As String, temp As Double, temp1 As Double, tmpCode As Object
        Dim its As String
        Dim tmstr As String, tmlen As Integer
        Dim Stkgrp As String
        Dim RETUnit As Double, ContRate As Double
        Dim reactcont As Double
        Dim reatlout As Double
        Dim tmpaccgrp As String


        Dim instance As ADODB.Recordset
        Dim acc As ADODB.Recordset
        ' Without the universal report date, the company table's yearfrom and yearto become the
        ' range whenever either passed date is unset.
        If UseReportDateUniv = False Then
            RS1 = New ADODB.Recordset
            sqlstmt = "SELECT yearfrom, yearto,prefix From company"
            RS1.Open(sqlstmt, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that compares equal to "12:00:00 AM" is midnight with no date part, the
            ' default Date value, so it counts as unset here.
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                cdt1 = RS1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RS1.Fields("yearto").Value
                cdt1.AddDays(1)
                cdt3 = RS1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RS1.Close()
            ' A return of 5 from the date dialog ends the function after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        Dim dispcdt1 As String
        Dim repheading As String

        ' The display strings use month/day/year order.
        dispcdt1 = Format(cdt1, "MM/dd/yyyy")
        Dim dispcdt2 As String
        Dim DSCDT1 As String
        Dim DSCDT2 As String
        dispcdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function
        Dim tmpstring As String
        ' Lists SALE and TOUT as the choices for the picker, whose heading is sqlmstr.
        tmpstring = "|SL|SALE,TOUT"
        Dim strPartyGrp As String
        Dim cnt As Double, resstr As String
        Dim ts As String, ts1 As String
        Dim group As String
        sqlmstr = "Select Invoice Type Report"
        Sk_LoadCusparty(tmpstring, 1, tmpstr, 3600, TmpText, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sqlmstr, "", "", False)
        Dim tprptex As String
        Dim typ As Integer, tprpt As String

        ' A rejected picker, or a grid with no data row, jumps to users2, so the function returns
        ' without filling or showing the form.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo users2
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows <= 1 Then
            GoTo users2
        End If
        ' Reads column 1 of the first two data rows as 1/0 flags. First 1 and second 0 gives typ 1
        ' ("SALE"). First 0 and second 1 gives typ 2 ("TOUT"). Every other pair, both 1 or both 0,
        ' falls to typ 3 ("SALE/TOUT").
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            typ = 1
            tprpt = "SALE"
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            typ = 2
            tprpt = "TOUT"
        Else
            typ = 3
            tprpt = "SALE/TOUT"
        End If

        ' The picker is closed only after its grid has been read.
        SK_FrmCusparty.Close()

        ' Pushes a new entry: column 0 joins the title, "PMS" and 4 with "|", and columns 1 to 5
        ' keep the form, connection string, type and dates needed to run the report again.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Product Wise Report For Sales Man" + "|" + "PMS" + "|" + CStr(4)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(typ)
        DispRecord(DispStack, 4) = CStr(cdt1)
        DispRecord(DispStack, 5) = CStr(cdt2)

        ' The report is prepared with the chosen typ before the form is shown.
        AS_PreparReport_111211(myform, constring, typ, LoginOperator)
        .Show()
        End With
        ' Returns the new stack depth under key "1" and the record array under key "2" for the
        ' caller to read back.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
' Reached only from the picker checks; the connection is closed and the function ends with no
' return value.
users2:
        cn.Close()
    End Function
End Class
