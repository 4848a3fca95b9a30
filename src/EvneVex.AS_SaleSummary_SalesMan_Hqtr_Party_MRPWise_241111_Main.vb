' Builds an MRP-wise sale summary by salesman, HQtr or party from a chosen date range and a picked
' list of codes. The dates go into the shared fields cdt1 and cdt2, taking the company year if
' needed and passing through the date dialog. Two Sk_LoadCusparty pickers then run in order, and
' each is read through SK_FrmCusparty before it is closed. The first sets the grouping (ssn) and
' invoice type (ssp). The second gives the code list. The choices are pushed onto the DispRecord
' stack, then AS_RaiseReport_241111 runs, and the shared retval11 carries the stack back.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System
Imports System.Data.SqlClient
Imports EvneVex.EvneVex

Partial Public Class EvneVex


    Function AS_SaleSummary_SalesMan_Hqtr_Party_MRPWise_241111_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement is skipped and the run goes on, so a bad field or form access does
        ' not stop the method.
        On Error Resume Next

        Dim LoadString1, LoadString2, LoadString3, str, str1 As String
        Dim tm1, tm2 As String
        Dim e As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""
        With myform
            .Label3.Text = ""
        End With

        ' cdt1 and cdt2 are shared fields, not locals. The later date text, the stack record and
        ' the report call all read them.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then 'inserted on 04.06.2011
            Dim ss2 As New ADODB.Recordset
            ' The company year bounds are used only when the passed range is unusable.
            str = "SELECT yearfrom, yearto,prefix From company"

            ss2.Open(str, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date equal to the bare midnight time counts as unset, just like a non-date, so the
            ' range falls back to the company year.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Dim t11 As Date
                cdt1 = ss2.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = ss2.Fields("yearto").Value
                cdt1.AddDays(1)
                t11 = ss2.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            ss2.Close()
            ' A return of 5 from the date dialog ends the run, and the connection is closed first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv true, the dialog is shown only when the passed range is
            ' unusable.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' These are month-first text forms, so a 5 April date becomes 04/05 followed by the year.
        tm1 = Format(cdt1, "MM/dd/yyyy")
        tm2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If Not (IsDate(cdt1)) Then
            Exit Function
        End If


        If Not (IsDate(cdt2)) Then
            Exit Function
        End If


        Dim titlestring As String
        ' The first picker offers three grouping choices and two invoice types (SALE, TOUT).
        LoadString1 = "|SL|SALESMAN,HQtr,PARTY"
        Dim Fld11, Fld12, Fld13 As String
        Dim LoadString4 As String
        LoadString4 = "|SL|SALE,TOUT"

        titlestring = "Select Invoice Type Report"
        Call Sk_LoadCusparty(LoadString1, 1, LoadString3, LoadString2, str1, 2, cn, 0, "", "", LoadString4, 1, Fld13, Fld12, Fld11, 1, cn, "", 0, "", "", "", 0, Nothing _
                    , "", 0, "", "", "", 0, Nothing _
                    , "", 0, 0, 0, 0, 0, 0, 0, False, titlestring, "", "", False)
        ' Rejecting the picker, or a grid holding only its header row, ends the run after closing
        ' the connection.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        Dim ssn As Integer = 1
        Dim ssp As Integer = 3
        ' Row 1 maps to salesman (1), row 2 to HQtr (3) and row 3 to party (2). Later rows
        ' override earlier ones, so if rows 1 and 3 are both checked, ssn ends as 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
            ssn = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            ssn = 3
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            ssn = 2
        End If
        ' ssp is 1 when only the first type is checked and 2 when only the second is. Both or
        ' neither leaves it at 3.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 0 Then
            ssp = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                ssp = 2
            End If
        End If
        ' The form is closed only after both grids have been read.
        SK_FrmCusparty.Close()

        ' Salesmen are party rows with accounttype 30 and parties are those with accounttype 1.
        ' HQtrs come from the district table.
        If ssn = 1 Then
            LoadString1 = "Select pname,pcode,address1,address2,city,state,email from party where accounttype=30 order by pname"
            LoadString3 = "SALESMAN NAME,CODE,ADDRESS1,ADDRES2,CITY,STATE,EMAIL"
            LoadString2 = "3600"
            str1 = "0"
            titlestring = "Select SalesMan Wise Report"
        Else
            If ssn = 2 Then
                LoadString1 = "Select pname,pcode,address1,address2,city,state,email from party where accounttype=1 order by pname"
                LoadString3 = "PARTY NAME,CODE,ADDRESS1,ADDRES2,CITY,STATE,EMAIL"
                LoadString2 = "3600"
                str1 = "0"
                titlestring = "Select Party Wise Report"
            Else
                If ssn = 3 Then
                    LoadString1 = "Select districtname,districtno from district order by districtname"
                    LoadString3 = "HQtr NAME,CODE"
                    LoadString2 = "3600"
                    str1 = "0"
                    titlestring = "Select HQtr Wise Report"
                End If
            End If
        End If

        ' The eighth argument is 0 for the HQtr list and 1 for the party-based lists.
        Call Sk_LoadCusparty(LoadString1, 0, LoadString3, LoadString2, str1, 1, cn, IIf(ssn = 3, 0, 1), "", "", "", 0, "", "", "", 0, Nothing _
                  , "", 0, "", "", "", 0, Nothing _
                  , "", 0, "", "", "", 0, Nothing _
                  , "", 0, 0, 0, 0, 0, 0, 0, False, titlestring, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        Dim fl As Boolean = False
        Dim kn As Integer = 0
        Dim CustomerString As String
        ' Column 3 of each checked row is joined with commas. With codes A, B and C and only B
        ' checked, CustomerString is "B" and fl is True.
        For e = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(e, 1)) = 1 Then
                If CustomerString = "" Then
                    CustomerString = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(e, 3)
                Else
                    CustomerString = CustomerString & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(e, 3)
                End If
                kn = 1
                fl = True
            End If
        Next
        ' When nothing is checked, every listed code is used, so A, B and C give "A,B,C" and fl
        ' stays False unless Check1 is checked.
        If kn = 0 Then
            For e = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CustomerString = "" Then
                    CustomerString = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(e, 3)
                Else
                    CustomerString = CustomerString & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(e, 3)
                End If
                kn = 1
            Next
        End If


        ' An empty list ends the run here.
        If CustomerString = "" Then cn.Close() : Exit Function
        If SK_FrmCusparty.Check1.Checked = True Then
            fl = True
        End If
        SK_FrmCusparty.Close()
        ' DispStack is passed ByVal, so the new depth reaches the caller only through the returned
        ' collection.
        DispStack = DispStack + 1
        ' Column 0 holds the report title, the PMS tag and 3. Columns 1 to 10 keep the same values
        ' passed to AS_RaiseReport_241111 below.
        DispRecord(DispStack, 0) = "SM-HQ-PY MRP WISE SALE RPT|PMS|" + CStr(3)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = tm1
        DispRecord(DispStack, 6) = tm2
        DispRecord(DispStack, 7) = CustomerString
        DispRecord(DispStack, 8) = CStr(fl)
        DispRecord(DispStack, 9) = CStr(ssp)
        DispRecord(DispStack, 10) = CStr(ssn)


        Call AS_RaiseReport_241111(myform, constring, cdt1, cdt2, tm1, tm2, CustomerString, fl, ssp, ssn, LoginOperator)
        myform = Nothing

        ' retval11 is shared, so it is cleared first. It then holds only key "1" (the new depth)
        ' and key "2" (the record array).
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function

End Class
