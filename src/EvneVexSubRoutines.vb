' Builds a grid report of sale or transfer-out invoice lines whose paid-to-free quantity ratio
' differs from the ratio defined in scheme records for the chosen products. It opens one ADO
' connection and first gathers the codes of every party with account type 1 into a comma list. It
' then walks each scheme row for the products in P_TPROD1, works out scheme1/scheme2, and runs a
' sale, transfer-out or combined query chosen by qtype. That query is limited both to the report
' period and to the scheme's own dates, and each matching line becomes one grid row. A progress
' window is driven per scheme and can cancel the run; afterwards the form is shown or hidden and a
' user log entry is written.
Imports System

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Drawing


Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are pasted between # delimiters as the report period, and fcdt1 and tcdt2
    ''' stand in when a scheme has no from or to date. P_TPROD1 must be a comma-separated list of
    ''' product numbers, since it goes straight into an IN clause. A nonzero letterformat skips the
    ''' progress window and leaves the form hidden.
    ''' </summary>
    Public Sub NK_SchemeDiff(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal P_TPROD1 As String, ByVal fcdt1 As Date, ByVal tcdt2 As Date, ByVal G_PROD As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        '--p_Dt1 --current start  date 
        '-qtype --type of difference 
        'h_cdt1 --h_start browser date

        'qtype 1.sale,2.transfer out,3.all

        On Error Resume Next
        Dim CLS As New clsPmsErrorLog
        Dim LConn As New ADODB.Connection
        ' The connection opened here is closed on each way out: no schemes, cancel from the
        ' progress window, and the normal end.
        LConn.Open(constring)
        Dim Row, col, Query, Updatequery, qry As String
        Dim scheme1, scheme2, schemerat As Double
        Dim I As Integer
        Dim headerrow As Integer
        Dim colnoone As Integer
        Dim Rr As Integer
        Dim where As Integer
        Dim Tr As Integer
        Dim orderdate As Object
        Dim billdate As Object
        Dim freq As String
        Dim sqlpcode As String
        Dim mpname As String = ""
        Dim pname As String

        Dim invdate As Object
        Dim invdat As Object

        Dim pcode As String

        Dim PCD As String = ""

        Dim schemeDiff As Double
        Dim iCount As String
        Dim itemNo As String
        Dim mItems As Long
        Dim mAP As Long
        Dim itemC As Integer
        Dim pno As Double
        Dim No As Double
        Dim qnot As Integer


        Dim rSale As New Recordset
        Dim rSale1 As New Recordset
        Dim rSale2 As New Recordset

        ' Keeps the title label's font family and size but makes it bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "Scheme Difference"

        ' The caption set here is later cut to its first 200 characters and passed to WriteUserlog
        ' as the log detail.
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Scheme Difference [With Scheme Master] From : " & Format(cdt1, "dd/MM/yy") & " To:" & Format(cdt2, "dd/MM/yy") & " As On:" & Format(Now.Date, "dd/MM/yy")
        Else
            myform.Label3.text = "Scheme Difference [With Scheme Master] From : " & Format(cdt1, "dd/MM/yy") & " To:" & Format(cdt2, "dd/MM/yy") & " As On:" & Format(Now.Date, "dd/MM/yy")
        End If

        ' Row 0 is the fixed header and data starts at row 2 (Tr = 2). Each written row adds one
        ' to Rows, so row Tr always exists and one blank row trails the last filled one. For
        ' example, Rows 3 and Tr 2 become Rows 4 and Tr 3 after the first line.
        With myform.MSHFlexGrid1
            .Rows = 3
            .set_Cols(8)
        End With
        headerrow = 0

        With myform.mshflexgrid1
            .fixedrows = 1

        End With

        colnoone = 0

        myform.mshflexgrid1.set_TextMatrix(headerrow, colnoone, "INVNO")
        myform.mshflexgrid1.set_ColWidth(colnoone, 1500)
        myform.mshflexgrid1.set_ColAlignment(colnoone, 1)
        '-----------------------------
        colnoone = colnoone + 1
        myform.mshflexgrid1.set_TextMatrix(headerrow, colnoone, "INVDATE")
        myform.mshflexgrid1.set_ColWidth(colnoone, 1200)
        myform.mshflexgrid1.set_ColAlignment(colnoone, 1)
        '-----------------------------
        colnoone = colnoone + 1
        myform.mshflexgrid1.set_TextMatrix(headerrow, colnoone, "PARTY NAME")
        myform.mshflexgrid1.set_ColWidth(colnoone, 3000)
        myform.mshflexgrid1.set_ColAlignment(colnoone, 1)
        '-----------------------------
        colnoone = colnoone + 1
        myform.mshflexgrid1.set_TextMatrix(headerrow, colnoone, "PRODUCT NAME")
        myform.mshflexgrid1.set_ColWidth(colnoone, 2000)
        myform.mshflexgrid1.set_ColAlignment(colnoone, 1)
        '-----------------------------
        colnoone = colnoone + 1
        myform.mshflexgrid1.set_TextMatrix(headerrow, colnoone, "SCHEME DEFINE")
        myform.mshflexgrid1.set_ColWidth(colnoone, 1800)
        myform.mshflexgrid1.set_ColAlignment(colnoone, 1)
        '-----------------------------
        colnoone = colnoone + 1
        myform.mshflexgrid1.set_TextMatrix(headerrow, colnoone, "SCHEME GIVEN")
        myform.mshflexgrid1.set_ColWidth(colnoone, 1700)
        myform.mshflexgrid1.set_ColAlignment(colnoone, 1)
        '-----------------------------
        colnoone = colnoone + 1
        myform.mshflexgrid1.set_TextMatrix(headerrow, colnoone, "SCHEME FROM")
        myform.mshflexgrid1.set_ColWidth(colnoone, 1400)
        myform.mshflexgrid1.set_ColAlignment(colnoone, 1)
        '-----------------------------
        colnoone = colnoone + 1
        myform.mshflexgrid1.set_TextMatrix(headerrow, colnoone, "SCHEME TO")
        myform.mshflexgrid1.set_ColWidth(colnoone, 1200)
        myform.mshflexgrid1.set_ColAlignment(colnoone, 1)
        '-----------------------------
        colnoone = colnoone + 1
        ' With G_PROD = 1 the PRODUCT NAME column is given zero width, because product names then
        ' appear as yellow group rows in column 2 instead.
        If G_PROD = 1 Then
            myform.MSHFlexGrid1.set_ColWidth(3, 0)
        End If

        scheme1 = 0
        scheme2 = 0
        colnoone = 0
        ' Collects the pcode of every account-type-1 party into one comma list, so codes 5, 9 and
        ' 12 give "5,9,12". Schemes with no party of their own use this list as their party
        ' filter.
        Query = "select party.pcode,party.pname from party where party.accounttype=1"
        rSale = Nothing
        rSale = New Recordset
        rSale.Open(Query, LConn, ADODB.CursorTypeEnum.adOpenStatic)
        rSale.MoveFirst()
        Do While Not rSale.EOF
            If pcode = "" Then
                pcode = rSale.Fields("pcode").Value
            Else
                pcode = pcode & "," & rSale.Fields("pcode").Value
            End If
            rSale.MoveNext()
        Loop
        If Not IsNothing(rSale) Then
            If rSale.State = 1 Then rSale.Close()
            rSale = Nothing
        End If

        ' Schemes are ordered by product name, so product group rows and their invoice lines come
        ' out in name order.
        Query = "select scheme.*,product.pname from scheme left join product on product.pno1=scheme.pnoon where pnoon in (" & P_TPROD1 & ") order by product.pname"

        rSale1 = Nothing
        rSale1 = New Recordset
        rSale1.Open(Query, LConn, ADODB.CursorTypeEnum.adOpenStatic)
        ' With no scheme rows the user gets a message and the method leaves before the form is
        ' shown or a log entry is written.
        If rSale1.RecordCount > 0 Then
            rSale1.MoveFirst()
            Tr = 2
            mItems = rSale1.RecordCount
            Do While Not rSale1.EOF
                ' On the first scheme (AbsolutePosition 1) the progress window is opened and its
                ' handle kept in Rr. On later schemes a True from pmsProcessStatus closes the
                ' recordset and connection and ends the run without showing the form.
                If letterformat = 0 Then
                    iCount = rSale1.AbsolutePosition

                    itemNo = CStr(iCount)
                    mAP = CLng(itemNo)
                    mpname = "Scheme Diff From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(mAP) = 1 Then
                        Rr = pmsSetProcess("Please Wait !!! Preparing Report.....", mpname)
                    Else
                        If pmsProcessStatus(Rr, mpname) Then
                            If rSale1.State = 1 Then rSale1.Close()
                            LConn.Close()
                            Exit Sub
                        End If
                    End If
                End If

                pno = rSale1.Fields("pnoon").Value
                No = rSale1.Fields("pnofrom").Value
                ' Scheme dates are formatted month-first to suit the # date literals in the
                ' queries. When a date is null, the caller's fcdt1 or tcdt2 is used.
                If Not IsDBNull(rSale1.Fields("from").Value) Then
                    orderdate = Format(rSale1.Fields("from").Value, "MM/dd/yyyy")
                Else
                    orderdate = fcdt1
                End If
                If Not IsDBNull(rSale1.Fields("to").Value) Then
                    billdate = Format(rSale1.Fields("to").Value, "MM/dd/yyyy")
                Else
                    billdate = tcdt2
                End If


                ' A scheme with a nonzero pcode is checked against that one party only. A null or
                ' 0 pcode falls back to the full account-type-1 list.
                If (Not IsDBNull(rSale1.Fields("pcode").Value)) AndAlso rSale1.Fields("pcode").Value <> 0 Then
                    sqlpcode = rSale1.Fields("pcode").Value
                Else
                    sqlpcode = pcode
                End If


                scheme1 = rSale1.Fields("scheme1").Value
                scheme2 = rSale1.Fields("scheme2").Value
                ' The defined ratio is rounded to two decimals with "###.00", so a 10+1 scheme
                ' gives 10 and a 12+5 scheme gives 2.40. Each detail line's quantity/freequantity
                ' is formatted the same way and listed only when it differs. With the 10+1 scheme,
                ' 20 paid and 2 free give 10.00 and are skipped, while 20 paid and 1 free give
                ' 20.00 and are listed. A line with freequantity 0 is compared on its raw quantity
                ' instead.
                schemerat = Format(scheme1 / scheme2, "###.00")
                ' qtype 1 reads sale lines, 2 reads transfer-out lines and 3 combines both. Every
                ' branch requires the invoice date to fall inside both the report period and the
                ' scheme's from-to range.
                If qtype = 1 Then

                    Query = "Select sale.invdate, sale.invno,saledetail.pno1,saledetail.quantity,saledetail.freequantity,party.pname,party.city,district.districtname from ((saledetail left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode)left join district on district.districtno=party.partydistrict where  saledetail.pno1 =" & pno & " and sale.pcode in(" & sqlpcode & ")and iif(saledetail.freequantity=0,saledetail.quantity <> " & schemerat & " ,format(saledetail.quantity / saledetail.freequantity,'###.00') <> " & schemerat & " )and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and sale.invdate between # " & orderdate & "# and # " & billdate & "#"



                ElseIf qtype = 2 Then


                    Query = "Select TRANSFEROUT.invdate, TRANSFEROUT.invno,TRANSFEROUTdetail.pno1,TRANSFEROUTdetail.quantity,TRANSFEROUTdetail.freequantity,party.pname,party.city,district.districtname from ((TRANSFEROUTdetail left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=TRANSFEROUT.pcode)left join district on district.districtno=party.partydistrict where  TRANSFEROUTdetail.pno1 =" & pno & " and TRANSFEROUT.pcode in(" & sqlpcode & ")and iif(TRANSFEROUTdetail.freequantity=0,TRANSFEROUTdetail.quantity <> " & schemerat & " ,format(TRANSFEROUTdetail.quantity / TRANSFEROUTdetail.freequantity,'###.00') <> " & schemerat & " )and TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TRANSFEROUT.invdate between # " & orderdate & "# and # " & billdate & "#"

                ElseIf qtype = 3 Then

                    ' Both halves select the same eight columns so they can be joined by UNION.
                    ' UNION also drops rows that are identical across the two sources.
                    qry = "Select sale.invdate, sale.invno,saledetail.pno1,saledetail.quantity,saledetail.freequantity,party.pname,party.city,district.districtname from ((saledetail left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode)left join district on district.districtno=party.partydistrict where  saledetail.pno1 =" & pno & " and sale.pcode in(" & sqlpcode & ")and iif(saledetail.freequantity=0,saledetail.quantity <> " & schemerat & " ,format(saledetail.quantity / saledetail.freequantity,'###.00') <> " & schemerat & " )and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and sale.invdate between # " & orderdate & "# and # " & billdate & "#"

                    qry = qry & " UNION " & "Select TRANSFEROUT.invdate, TRANSFEROUT.invno,TRANSFEROUTdetail.pno1,TRANSFEROUTdetail.quantity,TRANSFEROUTdetail.freequantity,party.pname,party.city,district.districtname from ((TRANSFEROUTdetail left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=TRANSFEROUT.pcode)left join district on district.districtno=party.partydistrict where  TRANSFEROUTdetail.pno1 =" & pno & " and TRANSFEROUT.pcode in(" & sqlpcode & ")and iif(TRANSFEROUTdetail.freequantity=0,TRANSFEROUTdetail.quantity <> " & schemerat & " ,format(TRANSFEROUTdetail.quantity / TRANSFEROUTdetail.freequantity,'###.00') <> " & schemerat & " )and TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TRANSFEROUT.invdate between # " & orderdate & "# and # " & billdate & "#"
                    Query = qry

                End If


                Row = ""
                rSale = Nothing
                rSale = New Recordset
                ' Invoice lines for one scheme are listed in party-name order.
                rSale.Open(Query & " order by party.pname", LConn, ADODB.CursorTypeEnum.adOpenStatic)
                If rSale.RecordCount > 0 Then
                    ' The product name comes from the scheme row's left-joined product, not from
                    ' the invoice line.
                    pname = rSale1.Fields("pname").Value
                    ' Row is reset to "" before each scheme, so with G_PROD = 1 a yellow product
                    ' row is written in column 2 ahead of the lines of every scheme that has
                    ' matches.
                    If pname <> Row And G_PROD = 1 Then
                        With myform.MSHFlexGrid1
                            .Row = Tr
                            .col = 2
                            .CellBackColor = Color.Yellow
                        End With
                        myform.MSHFlexGrid1.set_TextMatrix(Tr, 2, pname)
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        Tr = Tr + 1
                    End If
                    Row = rSale1.Fields("pname").Value
                    rSale.MoveFirst()
                    Do While Not rSale.EOF '-- not eof
                        colnoone = 0
                        ' Fills the eight columns in header order. The defined scheme shows as
                        ' "scheme1+scheme2", for example "10+1". The given scheme shows as
                        ' "quantity + freequantity", for example "20 + 1". The scheme dates show
                        ' as stored in orderdate and billdate.
                        myform.MSHFlexGrid1.set_TextMatrix(Tr, colnoone, rSale.Fields("invno").Value)
                        '-----------------------------
                        colnoone = colnoone + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Tr, colnoone, Format(rSale.Fields("invdate").Value, "dd/MM/yy"))
                        '-----------------------------
                        colnoone = colnoone + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Tr, colnoone, rSale.Fields("pname").Value)
                        '-----------------------------
                        colnoone = colnoone + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Tr, colnoone, rSale1.Fields("pname").Value)
                        '-----------------------------
                        colnoone = colnoone + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Tr, colnoone, scheme1 & "+" & scheme2)
                        '-----------------------------
                        colnoone = colnoone + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Tr, colnoone, rSale.Fields("quantity").Value & " + " & rSale.Fields("freequantity").Value)
                        '-----------------------------
                        colnoone = colnoone + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Tr, colnoone, orderdate)
                        '-----------------------------
                        colnoone = colnoone + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Tr, colnoone, billdate)
                        '-----------------------------
                        colnoone = colnoone + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        Tr = Tr + 1
                        rSale.MoveNext()
                    Loop
                End If

                ' Each scheme's invoice recordset is closed before the next scheme row is read.
                If Not IsNothing(rSale) Then
                    If rSale.State = 1 Then rSale.Close()
                    rSale = Nothing
                End If
                rSale1.MoveNext() '-- rSale1 not eof
            Loop
            If Not IsNothing(rSale1) Then
                If rSale1.State = 1 Then rSale1.Close()
                rSale1 = Nothing
            End If

        Else
            MsgBox("THERE IS NO SCHEME")
            If rSale1.State = 1 Then rSale1.Close()
            LConn.Close()
            Exit Sub
        End If

        ' letterformat 0 is the interactive case and shows the filled form; any other value leaves
        ' it hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Writes the user log entry and closes the progress window opened on the first scheme. Rr
        ' stays 0 when letterformat kept that window from being opened.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Call pmsCloseProcess(Rr)
        LConn.Close()
        rSale1 = Nothing
        rSale = Nothing
        rSale2 = Nothing
        ' Recordset references are cleared first so the forced collection can release the ADO
        ' objects.
        System.GC.Collect()
        Exit Sub



    End Sub

End Class
