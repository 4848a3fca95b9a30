' Fills a form's flex grid with a money receipt register for a date range, read through ADODB from
' the money, moneydetail and party tables. The routine picks a summary layout (one row per date or
' month holding debit and credit totals) or a detail layout (a row per receipt and per extra
' detail line, with subtotals per date or month). It sets the grid headings first, then walks the
' recordset once in date and receipt order, finding group breaks by comparing each row's date or
' month label with the previous one. A progress window from pmsSetProcess is opened on the first
' record, polled for cancellation on each later record and closed when the walk finishes; the run
' is then logged with WriteUserlog and the connection closed.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Partial Public Class EvneVex
	''' <summary>
	''' P_Rt1 picks the layout (1 summary, 2 detail) and P_Rt2 the grouping (1 by day as dd/MM/yy, 2
	''' by month as uppercased MMM YY). p_Dt1 and p_Dt2 are pasted into the query as text, while
	''' cdt1 and cdt2 only feed the captions. myform is late bound, so it must expose Label3, Text,
	''' Show, Hide and MSHFlexGrid1.
	''' </summary>
	Sub Sk_MoneyReceiptRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_BL As Integer, ByVal P_Rt1 As Integer, ByVal P_Rt2 As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		Dim errfile As clsPmsErrorLog
		' From here on every runtime error is skipped and execution resumes at the next statement,
		' so a failed open or query leaves the grid partly filled rather than stopping the report.
		On Error Resume Next
		errfile = New clsPmsErrorLog
		
		Dim SSQL, SSQL1, SSQL2 As String
		Dim mGrandtot, mTshare, mLampsr, MsubTot, MsubLamp, MsubNet As Double
		Dim mPono, mPotype, mBillFNO, mBillBNO, mBillAMT As String
		Dim mcnt, Mloop, mrow, mRoyaltybl, McolLpt, mcolcnt, mRow1 As Integer
		Dim mSum1, mSum2, mSum3, mSum4 As Double
		Dim RsOutSt As ADODB.Recordset
		Dim CCon As ADODB.Connection
		Dim BillFDate, BillBDate, MTONNAGE As String
		Dim s1_range, s2_range, s3_range, s4_range As Double
		Dim Mbno As String
		Dim Marno As String
		Dim i As Integer
		Dim StrSQL As String
		Dim sp_desc As String
		Dim sp_room As String
		Dim sp_cap As String
		Dim rs_prt As ADODB.Recordset
		Dim Mprdgrp As String
		Dim mr As Integer
		Dim Mprice As String
		
		Dim msg1 As String
		Dim p_vouno As String
		Dim p_grno As String
		Dim p_grdate As String
		Dim p_igrno As String
		Dim mcondn1 As String
		Dim mcondn2 As String
		Dim w_rcptp As String
		Dim mtmth As String
		Dim PRCFLAG As String
		Dim p_mslno As String
		Dim vEntDate As String
		Dim vmslno As String
		Dim mgrno, mGRDate, mpsalno As String
		Dim pp As Short
		Dim mg_igrno As String
		Dim mg_Party_name As String
		Dim pVouDate, mParty_name, pvouno As String
		Dim pQty, pKgs As Double
		Dim CntRow, MNcolumn, MNrow, MSi_No As Short
		Dim MMONTHS, MMonth1, MSTRMONTH As String
		Dim Net1, pTot As Double
		Dim mSubtotn As Double
		Dim MTPER, MALLOW As String
		Dim Mgrp As String
		Dim Mname As String
		Dim Mstr1 As String
		Dim Mstr2 As String
		Dim tstr As String
		Dim MdrTot, McrTot, mpDrTot, mpCrTot, msumDr, msumCr, NetAmt As Double
		Dim mPrev As Double
		Dim mCur As Double
		Dim MonthTot, Monthly_Sales, Monthly_Cess, net, Monthly_Other, Month_Bus_Sup As Double
		Dim Ordpono As String
		Dim MSbno, MSitem As String
		Dim MSqty As Double
		Dim MpartyName As String
		Dim Mfmdate As String
		Dim Mrcpt As String
		Dim MrcptBank As String
		Dim Mnarr1 As String
		Dim MNarr As String
		Dim MDETAIL As String
		Dim Mbamt As Double
		Dim Maamt As Double
		Dim party_rec As Integer
		Dim item_rec As Integer
		Dim grpkey As Integer
		Dim Mpdesc As String
		Dim MdrAmt, McrAmt, mpDr, mpCr As Double
		Dim mSno As Integer
		Dim mdd As Double
		Dim mcc As Double
		Dim mpcramt As Double
		Dim mpdramt As Double
		Dim mtype As String
		Dim mpdramt1 As Double
		Dim mcdrtot, mccrtot, mpdrtot1, mpcrtot1, mgdrtot, mgcrtot, mgparttot As Double
		Dim MdRow, mcRow, mpdRow, mpcRow, MgdRow As Double
		Dim mmno, MmnoP As String
		Dim mDate, MmDate As String
		Dim mparty, MpartyP As String
		Dim mop, MopP As String
		Dim mopno, mopnoP As String
		Dim mopdate, mopdateP As String
		Dim mopbank, mopbankP As String
		Dim moppay, moppayP As String
		Dim mdramount, mcramount, mAmt As Double
		Dim mRemarks, MremarksP As String
		Dim mbank As String
		Dim mrctp As String
		Dim mchkno As String
		Dim mchkdate As String
		Dim PmdramountP, PmcramountP, mTotrem As Double
		Dim mdrnarr, mcrnarr, PmdrnarrP, PmcrnarrP, Pmnarr As String
		
		Dim mGreen, mBlue, mYellow, mRcolor As Integer
		Dim mBackColor As Integer
		Dim mFontColor As Integer
		Dim mRiceTotYards As Double
		Dim mRiceCnt, mLABCnt, mStrsCnt As Short
		Dim ProgressBar1 As System.Windows.Forms.ProgressBar
		Dim xDtCrCr As String
		Dim Pcno As Long
		Dim xPCCRR As String
		Dim xpcrr As String
		Dim CH_count, TOT_Ch_count As String
		Dim greq As String

		'**** Temp Table and data fields
		Dim XPrm1, XPrm2, XPrm3, XPrm4 As String
		Dim XParty, xxx1, xxx2, xxx3 As String
		Dim DramntS, CramntS As Double
		Dim XPtdes, PMdesc, XPdesc As String
		Dim MALL1 As String
		Dim Prgr, XPrgr As String
		Dim Pbla, Xbla As String
		Dim P_Alpha, P_desc As String
		Dim RtAddr, Rcategory As String
		Dim vacno, vno As String
		Dim venum As Integer
		Dim MADD1 As String
		Dim ORDDATE As Date
		Dim XX As Integer
		Dim mcolor As Integer
		Dim MChkBBlack As Long
		Dim r As Integer
		Dim dblFC As Double
		Dim wareflag As Integer
		Dim prtflag As Integer
		Dim mRtAddr As String
		Dim Ppono As String
		Dim XPpono As String

		'Listing Option Fields
		Dim P_Amt As String
		Dim P_Clum As String
		Dim P_Tax As String
		Dim P_Days As String
		Dim P_Acctrl As String

		Dim Cestax As String
		Dim FMask_Chr As String
		Dim Pageno As Integer
		Dim PNO_Chr As String
		Dim Struf As String
		Dim XSRLNO As Integer
		Dim PRTCHRFLAG As Integer

		Dim Cltname As String
		Dim Cltaddr As String
		Dim Cltgroup As String
		Dim Cltcity As String
		Dim Cltphone As String
		Dim Cltfax As String
		Dim CltMail As String
		Dim CltWeb As String
		Dim CltPIN As String
		Dim Cltmob As String
		Dim Cstno As String
		Dim Tinno As String
		Dim Struform As String
		Dim strSpace As String
		Dim strTitle As String
		Dim MpResRowCount As Integer
		Dim PCELLCAP As Integer
		Dim pstrsold As String
		Dim pstrbr As String
		Dim ProcID As Integer


		Dim mqty As Double
		Dim mKgs As Double


		Dim FLEX() As Object


		'*****DR CR DETAIL*****
		Dim rs As New ADODB.Recordset


		Dim SUBTITLE1 As String
		Dim w_crcode As String
		Dim MrctpP As String

		Dim w_rcode As String
		
		' The connection is opened before any grid work and stays open until the end of the
		' routine, or until a cancel in the loop closes it.
		CCon = New ADODB.Connection
		CCon.Open(constring)
		
		Dim xMno, xDate, xSR_No As String
		Dim xIr_No As String
		Dim xDt, xSt, pDc As String
		Dim xQty, xAmt As Double
		Dim MonthLbl, mday As String
		Dim xStrfield() As Object
		Dim CntField As Integer
		Dim nxt_rec, mCnt2, ch_rec, TotRows As Integer
		Dim Mvalue As Long
		Dim xDate1 As Date
		Dim pStremp() As Object
		Dim pText As String
		Dim pamt As Double
		Dim ch_mph As String
		Dim pstr As String
		Dim mRptData() As Object
		Dim SUM As Double
		Dim pday As Short
		Dim msr_no As String
		Dim ReportProcessID As Integer


		Dim AllRecs1 As ADODB.Recordset


		Dim xOldVndPCode, xNewVndPCode, xLastMmno, xNewMmno As String
		Dim TwoN As Integer
		Dim tempData, TData As String
		
		Const Disptype As String = "CD"
		Const DrillType As String = "CD"
		Dim RsDR As ADODB.Recordset
		
		' Only a letterformat of 0 shows the form; any other value hides it, but the grid is
		' filled the same way in both cases.
		Select Case letterformat
			Case 0
				myform.Show() 
			Case Else
				myform.Hide()
		End Select
		
		With myform
			.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
			.Text = "|| Money Receipt Register Accounts ||"
			' Both branches write the same caption, so h_cdt1 does not change the label text.
			If DateTime.Compare(cdt1, h_cdt1) = 0 Then
				.Label3.Text = "Money Receipt Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			Else
				.Label3.Text = "Money Receipt Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			End If
			
			
			
			P_BL = 1
			'****************Setting the column headings********************
			MNrow = 1
			MChkBBlack = 200
			Mvalue = 1
			
			If Val(P_Rt1) = 1 Then
				' The summary and detail layouts run the same query; only the grid shape differs.
				' p_Dt1 and p_Dt2 sit between # delimiters, so they must already be date text the
				' provider accepts. Ordering by Len(mno) before mno keeps numeric-looking receipt
				' numbers in numeric order, for example 9 before 10.
				SSQL = "SELECT 'MRT-' + [money].mno As Mno, [money].mdate As Mdate, Format([money].mdate,'MMM YY') As MMonth, party.pname As Party, moneydetail.dramount AS dramount, moneydetail.cramount AS cramount, moneydetail.acctype As Acctype, money.narration As Remarks,[Money].mop As mop,[Money].mopno As mopno,[Money].mopdate As mopdate,[Money].mopbank As mopbank,[Money].moppay As moppay " & " FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN party ON moneydetail.pcode = party.pcode Where [money].mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By [money].mdate,Len([money].mno),[money].mno"
				.MSHFlexGrid1.Clear()
				' The summary grid starts with only the heading row, so the first group lands on
				' row 1.
				.MSHFlexGrid1.Rows = MNrow
				.MSHFlexGrid1.set_Cols(3)
				If Val(P_Rt2) = 1 Then
					.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
				End If
				.MSHFlexGrid1.set_ColWidth(0, 1700)
				' Alignment 1 is left-centre and 7 is right-centre in the flex grid's alignment
				' values, and widths are in twips.
				.MSHFlexGrid1.set_ColAlignment(0, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
				
				If Val(P_Rt2) = 2 Then
					.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
				End If
				.MSHFlexGrid1.set_ColWidth(0, 1700)
				.MSHFlexGrid1.set_ColAlignment(0, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
				
				mcnt = 1
				.MSHFlexGrid1.set_TextMatrix(0, 1, "DR AMT")
				.MSHFlexGrid1.set_ColWidth(1, 1500)
				.MSHFlexGrid1.set_ColAlignment(1, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
				
				McolLpt = 2
				.MSHFlexGrid1.set_TextMatrix(0, 2, "CR AMT")
				.MSHFlexGrid1.set_ColWidth(2, 1500)
				.MSHFlexGrid1.set_ColAlignment(2, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
				
			ElseIf Val(P_Rt1) = 2 Then
				SSQL = "SELECT 'MRT-' + [money].mno As Mno, [money].mdate As Mdate, Format([money].mdate,'MMM YY') As MMonth, party.pname As Party, moneydetail.dramount AS dramount, moneydetail.cramount AS cramount, moneydetail.acctype As Acctype, money.narration As Remarks,[Money].mop As mop,[Money].mopno As mopno,[Money].mopdate As mopdate,[Money].mopbank As mopbank,[Money].moppay As moppay " & " FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN party ON moneydetail.pcode = party.pcode Where [money].mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By [money].mdate,Len([money].mno),[money].mno"
				.MSHFlexGrid1.Clear()
				' The detail grid starts with two rows, so row 1 stays blank above the first
				' group.
				.MSHFlexGrid1.Rows = MNrow + 1
				.MSHFlexGrid1.set_Cols(7)
				If Val(P_Rt2) = 1 Then
					.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE/RCP NO")
				End If
				.MSHFlexGrid1.set_ColWidth(0, 1700)
				.MSHFlexGrid1.set_ColAlignment(0, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
				
				If Val(P_Rt2) = 2 Then
					.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH/RCP NO")
				End If
				.MSHFlexGrid1.set_ColWidth(0, 1700)
				.MSHFlexGrid1.set_ColAlignment(0, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
				
				.MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
				.MSHFlexGrid1.set_ColWidth(1, 1100)
				.MSHFlexGrid1.set_ColAlignment(1, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
				
				.MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY / DESCRIPTION ")
				.MSHFlexGrid1.set_ColWidth(2, 2700)
				.MSHFlexGrid1.set_ColAlignment(2, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
				
				.MSHFlexGrid1.set_TextMatrix(0, 3, "DR AMT")
				.MSHFlexGrid1.set_ColWidth(3, 1500)
				.MSHFlexGrid1.set_ColAlignment(3, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
				
				.MSHFlexGrid1.set_TextMatrix(0, 4, "CR AMT")
				.MSHFlexGrid1.set_ColWidth(4, 1500)
				.MSHFlexGrid1.set_ColAlignment(4, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
				
				.MSHFlexGrid1.set_TextMatrix(0, 5, "NARRATION")
				.MSHFlexGrid1.set_ColWidth(5, 2000)
				.MSHFlexGrid1.set_ColAlignment(5, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
				
				.MSHFlexGrid1.set_TextMatrix(0, 6, "CH/DD DETAIL")
				.MSHFlexGrid1.set_ColWidth(6, 2500)
				.MSHFlexGrid1.set_ColAlignment(6, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
			End If
			
			mCnt2 = .MSHFlexGrid1.get_Cols()
			ReDim FLEX(mCnt2)
			ReDim xStrfield(mCnt2)
			ReDim pStremp(mCnt2)
			ReDim mRptData(mCnt2)
			rs = Nothing
			rs = New ADODB.Recordset
			' A static cursor is opened so that RecordCount returns the real row count used to
			' decide whether the loop runs at all.
			rs.Open(SSQL, CCon, ADODB.CursorTypeEnum.adOpenStatic)
			TotRows = rs.RecordCount
			MChkBBlack = TotRows + 5
			Mvalue = 1
			If TotRows > 0 Then
				Do While Not rs.EOF

					ch_rec = rs.AbsolutePosition
					Pcno = ch_rec
					Struform = "Money Receipt Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
					' The progress process is created on the first record. Every later record
					' polls it, and a cancel closes the recordset and connection first.
					If Val(Pcno) = 1 Then
						ProcID = pmsSetProcess("Please Wait !!! Preparing Report.....", Struform)
					Else
						If pmsProcessStatus(ProcID, "") Then
							rs.Close()
							CCon.Close()
							Exit Sub
						End If
					End If
					MonthLbl = "Gathering Information....."
					' xDtCrCr is this record's group label. xPCCRR holds the previous record's
					' label and starts empty, so the first record always opens a group.
					If P_Rt2 = 1 Then
						xDtCrCr = Format(rs.Fields("Mdate").Value, "dd/MM/yy")
					End If

					If P_Rt2 = 2 Then
						xDtCrCr = UCase(rs.Fields("MMonth").Value)
					End If
					
					If xDtCrCr <> xPCCRR Then
						' On a group break in detail mode, the group just ended gets a bold TOTAL
						' row only if it held more than one receipt, followed by a blank spacer
						' row. A group with a single receipt gets the spacer alone.
						If P_Rt1 = 2 And mcolcnt > 1 Then
							mrow = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = mrow + 1
							.MSHFlexGrid1.row = mrow
							.MSHFlexGrid1.col = 0
							.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(mrow, 0, "TOTAL : ")
							
							.MSHFlexGrid1.row = mrow
							.MSHFlexGrid1.col = 3
							.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(mpDr), "########0.00"))
							
							.MSHFlexGrid1.row = mrow
							.MSHFlexGrid1.col = 4
							.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(mrow, 4, Format(Val(mpCr), "########0.00"))
						End If
						If P_Rt1 = 2 And mcolcnt > 0 Then
							mrow = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = mrow + 1
						End If
						' The new group's label row is appended. Running group totals are reset,
						' and mSno counts groups for the grand-total test after the loop. Clearing
						' xpcrr makes the first receipt of the new group print its full row.
						mrow = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = mrow + 1
						.MSHFlexGrid1.set_TextMatrix(mrow, 0, xDtCrCr)
						mcolcnt = 0
						mpDr = 0
						mpCr = 0
						mSno = mSno + 1
						mmno = ""
						xpcrr = ""
						
						If P_Rt1 = 2 Then
							.MSHFlexGrid1.Row = mrow
							.MSHFlexGrid1.Col = 0
							.MSHFlexGrid1.CellBackColor = Color.Yellow
						End If
					End If
					
					If P_Rt2 = 1 Then
						xPCCRR = Format(rs.Fields("Mdate").Value, "dd/MM/yy")
					End If
					If P_Rt2 = 2 Then
						xPCCRR = UCase(rs.Fields("MMonth").Value)
					End If
					
					' Detail mode prints a full row (receipt number, date, party, remarks, payment
					' detail) the first time a receipt number appears. Each further detail line of
					' the same receipt only adds a row with its party, because the query returns
					' one row per moneydetail line.
					If P_Rt1 = 2 Then
						mmno = rs.Fields("Mno").Value
						xParty = rs.Fields("Party").Value
						If mmno <> xpcrr Then
							mrow = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = mrow + 1
							.MSHFlexGrid1.set_TextMatrix(mrow, 0, rs.Fields("Mno").Value)
							mcolcnt = mcolcnt + 1
							.MSHFlexGrid1.set_TextMatrix(mrow, 1, Format(rs.Fields("Mdate").Value, "dd/MM/yy"))
							.MSHFlexGrid1.set_TextMatrix(mrow, 2, rs.Fields("Party").Value)
							If rs.Fields("Remarks").Value <> "" Then
								.MSHFlexGrid1.set_TextMatrix(mrow, 5, rs.Fields("Remarks").Value)
							End If
							' For any mop other than "C" the CH/DD DETAIL cell is built from four
							' fields, and a null or empty field becomes blank. With every field
							' blank the cell reads NO-,DT-,,
							If rs.Fields("Mop").Value <> "C" Then
								If Not IsDBNull(rs.Fields("Mopno").Value) AndAlso rs.Fields("Mopno").Value <> "" Then
									mopno = rs.Fields("Mopno").Value
								Else
									mopno = ""
								End If
								If Not IsDBNull(rs.Fields("Mopdate").Value) AndAlso rs.Fields("Mopdate").Value <> "" Then
									mopdate = Format(rs.Fields("Mopdate").Value, "dd/MM/yy")
								Else
									mopdate = ""
								End If
								If Not IsDBNull(rs.Fields("Mopbank").Value) AndAlso rs.Fields("Mopbank").Value <> "" Then
									mopbank = rs.Fields("Mopbank").Value
								Else
									mopbank = ""
								End If
								If Not IsDBNull(rs.Fields("Moppay").Value) AndAlso rs.Fields("Moppay").Value <> "" Then
									moppay = rs.Fields("Moppay").Value
								Else
									moppay = ""
								End If
								.MSHFlexGrid1.set_TextMatrix(mrow, 6, "NO-" & mopno & ",DT-" & mopdate & "," & mopbank & "," & moppay)
							End If
						Else
							mrow = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = mrow + 1
							.MSHFlexGrid1.set_TextMatrix(mrow, 2, rs.Fields("Party").Value)
						End If
						xpcrr = rs.Fields("Mno").Value
						MpartyP = rs.Fields("Party").Value
					End If
					' A null or empty amount counts as zero, so a detail line that has only one
					' side still adds cleanly to both totals.
					If Not IsDBNull(rs.Fields("Cramount").Value) AndAlso rs.Fields("Cramount").Value <> "" Then
						mcramount = rs.Fields("Cramount").Value
					Else
						mcramount = 0
					End If
					If Not IsDBNull(rs.Fields("dramount").Value) AndAlso rs.Fields("dramount").Value <> "" Then
						mdramount = rs.Fields("Dramount").Value
					Else
						mdramount = 0
					End If
					
					' Formatting into a Double reassigns the text through Option Strict Off
					' conversion, which rounds each running total to two decimals after every
					' addition. Group totals (mpDr, mpCr) and grand totals (msumDr, msumCr) are
					' kept in parallel.
					mpDr = Val(mpDr) + Val(mdramount)
					mpDr = Format(Val(mpDr), "########0.00")
					mpCr = Val(mpCr) + Val(mcramount)
					mpCr = Format(Val(mpCr), "########0.00")
					
					msumDr = Val(msumDr) + Val(mdramount)
					msumDr = Format(Val(msumDr), "########0.00")
					msumCr = Val(msumCr) + Val(mcramount)
					msumCr = Format(Val(msumCr), "########0.00")
					
					' In summary mode mrow still points at the group's label row, so each record
					' overwrites that row's cells with the growing group total. For lines of 100
					' and 50.25 the DR cell shows 100.00 and then 150.25. Detail mode instead
					' writes each line's own amounts on the row just added.
					If P_Rt1 = 1 Then
						.MSHFlexGrid1.set_TextMatrix(mrow, 1, Format(Val(mpDr), "########0.00"))
						.MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(mpCr), "########0.00"))
					ElseIf P_Rt1 = 2 Then
						.MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(mdramount), "########0.00"))
						.MSHFlexGrid1.set_TextMatrix(mrow, 4, Format(Val(mcramount), "########0.00"))
					End If
					xOldVndPCode = rs.Fields("Mno").Value
					
					rs.MoveNext()
				Loop 
				
				' The loop only writes a subtotal when the next group begins, so the last group's
				' TOTAL row is written here, under the same more-than-one-receipt rule.
				If P_Rt1 = 2 And mcolcnt > 1 Then
					mrow = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = mrow + 1
					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = 0
					.MSHFlexGrid1.CellFontBold = True
					.MSHFlexGrid1.set_TextMatrix(mrow, 0, "TOTAL : ")
					
					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = 3
					.MSHFlexGrid1.CellFontBold = True
					.MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(mpDr), "########0.00"))
					
					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = 4
					.MSHFlexGrid1.CellFontBold = True
					.MSHFlexGrid1.set_TextMatrix(mrow, 4, Format(Val(mpCr), "########0.00"))
				End If
				' A grand total is written only when there was more than one group. It follows a
				' blank spacer row and goes in columns 3 and 4 for detail or columns 1 and 2 for
				' summary.
				If P_Rt1 = 2 And mSno > 1 Then
					mrow = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = mrow + 1
					mrow = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = mrow + 1
					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = 0
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mrow, 0, "GRAND TOTAL : ")
					
					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = 3
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(msumDr), "########0.00"))
					
					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = 4
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mrow, 4, Format(Val(msumCr), "########0.00"))
				ElseIf P_Rt1 = 1 And mSno > 1 Then
					mrow = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = mrow + 1
					mrow = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = mrow + 1
					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = 0
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mrow, 0, "GRAND TOTAL : ")
					
					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = 1
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mrow, 1, Format(Val(msumDr), "########0.00"))
					
					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = 2
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(msumCr), "########0.00"))
				End If
			End If
			
			If Not IsNothing(rs) Then
				' State 1 is the open state, so the recordset is closed only if the query actually
				' opened it.
				If rs.State = 1 Then rs.Close()
				rs = Nothing
			End If
			' In the day-grouped detail layout each group row already shows the date, so the DATE
			' column is dropped. It is moved from index 1 to the last position (6 of 7), and the
			' column count is cut to 6.
			If P_Rt1 = 2 And P_Rt2 = 1 Then
				.MSHFlexGrid1.set_ColPosition(1, .MSHFlexGrid1.get_Cols() - 1)
				.MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)
			End If
			
			' One trailing empty row is added. Row 0 is fixed as the heading, and the current cell
			' is set to the top-left data cell.
			.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
			.MSHFlexGrid1.FixedRows = 1
			.MSHFlexGrid1.Row = 1
			.MSHFlexGrid1.Col = 0
			
			' The log gets the form title and at most the first 200 characters of the caption.
			WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
			
		End With 'myform
		
		' This runs even when no records were found, in which case ProcID is still 0 because no
		' progress window was created.
		Call pmsCloseProcess(ProcID)
		
		CCon.Close()
		rs = Nothing
		System.GC.Collect()
		
		Exit Sub
		
		
	End Sub
End Class
