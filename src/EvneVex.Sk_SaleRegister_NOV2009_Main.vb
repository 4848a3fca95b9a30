' Builds and runs a monthly sale register. It settles the reporting date range, first from the
' arguments and then from the company year and a date dialog. It then walks the user through one
' or more Sk_LoadCusparty selection dialogs, reading ticked cells from SK_FrmCusparty grids into
' numeric option codes and quoted value lists. Those values are passed to Sk_SaleRegister_NOV2009
' and also pushed as one row of DispRecord. The stack index and record array go back to the caller
' through retval11. The ADODB connection opened at the start is closed on every exit path,
' including cancels and rejects.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Math
Imports System.IO.Directory
Partial Public Class EvneVex
    ''' <summary>
    ''' Returns retval11 holding the new stack index and the record array. Any early exit (date
    ''' dialog cancel, reject, or an empty selection grid) returns Nothing.
    ''' </summary>
    Function Sk_SaleRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With this in force, a failing statement is skipped and execution carries on at the next
        ' line, so a bad query or missing grid cell does not stop the flow.
        On Error Resume Next
        Dim Ordbill As Object
        Dim objOpenFileHelper As New clsPmsErrorLog
        Dim MyConn As New ADODB.Connection
        MyConn.Open(constring)
        ' Clears the caller's grid and captions before any dialog runs, so an abandoned run leaves
        ' an empty form rather than stale results.
        myform.MSHFlexGrid1.rows = 0
        myform.MSHFlexGrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim SK2VarStr, sql, Sk2DateFromStr, Sk2DateToStr, Billstr, SkVarColWidth, SkVarColPrntChk, Sk2UpToDtStr, Typeselected As String
        Dim Sk2ColStr, SK2forSeriesMonthStr, Sk2BillDateStr, Sk2ColTaxSaleStr, Salebllno As String
        Dim SK2StrTable, strTable, Sk2BillDateTable, Sk2TaxSaleTable As String
        Dim SK2StrAccess, strAccess, Sk2BillDateAccess, Sk2TaxSaleAccess As String
        Dim SK2strCol, strcol, Sk2BillDateCol, Sk2TaxSaleCol As String
        Dim SK2StrOpt, Bllktr, SK2forSeriesMonth, PRTYGROUP, SK2Crioption, SK2PartyCommoType, SK2StrGrp, SK2CrSaleBill, Ccnt, Repcur As Integer
        Dim SK2Dctr, SK2Rctr, SK2OnAmtCtr, SK2TurnCtr, SK2NetAmtCtr, SK2SaleAmt, SK2CommoType, SK2MLFAMT, SK2TurnAmt As Integer
        Dim Fdate As Date
        Dim Bll299197 As New ADODB.Recordset
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2
        Dim Comprs As ADODB.Recordset
        ' When the caller does not force its own dates, the company table is opened for the
        ' financial-year bounds, and the date dialog is always shown afterwards.
        If Not UseReportDateUniv Then
            Comprs = New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            Comprs.Open(sql, MyConn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date argument left at its default compares equal to CDate("12:00:00 AM"), so this
            ' test catches callers that passed no real range. It then falls back to the company
            ' year.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = CDate("12:00:00 AM") Or (Not IsDate(Module1.cdt2) Or Module1.cdt2 = CDate("12:00:00 AM")) Then
                Module1.cdt1 = CDate(Comprs.Fields("yearfrom").Value)
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = CDate(Comprs.Fields("yearto").Value)
                Module1.cdt1.AddDays(1)
                ' Fdate is only set on this branch. Otherwise it keeps the default Date value,
                ' which is what slot 26 of DispRecord and the report call then receive.
                Fdate = CDate(Comprs.Fields("yearfrom").Value)
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            Comprs.Close()
            ' A dialog result of 5 is treated as a cancel: the connection is closed and the
            ' function ends with no result.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                MyConn.Close()
                Exit Function
            End If
        Else
            ' When the caller's dates are used, the dialog is shown only if they are empty, so a
            ' valid range goes straight to option selection.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = CDate("12:00:00 AM") Or (Not IsDate(Module1.cdt2) Or Module1.cdt2 = CDate("12:00:00 AM")) Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    MyConn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Both dates are formatted as MM/dd/yyyy text for the report, while the raw Date values
        ' are passed alongside them.
        Sk2DateFromStr = Format(Module1.cdt1, "MM/dd/yyyy")
        Sk2DateToStr = Format(Module1.cdt2, "MM/dd/yyyy")
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2

        ' Four option lists for the first dialog, one per grid: columns and inclusions for
        ' MSHFlexGrid1, grouping for MSHFlexGrid2, daily/monthly for MSHFlexGrid3, and the amount
        ' basis for MSHFlexGrid4. The rows read below follow the order of the comma-separated
        ' items.
        Sk2ColStr = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,INCLUDE SALES RETURN,INCLUDE CREDIT NOTE,ON AMT COL,|SL|NET AMT COL,SALE AMT COL"
        SK2StrTable = "SELECT"
        SK2strCol = "3000"
        SK2StrAccess = "1"

        SK2forSeriesMonthStr = "|SL|DATE WISE,BILL WISE,PARTY WISE"
        strTable = "SELECT"
        strcol = "3000"
        strAccess = "1"

        Sk2BillDateStr = "DAILY,|SL|MONTHLY"
        Sk2BillDateTable = "SELECT"
        Sk2BillDateCol = "3000"
        Sk2BillDateAccess = "1"

        Sk2ColTaxSaleStr = "ON AMOUNT,|SL|NET AMOUNT,SALE AMOUNT"
        Sk2TaxSaleTable = "SELECT"
        Sk2TaxSaleCol = "3000"
        Sk2TaxSaleAccess = "1"

        Sk2UpToDtStr = "Select Invoice Type Daily/Monthly Wise AMT"
        Sk_ModCusparty.Sk_LoadCusparty(Sk2ColStr, 1, SK2StrTable, SK2strCol, SK2StrAccess, 1, MyConn, 0, "", "", SK2forSeriesMonthStr, 1, strTable, strcol, strAccess, 2, MyConn, Sk2BillDateStr, 1, Sk2BillDateTable, strcol, Sk2BillDateAccess, 2, MyConn, Sk2ColTaxSaleStr, 1, Sk2TaxSaleTable, Sk2TaxSaleCol, Sk2TaxSaleAccess, 2, MyConn, "", 0, 0, 0, 0, 0, 0, 0, False, Sk2UpToDtStr, "", "", False)
        ' A grid holding only its header row means there was nothing to choose from, so the run
        ' stops.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            MyConn.Close()
            Exit Function
        End If

        ' The reject checkbox cancels the whole run; the matching Else at the end only closes the
        ' connection.
        If Not Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
            ' Rows 1 and 2 combine into one code: only row 1 gives 1, only row 2 gives 2, and both
            ' or neither give 3.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    SK2StrOpt = 3
                Else
                    SK2StrOpt = 1
                End If
            Else
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    SK2StrOpt = 2
                Else
                    SK2StrOpt = 3
                End If
            End If
            ' Rows 3 to 7 each become a 0/1 flag, where a cell value of 1 means ticked.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                SK2Dctr = 1
            Else
                SK2Dctr = 0
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                SK2Rctr = 1
            Else
                SK2Rctr = 0
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
                SK2OnAmtCtr = 1
            Else
                SK2OnAmtCtr = 0
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(6, 1) = 1 Then
                SK2NetAmtCtr = 1
            Else
                SK2NetAmtCtr = 0
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(7, 1) = 1 Then
                SK2SaleAmt = 1
            Else
                SK2SaleAmt = 0
            End If

            If SK2StrOpt = 0 And SK2TurnCtr = 0 Then
                SK2StrOpt = 3
            End If

            'Grouping type DATE WISE/BILL WISE/PARTY WISE
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                SK2CommoType = 1
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                SK2CommoType = 2
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then
                SK2CommoType = 3
            End If

            ' The first row gives 1 and the second gives 3. Code 3 is the one tested later to
            ' offer the month/series ordering choice.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                SK2MLFAMT = 1
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                SK2MLFAMT = 3
            End If

            ' Choosing an amount basis also forces its column flag on. Picking NET AMOUNT gives
            ' SK2TurnAmt = 2, Typeselected = "NET AMT" and SK2NetAmtCtr = 1, even if row 6 of the
            ' first grid was unticked.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                SK2TurnAmt = 1
                Typeselected = "ON AMT"
                SK2OnAmtCtr = 1
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                SK2TurnAmt = 2
                Typeselected = "NET AMT"
                SK2NetAmtCtr = 1
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then
                SK2TurnAmt = 3
                Typeselected = "SALE AMT"
                SK2SaleAmt = 1
            End If

            ' Check1 is read here from the first dialog; the party branch reads the same checkbox
            ' again after its own dialogs for SK2Crioption.
            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked Then
                SK2CrSaleBill = 1
            Else
                SK2CrSaleBill = 0
            End If

            Repcur = 0
            ' Grouping code 2 adds a bill-series selection step. A static cursor is used so
            ' RecordCount gives the real row count for the emptiness check.
            If Val(SK2CommoType) = 2 Then
                Bll299197 = Nothing
                Bll299197 = New ADODB.Recordset
                Bll299197.Open("Select * From Billseries", MyConn, ADODB.CursorTypeEnum.adOpenStatic)

                Ccnt = Bll299197.RecordCount
                ' With no rows in Billseries the series dialog is skipped, and Billstr stays empty
                ' and Repcur stays 0.
                If Ccnt > 0 Then
                    Sk2ColStr = "Select SeriesName From Billseries Order By SeriesName"
                    SK2StrTable = "BILL-SERIES"
                    SK2strCol = "3000"
                    SK2StrAccess = "1"

                    SK2forSeriesMonthStr = "|SL|MONTH/SERIES WISE,SERIES/MONTH WISE"
                    strTable = "SELECT"
                    strcol = "3500"
                    strAccess = "1"

                    ' Only code 3 from the daily/monthly grid gets the second list offering
                    ' MONTH/SERIES or SERIES/MONTH ordering; other codes get the series list
                    ' alone.
                    If SK2MLFAMT = 3 Then
                        Sk2UpToDtStr = "Select Series Wise Report"
                        Sk_ModCusparty.Sk_LoadCusparty(Sk2ColStr, 0, SK2StrTable, SK2strCol, SK2StrAccess, 1, MyConn, 0, "", "", SK2forSeriesMonthStr, 1, strTable, strcol, strAccess, 2, MyConn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Sk2UpToDtStr, "", "", False)
                    Else
                        Sk2UpToDtStr = "Select Series Wise Report"
                        Sk_ModCusparty.Sk_LoadCusparty(Sk2ColStr, 0, SK2StrTable, SK2strCol, SK2StrAccess, 1, MyConn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Sk2UpToDtStr, "", "", False)
                    End If

                    If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
                        MyConn.Close()
                        Exit Function
                    End If
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        MyConn.Close()
                        Exit Function
                    End If

                    ' Bllktr becomes 5 as soon as any series row is ticked. When it stays 0, the
                    ' next loop takes every row, so ticking nothing means all series.
                    Bllktr = 0
                    For Ordbill = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Ordbill, 1) = 1 Then
                            Bllktr = 5
                            Exit For
                        End If
                    Next Ordbill

                    For Ordbill = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        ' Repcur is the text length of the first listed series whatever the
                        ' selection; a first series named "INV" gives 3.
                        If Ordbill = 1 Then
                            Repcur = Len(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Ordbill, 2))
                        End If
                        If Bllktr = 0 Or (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Ordbill, 1) = 1) Then
                            ' Builds a quoted, comma-separated list from column 2. Ticking A and C
                            ' out of A, B, C gives 'A','C'.
                            If Billstr = "" Then
                                Billstr = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Ordbill, 2) & "'"
                            Else
                                Billstr = Billstr & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Ordbill, 2) & "'"
                            End If
                        End If
                    Next Ordbill

                    ' Ordering code 0 means month then series, and 1 means series then month. It
                    ' is only read for the monthly layout and otherwise stays 0.
                    If SK2MLFAMT = 3 Then
                        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                            SK2forSeriesMonth = 0
                        End If
                        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                            SK2forSeriesMonth = 1
                        End If
                    End If
                End If
                ' The series recordset is closed only if still open (state 1) and then released,
                ' before the party branch or the report call.
                If Not IsNothing(Bll299197) Then
                    If Bll299197.State = 1 Then
                        Bll299197.Close()
                    End If
                    Bll299197 = Nothing
                End If
            End If

            ' Grouping code 3 runs two dialogs: first registration filter, summary/detail and bill
            ' series, then a party picker built from the chosen filter.
            If Val(SK2CommoType) = 3 Then
                Sk2ColStr = "REGISTERED,UNREGISTERED,|SL|GROUP BY DATE/MONTH"
                SK2StrTable = "SELECT"
                SK2strCol = "3000"
                SK2StrAccess = "1"

                SK2forSeriesMonthStr = "|SL|SUMMARY,DETAIL"
                strTable = "SELECT"
                strcol = "3500"
                strAccess = "1"

                Sk2BillDateStr = "Select SeriesName From Billseries Order By SeriesName"
                Sk2BillDateTable = "BILL-SERIES"
                Sk2BillDateCol = "3000"
                Sk2BillDateAccess = "1"
                Sk2UpToDtStr = "Select Invoice Type Bill Series"
                Sk_ModCusparty.Sk_LoadCusparty(Sk2ColStr, 1, SK2StrTable, SK2strCol, SK2StrAccess, 1, MyConn, 0, "", "", SK2forSeriesMonthStr, 1, strTable, strcol, strAccess, 2, MyConn, Sk2BillDateStr, 0, Sk2BillDateTable, Sk2BillDateCol, Sk2BillDateAccess, 1, MyConn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Sk2UpToDtStr, "", "", False)
                If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
                    MyConn.Close()
                    Exit Function
                End If
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    MyConn.Close()
                    Exit Function
                End If

                ' Same two-row mapping as SK2StrOpt: REGISTERED only gives 1, UNREGISTERED only
                ' gives 2, both or neither give 3.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        PRTYGROUP = 3
                    Else
                        PRTYGROUP = 1
                    End If
                Else
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        PRTYGROUP = 2
                    Else
                        PRTYGROUP = 3
                    End If
                End If
                ' Row 3 is the GROUP BY DATE/MONTH option, kept as a 0/1 flag.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                    SK2StrGrp = 1
                Else
                    SK2StrGrp = 0
                End If

                ' SUMMARY gives 1 and DETAIL gives 2. If neither is ticked the value stays 0.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                    SK2PartyCommoType = 1
                End If
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                    SK2PartyCommoType = 2
                End If

                ' Bill series come from MSHFlexGrid3 in this branch, with the same
                ' none-ticked-means-all rule and the same Repcur measure as the bill-wise branch.
                Bllktr = 0
                For Ordbill = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Ordbill, 1) = 1 Then
                        Bllktr = 5
                        Exit For
                    End If
                Next Ordbill

                For Ordbill = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If Ordbill = 1 Then
                        Repcur = Len(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Ordbill, 2))
                    End If
                    If Bllktr = 0 Or (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Ordbill, 1) = 1) Then
                        If Billstr = "" Then
                            Billstr = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Ordbill, 2) & "'"
                        Else
                            Billstr = Billstr & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Ordbill, 2) & "'"
                        End If
                    End If
                Next Ordbill

                ' The three party queries differ only in the bstno filter: code 1 keeps parties
                ' with a bstno, code 2 those without one, and code 3 applies no such filter. All
                ' of them keep accounttype 1 only.
                If PRTYGROUP = 1 Then
                    sql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) And Party.bstno is not null Order By Party.Pname"
                End If
                If PRTYGROUP = 2 Then
                    sql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) And Party.bstno is null Order By Party.Pname"
                End If
                If PRTYGROUP = 3 Then
                    sql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) Order By Party.Pname"
                End If

                ' The captions, widths and print flags each hold 19 comma-separated entries, one
                ' per column selected by the party query.
                SK2VarStr = "P.CODE,PARTY NAME,HEAD QTR,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
                SkVarColWidth = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
                SkVarColPrntChk = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"
                Sk2UpToDtStr = "Select Party Wise Bill Series"

                Sk_ModCusparty.Sk_LoadCusparty(sql, 0, SK2VarStr, SkVarColWidth, SkVarColPrntChk, 1, MyConn, 1, "", "GROUP BY BILL-SERIES", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Sk2UpToDtStr, "", "", False)

                If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
                    MyConn.Close()
                    Exit Function
                End If
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    MyConn.Close()
                    Exit Function
                End If

                ' Parties follow the same rule as series: if none are ticked, every listed party
                ' goes into Salebllno.
                Bllktr = 0
                For Ordbill = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Ordbill, 1) = 1 Then
                        Bllktr = 5
                        Exit For
                    End If
                Next Ordbill

                For Ordbill = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Bllktr = 0 Or (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Ordbill, 1) = 1) Then
                        If Salebllno = "" Then
                            ' Salebllno is built from column 3 of the party grid as a quoted,
                            ' comma-separated list, in the same way as Billstr.
                            Salebllno = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Ordbill, 3) & "'"
                        Else
                            Salebllno = Salebllno & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Ordbill, 3) & "'"
                        End If
                    End If
                Next Ordbill

                If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked Then
                    SK2Crioption = 1
                Else
                    SK2Crioption = 0
                End If
            End If

            ' Slots 0 to 26 of the new row hold the label, the form, the connection string and
            ' then every report argument in call order. Each number goes in as a string, so a
            ' stored row carries the full input set for this run.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "SALE REGISTER MONTHLY|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = Sk2DateFromStr
            DispRecord(DispStack, 4) = Sk2DateToStr
            DispRecord(DispStack, 5) = CStr(Module1.cdt1)
            DispRecord(DispStack, 6) = CStr(Module1.cdt2)
            DispRecord(DispStack, 7) = CStr(SK2StrOpt)
            DispRecord(DispStack, 8) = CStr(SK2Dctr)
            DispRecord(DispStack, 9) = CStr(SK2Rctr)
            DispRecord(DispStack, 10) = CStr(SK2OnAmtCtr)
            DispRecord(DispStack, 11) = CStr(SK2NetAmtCtr)
            DispRecord(DispStack, 12) = CStr(SK2SaleAmt)
            DispRecord(DispStack, 13) = CStr(SK2CommoType)
            DispRecord(DispStack, 14) = CStr(SK2MLFAMT)
            DispRecord(DispStack, 15) = CStr(SK2TurnAmt)
            DispRecord(DispStack, 16) = Typeselected
            DispRecord(DispStack, 17) = CStr(SK2CrSaleBill)
            DispRecord(DispStack, 18) = CStr(Repcur)
            DispRecord(DispStack, 19) = Billstr
            DispRecord(DispStack, 20) = CStr(SK2forSeriesMonth)
            DispRecord(DispStack, 21) = CStr(PRTYGROUP)
            DispRecord(DispStack, 22) = CStr(SK2StrGrp)
            DispRecord(DispStack, 23) = CStr(SK2PartyCommoType)
            DispRecord(DispStack, 24) = Salebllno
            DispRecord(DispStack, 25) = CStr(SK2Crioption)
            DispRecord(DispStack, 26) = CStr(Fdate)

            ' Options not set by the chosen grouping path reach the report as 0 or an empty
            ' string. For example, a date-wise run passes PRTYGROUP = 0 and an empty Salebllno.
            Sk_SaleRegister_NOV2009(myform, constring, Sk2DateFromStr, Sk2DateToStr, Module1.cdt1, Module1.cdt2, SK2StrOpt, SK2Dctr, SK2Rctr, SK2OnAmtCtr, SK2NetAmtCtr, SK2SaleAmt, SK2CommoType, SK2MLFAMT, SK2TurnAmt, Typeselected, SK2CrSaleBill, Repcur, Billstr, SK2forSeriesMonth, PRTYGROUP, SK2StrGrp, SK2PartyCommoType, Salebllno, SK2Crioption, Fdate, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' Key "1" gets the incremented stack index and key "2" the array holding the new row.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            MyConn.Close()
            Return retval11
        Else
            ' The reject path only releases the connection; the function then returns Nothing.
            MyConn.Close()
        End If
    End Function    'Sk_SaleRegister
End Class
