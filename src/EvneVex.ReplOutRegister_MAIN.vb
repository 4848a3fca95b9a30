Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Collections.Specialized
Imports ADODB
Imports System.Data.SqlClient
Imports Microsoft.Win32
Partial Public Class EvneVex
#Region "Replacement out For Party Wise Reports"

	''' <summary>
	''' Settles the date range, lets the operator pick parties, records the choice on the display
	''' stack and runs the register. DispStack is passed ByVal, so the new stack depth reaches the
	''' caller only through the returned dictionary.
	''' </summary>
	Public Function ReplOutRegister_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String,Optional ByVal RptMenuPath As String="", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
		''* THIS SECTION IS USED TO CALL THAT FORM TO DISPLAY ALL PARTIES
		On Error Resume Next
Dim clsPmsErrorlg As New clsPmsErrorLog
Dim mycn As New ADODB.Connection

		mycn.Open(constring)
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.label3.text = ""
		myform.text = ""
		Dim mysql As String
		Dim myfilter1 As String = ""
		Dim myfilter2 As String = ""
		Dim myfilter1txt As String = ""
		Dim myfilter2txt As String = ""
        'Added on 12 May 2009 For year closing
		Dim cnt1 As Integer = 0
        Dim cnt2 As Integer = 0
		Dim cnt3 As Integer = 0
		Dim myfilter3 As String
        Dim toyear As Date
		Dim cnt4 As Integer = 0

cdt1 = cddt1
cdt2 = cddt2
		If UseReportDateUniv = False Then
			Dim myrs As New ADODB.Recordset
			mysql = "SELECT yearfrom, yearto,prefix From company"
			myrs.Open(mysql, mycn, CursorTypeEnum.adOpenStatic)
			' A midnight-only date is taken as not supplied. The range then comes from the first
			' company row's yearfrom and yearto.
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				cdt1 = myrs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = myrs.Fields("yearto").Value
				cdt1.AddDays(1)
                toyear = myrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			myrs.Close()
			' When the date dialog returns 5, the routine stops before any party is listed.
			If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then mycn.Close() : Exit Function
		Else

			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then mycn.Close() : Exit Function
			Else
			End If

		End If
        Dim lblrptdatefrom As String
        Dim lblrptdateto As String
        ' Labels are month-first and zero-padded, so day 5 of month 3 reads "03/05/" followed by
        ' the four-digit year.
        lblrptdatefrom = Format(cdt1, "MM/dd/yyyy")
        lblrptdateto = Format(cdt2, "MM/dd/yyyy")
        
		cddt1 = cdt1
		cddt2 = cdt2

       
        Dim sqlstring As String
		Dim widthstring As String
		Dim visiblestring As String
		Dim colheading As String

        ' Only account types 1 and 2 are offered, sorted by name.
        sqlstring = "select party.PNAME,PARTY.PCODE from party where accounttype=1 or accounttype=2 ORDER BY PNAME"
        widthstring = "5000,2000"
		visiblestring = "1,1"
		colheading = "PARTY NAME, PCODE"


        'Sk_LoadCusParty(sqlstring, width, column hdr, colwidth, columnvisiblity , SortOrder[0 =ASC, 1 =DESC], OpenedConnection, focuscolumn number, code1, code2, code3, column value, return control name[0 - textfor1 & textfor2, text3, text4], column type[0= text or 1=currency], column value, return control name[0 - textfor1 & textfor2, text3, text4], column type[0= text or 1=currency], column value, return control name[0 - textfor1 & textfor2, text3, text4], column type[0= text or 1=currency], column value, return control name[0 - textfor1 & textfor2, text3, text4], column type[0= text or 1=currency], column value, return control name[0 - textfor1 & textfor2, text3, text4], column type[0= text or 1=currency], column value, return control name[0 - textfor1 & textfor2, text3, text4], column type[0= text or 1=currency], column value, return control name[0 - textfor1 & textfor2, text3, text4], column type[0= text or 1=currency], column value, return control name[0 - textfor1 & textfor2, text3, text4], column type[0= text or 1=currency], column value, return control name[0 - textfor1 & textfor2, text3, text4], column type[0= text or 1=currency], caption format string [SK_[IMPORT]_[REPORTNAME]_<"Select Ledger Account">],CodeOrName[1(Code) or 0(Name)], parentform,thecontrol name etc..)
        Sk_LoadCusparty(sqlstring, 0, colheading, widthstring, visiblestring, 1, mycn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Party Wise Report ", "", "",False)
		' A ticked reject box means the operator cancelled the party selection.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mycn.Close()
            Exit Function
        End If
		'for filter party code

		Dim i, j, k, l, m As Object
		Dim stritemcode As String = ""
		Dim stritemname As String = ""
		Dim stracname1 As String = ""
		Dim stracname2 As String = ""
		Dim txtnew4string As String = ""
		Dim savefilteritem As String = ""
		Dim savefilteracname1 As String = ""
		Dim savefilteracname2 As String = ""
		Dim savefiltertdate As String = ""
		Dim savefilterusername As String = ""
		Dim txtsavefilteritem As String = ""

		Dim txtsavefilteritemcount As Integer = 0
		Dim txtsavefilteritemlen As Integer = 0
		Dim branchcode As Integer = 0
        Dim isfilter As Integer = 0
        cnt1 = 0
		' A single row is the header alone, so there are no parties to report.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then mycn.Close() : Exit Function
		For m = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			' Column 1 holds the tick flag and column 3 the PCODE. Ticked codes 12 and 40 give
			' "12,40".
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(m), 1) = 1 Then

				If stritemcode = "" Then
					stritemcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(m), 3)
				Else
                    stritemcode = stritemcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(m), 3)
				End If
				txtsavefilteritemcount = txtsavefilteritemcount + 1
                isfilter = isfilter + 1
				cnt1 = cnt1 + 1
			End If
		Next m
		' With nothing ticked, every listed party is taken, built into the same comma-separated
		' list.
		If cnt1 = 0 Then
			For m = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If stritemcode = "" Then
					stritemcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(m), 3)
				Else
                    stritemcode = stritemcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(m), 3)
				End If
				txtsavefilteritemcount = txtsavefilteritemcount + 1
			Next m
		End If
		SK_FrmCusparty.Close()

		mycn.Close()

		'For Registration
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "Replace Out Report All|PMS|" & 5
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = lblrptdatefrom
		DispRecord(DispStack, 4) = lblrptdateto
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = stritemcode
		DispRecord(DispStack, 8) = CStr(cnt2)
		DispRecord(DispStack, 9) = CStr(toyear)

		ReplOutRegister(myform,constring, lblrptdatefrom, lblrptdateto , cdt1, cdt2, stritemcode, cnt2 , toyear,LoginOperator,RptMenuPath,RptLegend, LetterFormat)

		' ListDictionary.Add rejects an existing key, so "1" and "2" must not already be in
		' retval11.
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		Return retval11

    End Function
#End Region
End Class
