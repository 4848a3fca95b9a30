' Builds a purchase interest report from choices made in a selection dialog. It settles a date
' range, either from the caller or from the company year, and then opens a dialog listing invoice
' types, parties and the simple or compound interest kind. The ticks in that dialog's grids become
' numeric codes and a comma-separated party list. Those values are pushed onto the caller's
' display stack and passed to NK_interest_PURCHASE, which fills the form. The function then
' returns retval11, carrying the new stack depth and the record array.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex

Public Function NK_interest_PURCHASE_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error, such as a failed query or an unreadable grid cell, is skipped, so
        ' later variables may simply keep their default values.
        On Error Resume Next
        Dim i As Object
        'ERROR LOGING
        Dim j As Object
        Dim RSet As New clsPmsErrorLog
        Dim mscn As New ADODB.Connection
        mscn.Open(constring)
        Dim cdt As Date
        ' The form's grid, label and caption are cleared before the report fills them again.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim dtpstart As String
        Dim dtpend As String
        Dim herror As String
        Dim descname As String
        Dim destname As String
        Dim valuename As String
        Dim allname As String
        Dim valuname As String
        Dim captname As String
        Dim accountgrp As String
        Dim partyquery As String
        Dim gstname As String
        Dim allitem As String
        Dim cap, cond6, cond7, cond8, cond9 As String
        Dim di As Integer
        Dim invoice, flagvalu1, flagvalu2, flagvalu3, flagvalu4, code, flagvalu5 As Integer
        Dim head As String
        Dim limit As String
        Dim gst As String
        'DATE INITIALIZE
        Dim yrflds As ADODB.Recordset
        Dim datestart, dateend As String
        Dim cddtf1, cddtf2 As Date
        Dim fy As Date
        Dim accvalue As String

        Dim cdrsetloc As New ADODB.Recordset
        cdt1 = cddt1
        cdt2 = cddt2
        ' Without the universal report date, an unset date (a Date with no value reads as
        ' "12:00:00 AM") is replaced by the company's yearfrom and yearto; fy keeps yearfrom and
        ' is later stored in slot 10 and passed on.
        If Not UseReportDateUniv Then
            yrflds = New ADODB.Recordset
            dateend = "SELECT yearfrom, yearto,prefix From company"
            yrflds.Open(dateend, mscn, ADODB.CursorTypeEnum.adOpenStatic)

            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = yrflds.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = yrflds.Fields("yearto").Value
                cdt1.AddDays(+1)
                fy = yrflds.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            yrflds.Close()
            ' A return value of 5 from the date dialog ends the function without producing a
            ' report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                mscn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    mscn.Close()
                    Exit Function
                End If

            End If
        End If
        ' Month-first text copies of the range are passed to the report alongside the Date values
        ' themselves.
        dtpstart = Format(cdt1, "MM/dd/yyyy")
        dtpend = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        invoice = 1 ''' 1 FOR PURCHASE

        'Code For Selection Part
        descname = "|SL|PURCHASE, TRANSFERIN"
        destname = "SELECT TYPE"
        valuename = "3500"
        allname = "1"
        partyquery = "select party.pname as pname, party.pcode as pcode from party where party.accounttype=2 order by pname"
        captname = "PARTY NAME, PARTY CODE"
        valuname = "3500,2000"
        accvalue = "1,1"
        gstname = "|SL|SIMPLE INTEREST, COMPOUND INTEREST"
        head = "SELECT INTEREST"
        limit = "3500"
        gst = "1"
        herror = " Select Invoice Type Party Wise "
        ' The dialog gets three option lists: purchase or transfer-in invoice types, parties
        ' returned by partyquery (accounttype 2, ordered by name), and the interest kind; the
        ' comma-separated numbers set column widths per list.
        SK_ModCusparty.Sk_LoadCusparty(descname, 1, destname, valuename, allname, 1, mscn, 0, "", "", partyquery, 0, captname, valuname, allname, 1, mscn, gstname, 1, head, limit, gst, 2, mscn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, herror, "", "", False)

        ' If the dialog's reject box is ticked, every step below is skipped and the function ends
        ' at the final close.
        If SK_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' And binds tighter than Or, so both invoice rows ticked or neither gives di = 3; for
            ' example, row 1 = 1 and row 2 = 0 gives di = 1.
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                di = 3
            Else
                If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then 'description grid 1 only
                    di = 1
                Else
                    If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then 'description grid 2 only
                        di = 2
                    End If
                End If
            End If
            flagvalu1 = 0
            'PRINTS SELECTED PARTY
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                mscn.Close()
                Exit Function
            Else
                ' Column 3 of each ticked row is joined with commas, so ticked rows holding A1 and
                ' B2 give "A1,B2"; flagvalu1 counts the ticks.
                For j = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1) = 1 Then
                        If accountgrp = "" Then
                            accountgrp = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                        Else
                            accountgrp = accountgrp & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                        End If
                        code = code + 1
                        flagvalu1 = flagvalu1 + 1
                    End If
                Next
            End If
            ' When no party is ticked, every row is taken, so an empty selection means all
            ' parties.
            If flagvalu1 = 0 Then
                For j = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If accountgrp = "" Then
                        accountgrp = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                    Else
                        accountgrp = accountgrp & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                    End If
                    code = code + 1
                Next
            End If
            'FOR INVOICE TYPE
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then 'description grid 1 only
                flagvalu3 = 1
            Else
                If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then 'description grid 2 only
                    flagvalu3 = 2
                End If
            End If
            If accountgrp = "" Then
                mscn.Close()
                Exit Function
            End If
            ' DispStack is passed ByVal, so the caller only sees the new depth through retval11;
            ' writes into the DispRecord array do reach the caller's array.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "COMPANY WISE DUE DATE INTEREST|PMS|" & 5
            DispRecord(DispStack, 1) = myform 'form caption
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = dtpstart
            DispRecord(DispStack, 4) = dtpend
            DispRecord(DispStack, 5) = CStr(cdt1) 'datestart
            DispRecord(DispStack, 6) = CStr(cdt2) 'dateend
            DispRecord(DispStack, 7) = CStr(di) 'description
            DispRecord(DispStack, 8) = accountgrp 'party name
            DispRecord(DispStack, 9) = CStr(flagvalu3) 'invoice type
            DispRecord(DispStack, 10) = CStr(fy)


            If IsDBNull(accountgrp) Or accountgrp = "" Then
                Exit Function
            Else
                ' Every chosen value, including both date forms, goes to NK_interest_PURCHASE,
                ' which fills myform.
                NK_interest_PURCHASE(myform, constring, dtpstart, dtpend, cdt1, cdt2, di, accountgrp, flagvalu3, fy, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            End If
            ' Key "1" holds the stack depth and key "2" holds the record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            mscn.Close()
            Return retval11
        End If
        mscn.Close()
        Exit Function

    End Function

End Class
