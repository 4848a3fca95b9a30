' Builds a sales-against-scheme report for each company and party over the period p_Dt1..p_Dt2,
' and fills myform's MSHFlexGrid1 with it. First it rebuilds the shared work table temp1 with one
' row per product covered by a scheme whose period overlaps that range. Group-level scheme lines
' are expanded to every product of their group and tagged 'gwise', and some of those group rows
' are then pruned. A nested sales query joins invoice lines to temp1 and totals sold quantity per
' company, party, product and scheme row. The loop lays these rows out under yellow company
' headings, merges a party's group-wise rows into one grid row, shows free products once the
' scheme quantity is reached, and adds bold company totals. temp1 must be complete before the
' sales query runs, because that query reads scheme dates and quantities from it.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
	Public Sub MR_SchemeCircularCompPartydetail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal stype1 As Object, ByVal P_TCOM As Object, ByVal P_Party As Object, ByVal grpname As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' Any statement that raises a runtime error is skipped and execution resumes at the next
        ' line, so a failed query or field read does not stop the report; the State and
        ' RecordCount checks below are what decide whether rows get processed.
        On Error Resume Next

        Dim errlog As clsPmsErrorLog = New clsPmsErrorLog

        ' This single connection serves every statement below, including the temp1 rebuild and the
        ' sales query that reads temp1; it is closed at the end, or early when the progress poll
        ' returns True.
        Dim sCn As Connection = New Connection
        sCn.Open(constring)
        Dim chkcmd As String
        Dim mchk As ADODB.Recordset = New ADODB.Recordset
        Dim mchk5 As ADODB.Recordset = New ADODB.Recordset
        Dim mchk9 As ADODB.Recordset = New ADODB.Recordset
        Dim mchk13 As ADODB.Recordset = New ADODB.Recordset
        Dim mchk55 As ADODB.Recordset = New ADODB.Recordset
        Dim mchk555 As ADODB.Recordset = New ADODB.Recordset
        Dim mchk5555 As ADODB.Recordset = New ADODB.Recordset
        Dim mchk6666 As ADODB.Recordset = New ADODB.Recordset

        Dim mchk88 As ADODB.Recordset = New ADODB.Recordset
        Dim mchk99 As ADODB.Recordset = New ADODB.Recordset
        Dim mchk10 As ADODB.Recordset = New ADODB.Recordset
        Dim cmq As String
        Dim ccno As Integer
        Dim cccno As Integer
        Dim mee2 As Integer
        Dim mchk92, mchk14, cc4 As String
        Dim mchk924 As Integer
        ' Captions are stored at indexes 1 to 14 and the header loop copies colspc(n + 1) into
        ' grid column n, so slot 0 and slots 15 to 21 are never read.
        Dim colspc() As String = New String(21) {}
        Dim srno, ssrno As Integer
        Dim prvcompname, compname As String
        ' Set True when the current product-level record has already moved the grid to a fresh
        ' row, which stops the look-ahead after MoveNext from writing a second summary for that
        ' record.
        Dim prnt As Boolean = False
        Dim Lnprnt As Boolean = False

        ' Start and end dates of the current scheme row, copied into temp1.ddate1 and ddate2;
        ' HasValue below decides between SQL NULL and a quoted date.
        Dim PreviousScheme As Date?

        Dim CurentScheme As Date?


        ' temp1 is emptied first so that only scheme rows gathered in this run are joined to sales
        ' later.
        cmq = " delete from temp1"
        sCn.Execute(cmq)

        ' Both arms of the union keep scheme lines whose period overlaps p_Dt1..p_Dt2; the four
        ' OR-ed tests cover a scheme lying inside the range, the range starting inside the scheme,
        ' the range lying inside the scheme, and the range ending inside the scheme. The first arm
        ' joins a line to its own product through pno1. The second takes lines with pno1 = 0 and
        ' joins on groupname, so one group line yields a row for every product in that group.
        ' extring is 'gwise' for such lines and qty3 sums line quantities per grouped key.
        cmq = ("SELECT product.pno1,product.pname,product.groupname,prd1.pname as product1,prd2.pname as product2,companyschemedetail.firstpno1qty as qty1,companyschemedetail.secondpno1qty as qty2,companyscheme.Frmdate," & "companyscheme.todate,companyscheme.header,companyscheme.footer,companyscheme.narration as remarks,iif(companyschemedetail.pno1=0 and companyschemedetail.groupname<>'','gwise','') as extring,sum(companyschemedetail.quantity) As qty3 from " _
             & "(((companyscheme left join companyschemedetail on companyscheme.sno=companyschemedetail.sno)left join product on companyschemedetail.pno1=product.pno1)left join product as prd1 on companyschemedetail.firstpno1=prd1.pno1)left join product as prd2 on companyschemedetail.secondpno1=prd2.pno1" _
             & " where  ((#" & p_Dt1 & "# <= companyscheme.Frmdate and #" & p_Dt2 & "# >=companyscheme.todate) or ((#" & p_Dt1 & "# >= companyscheme.Frmdate and #" & p_Dt1 & "# <= companyscheme.todate) and #" & p_Dt2 & "# >=companyscheme.todate) or ((#" & p_Dt1 & "# >= companyscheme.Frmdate and #" & p_Dt1 & "# <= companyscheme.todate) and #" & p_Dt2 & "# <=companyscheme.todate) or ((#" & p_Dt1 & "# <= companyscheme.Frmdate and #" & p_Dt1 & "# <= companyscheme.todate) and (#" & p_Dt2 & "# >=companyscheme.Frmdate and #" & p_Dt2 & "# <=companyscheme.todate)))" _
             & "  and product.pname <>''" _
             & " group by  product.pno1,product.pname,product.groupname,prd1.pname ,prd2.pname,companyschemedetail.firstpno1qty ,companyschemedetail.secondpno1qty ,companyscheme.Frmdate,companyscheme.todate,companyscheme.header,companyscheme.footer,companyscheme.narration,companyschemedetail.pno1,companyschemedetail.groupname " _
             & " union " _
             & " SELECT product.pno1,product.pname,product.groupname,prd1.pname as product1,prd2.pname as product2,companyschemedetail.firstpno1qty as qty1,companyschemedetail.secondpno1qty as qty2,companyscheme.Frmdate,companyscheme.todate,companyscheme.header,companyscheme.footer,companyscheme.narration as remarks,iif(companyschemedetail.pno1=0 and companyschemedetail.groupname<>'','gwise','') as extring,sum(companyschemedetail.quantity) As qty3 from " _
             & "(((companyscheme left join companyschemedetail on companyscheme.sno=companyschemedetail.sno)left join product on companyschemedetail.groupname=product.groupname)left join product as prd1 on companyschemedetail.firstpno1=prd1.pno1)left join product as prd2 on companyschemedetail.secondpno1=prd2.pno1" _
             & " where ((#" & p_Dt1 & "# <= companyscheme.Frmdate and #" & p_Dt2 & "# >=companyscheme.todate) or ((#" & p_Dt1 & "# >= companyscheme.Frmdate and #" & p_Dt1 & "# <= companyscheme.todate) and #" & p_Dt2 & "# >=companyscheme.todate) or ((#" & p_Dt1 & "# >= companyscheme.Frmdate and #" & p_Dt1 & "# <= companyscheme.todate) and #" & p_Dt2 & "# <=companyscheme.todate) or ((#" & p_Dt1 & "# <= companyscheme.Frmdate and #" & p_Dt1 & "# <= companyscheme.todate) and (#" & p_Dt2 & "# >=companyscheme.Frmdate and #" & p_Dt2 & "# <=companyscheme.todate))) and companyschemedetail.pno1=0 and product.groupname <>''" _
             & " group by  product.pno1,product.pname,product.groupname,prd1.pname ,prd2.pname ,companyschemedetail.firstpno1qty ,companyschemedetail.secondpno1qty ,companyscheme.Frmdate,companyscheme.todate,companyscheme.header,companyscheme.footer,companyscheme.narration,companyschemedetail.pno1,companyschemedetail.groupname ")

        ' A new Recordset is created before each Open, so nothing from an earlier query carries
        ' over.
        mchk = Nothing
        mchk = New ADODB.Recordset
        ' A static cursor makes RecordCount report the real row count before the loop starts.
        mchk.Open(cmq, sCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If mchk.State = ADODB.ObjectStateEnum.adStateOpen Then
            If mchk.RecordCount > 0 Then
                Do While mchk.EOF = False
                    Dim mcode As Object = ""
                    Dim fcode As Object = ""
                    Dim fmcode As Object = ""
                    Dim fmcode5 As Object = ""
                    Dim fmcode9 As Object = ""
                    Dim fmcode51 As Object = ""
                    Dim fmcode52 As Object = ""
                    Dim fmcode53 As Object = ""
                    Dim ffcode As Object = 0
                    Dim fqty As Double = 0
                    Dim fmqty As Object = 0
                    Dim fmqty1 As Object = 0
                    ' A null pno1 becomes an empty string through ToString, which Val reads as 0,
                    ' so such a row is stored with dlong 0.
                    If Val(mchk.Fields("pno1").Value.ToString) > 0 Then
                        ffcode = mchk.Fields("pno1").Value
                    Else
                        ffcode = 0
                    End If

                    If IsDBNull(mchk.Fields("pname").Value) = False Then
                        fcode = mchk.Fields("pname").Value
                    End If
                    If IsDBNull(mchk.Fields("groupname").Value) = False Then
                        mcode = mchk.Fields("groupname").Value
                    End If

                    PreviousScheme = mchk.Fields("frmdate").Value
                    CurentScheme = mchk.Fields("todate").Value

                    If IsDBNull(mchk.Fields("header").Value) = False Then
                        fmcode51 = mchk.Fields("header").Value
                    End If
                    If IsDBNull(mchk.Fields("footer").Value) = False Then
                        fmcode52 = mchk.Fields("footer").Value
                    End If

                    If IsDBNull(mchk.Fields("remarks").Value) = False Then
                        fmcode53 = mchk.Fields("remarks").Value
                    End If

                    If IsDBNull(mchk.Fields("extring").Value) = False Then
                        fmcode9 = mchk.Fields("extring").Value
                    End If

                    If IsDBNull(mchk.Fields("product1").Value) = False Then
                        fmcode = mchk.Fields("product1").Value
                    End If
                    If IsDBNull(mchk.Fields("product2").Value) = False Then
                        fmcode5 = mchk.Fields("product2").Value
                    End If

                    If IsDBNull(mchk.Fields("qty1").Value) = False Then
                        fmqty = mchk.Fields("qty1").Value
                    End If
                    If IsDBNull(mchk.Fields("qty2").Value) = False Then
                        fmqty1 = mchk.Fields("qty2").Value
                    End If
                    ' The scheme quantity summed by the query goes to pdouble1, where the report
                    ' later compares it with total sales.
                    fqty = mchk.Fields("qty3").Value
                    ' Column mapping: dlong holds the product code and dstring2 the name; dstring3
                    ' holds the group. ddate1 and ddate2 hold the scheme dates, and dstring4 to
                    ' dstring6 hold header, footer and remarks. pdouble1 holds the scheme quantity
                    ' and dstring the 'gwise' marker. dstring7 and dstring8 name the two free
                    ' products, and pdouble2 and pdouble3 hold their free quantities. Most text
                    ' values have single quotes doubled, so a value like A'B stays one SQL
                    ' literal.
                    cmq = "insert into temp1(dlong,dstring2,dstring3,ddate1,ddate2,dstring4,dstring5,dstring6,pdouble1,dstring,dstring7,dstring8,pdouble2,pdouble3)" _
                        & "values(" & ffcode & ",'" & Replace(fcode, "'", "''") & "','" & Replace(mcode, "'", "''") & "'," & IIf(PreviousScheme.HasValue = False, "NULL", "'" & PreviousScheme & "'") & "," _
                        & IIf(CurentScheme.HasValue = False, "NULL", "'" & CurentScheme & "'") & ",'" & Replace(fmcode51, "'", "''") & "','" & Replace(fmcode52, "'", "''") & "','" & Replace(fmcode53, "'", "''") & "'," & fqty & ",'" & fmcode9 & "','" & Replace(fmcode, "'", "''") & "','" & Replace(fmcode5, "'", "''") & "'," & fmqty & "," & fmqty1 & ")"
                    sCn.Execute(cmq)
                    mchk.MoveNext()
                Loop
            End If
            mchk.Close()
        End If
        ' codes and rsegrp build comma-separated product numbers and quoted group names for the
        ' pruning delete; both stay empty when no group and scheme period repeats.
        Dim codes, rsegrp, rsefrmdate, rsetodate As Object
        codes = ""
        rsegrp = ""
        rsefrmdate = ""
        rsetodate = ""
        ' Every scheme line that carries a group name, ordered by group and then product number,
        ' so the loop can compare each line with the one read just before it.
        cmq = "select companyscheme.frmdate,companyscheme.todate,groupname,pno1 from companyscheme left join companyschemedetail on companyscheme.sno=companyschemedetail.sno where groupname<>'' order by groupname,pno1 "

        mchk = Nothing
        mchk = New ADODB.Recordset
        mchk.Open(cmq, sCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If mchk.State = ADODB.ObjectStateEnum.adStateOpen Then
            If mchk.RecordCount > 0 Then
                Dim fromtodate As Object
                Dim ifmtdate As Object
                Do While mchk.EOF = False

                    ' The key joins group name, start date and end date; two lines share it only
                    ' when the group and both dates match.
                    fromtodate = mchk.Fields("groupname").Value & "" & mchk.Fields("frmdate").Value & "" & mchk.Fields("todate").Value

                    ' ifmtdate holds the previous line's key and is unset on the first pass, so
                    ' the first line of each run of equal keys jumps to skcont and only later
                    ' lines are collected. Lines (G, 0), (G, 12) and (G, 15) in one period give
                    ' codes 12,15 and rsegrp 'G','G'.
                    If ifmtdate <> fromtodate Then
                        GoTo skcont
                    End If


                    ' The first collected value starts each list without a leading comma; later
                    ' values are appended after a comma.
                    If codes = "" Then

                        codes = CStr(mchk.Fields("pno1").Value)
                        rsegrp = "'" & Replace(mchk.Fields("groupname").Value, "'", "''") & "'"
                    Else
                        codes = codes & ("," & CStr(mchk.Fields("pno1").Value))
                        rsegrp = rsegrp & ("," & "'" & Replace(mchk.Fields("groupname").Value, "'", "''")) & "'"

                    End If
' The key is refreshed whether or not the line was collected, so the comparison above is always
' with the immediately preceding line.
skcont:
                    ifmtdate = mchk.Fields("groupname").Value & "" & mchk.Fields("frmdate").Value & "" & mchk.Fields("todate").Value

                    mchk.MoveNext()
                Loop

            End If
            mchk.Close()
        End If

        ' Runs only when some group repeated a period.
        If rsegrp <> "" Then


            ' Removes 'gwise' rows whose group is in rsegrp and whose product code is in codes.
            ' The two IN lists are matched independently, so any listed group paired with any
            ' listed code qualifies, and a listed product keeps only its non-group-wise temp1
            ' rows.
            cmq = "delete from temp1 where dstring3 in(" & rsegrp & ") and dlong in(" & codes & ") and dstring='gwise'"
            sCn.Execute(cmq)

        End If

        Dim srhead As String
        Dim srfoot As String
        srhead = ""
        srfoot = ""
        compname = ""
        prvcompname = ""


        ' letterformat 0 shows the form; any other value fills the grid while the form stays
        ' hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "Scheme Circular Company Wise Party Wise Summary Report" & ""

        ' Recreates Label3's font from its own name and size with the Bold style, and the caption
        ' shows both report dates in dd/MM/yy.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), Drawing.FontStyle.Bold)
        myform.Label3.Text = "Scheme Circular Company Wise Party Wise Summary Report From " & Format(cdt1, "dd/MM/yy") & " To  " & Format(cdt2, "dd/MM/yy") & ""


        ' Captions are numbered from 1, one ahead of the grid column each one ends up in.
        ccno = 1
        colspc(ccno) = "Pcode"
        ccno = ccno + 1
        colspc(ccno) = "Company/Party"
        ccno = ccno + 1
        colspc(ccno) = "Group"

        ccno = ccno + 1
        colspc(ccno) = "Product"

        ccno = ccno + 1
        ' cccno is captured one below Sale Qty's index, which is Sale Qty's grid column (4);
        ' company total rows write their sale, scheme and difference totals starting there.
        cccno = ccno - 1
        colspc(ccno) = "Sale Qty"

        ccno = ccno + 1
        colspc(ccno) = "Scheme Qty"

        ccno = ccno + 1
        colspc(ccno) = "Diff Qty"

        ccno = ccno + 1
        colspc(ccno) = "Free Prod1"

        ccno = ccno + 1
        colspc(ccno) = "Free Qty"


        ccno = ccno + 1
        colspc(ccno) = "Free Prod2"

        ccno = ccno + 1
        colspc(ccno) = "Free Qty"

        ccno = ccno + 1
        colspc(ccno) = "Remarks"

        ccno = ccno + 1
        colspc(ccno) = "Header"

        ccno = ccno + 1
        colspc(ccno) = "Footer"

        ' mee2 ends at 14, the number of captions, and becomes the grid's column count, so columns
        ' run from 0 to 13.
        mee2 = ccno
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(mee2)

        myform.mshflexgrid1.fixedrows = 1
        ' Copies colspc(1..14) into the header cells of columns 0..13 and gives every column a
        ' default width that the following lines override.
        For ccno = 0 To mee2 - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, ccno, colspc(ccno + 1))
            myform.MSHFlexGrid1.set_ColWidth(ccno, 1500)
        Next
        ' Widths for columns 0 (party code) through 13 (footer), one per column; the name and
        ' product columns get the wider values.
        ccno = 0
        myform.MSHFlexGrid1.set_ColWidth(ccno, 700)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 2500)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 2000)
        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 2500)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 1100)
        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 1400)
        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 1200)
        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 2000)
        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 1100)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 2000)
        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 1100)
        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 2000)
        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 2000)
        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColWidth(ccno, 2000)
        ' The same alignment code is set for fixed and normal cells of each column: 7 on the
        ' quantity columns 4, 5, 6, 8 and 10, and 1 on all the text columns.
        ccno = 0
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 1)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 1)


        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 1)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 1)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 1)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 1)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 1)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 1)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 7)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 7)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 7)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 7)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 7)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 7)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 1)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 1)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 7)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 7)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 1)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 1)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 7)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 7)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 1)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 1)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 1)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 1)

        ccno = ccno + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ccno, 1)
        myform.MSHFlexGrid1.set_ColAlignment(ccno, 1)


        ' ccno is the grid row being written. It starts at 2 with Rows = 3, and every advance does
        ' ccno = Rows and then Rows = Rows + 1, so ccno always stays the grid's last row.
        ccno = 2
        Dim pcode As Object = 0
        Dim party As String = ""
        Dim gcode As String = ""

        Dim cqty3 As Object = 0
        Dim cqty1 As Object = 0
        Dim qty4 As Object = 0
        Dim cno As Object = 0
        Dim cqty5 As Object = 0
        Dim sumcmq As String = ""
        ' Gives the sold quantity (qty1) per invoice and product from sale lines with a positive
        ' quantity, joined to the temp1 scheme row for the same product. Taken together, the four
        ' date tests admit an invoice dated from ddate1 to ddate2, plus the case ddate2 <= invdate
        ' <= ddate1. P_TCOM, grpname and P_Party are pasted into IN (...) as they are, so each
        ' must already be a comma-separated SQL list, with the group names quoted.
        Dim salecmq As String = "select sale.invno,sale.csno,sale.invdate,compp.pcode as cmpcode,compp.pname as compname,prt1.pcode,prt1.pname as party,product.pno1,product.groupname,product.pname as product,temp1.dstring4 as header,temp1.dstring5 as footer,temp1.dstring6 as narration,temp1.dstring,temp1.dstring7,temp1.dstring8,temp1.pdouble2,temp1.pdouble3,temp1.pdouble1 As qty3,sum(saledetail.quantity) as qty1 " _
             & " from((((sale inner join saledetail on sale.invno=saledetail.invno)inner join product on saledetail.pno1=product.pno1)inner join temp1 on product.pno1=temp1.dlong)inner join party as compp on product.company=compp.pcode)inner join party as prt1 on sale.pcode=prt1.pcode " _
             & " Where saledetail.quantity> 0 and sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " _
             & "  And ((sale.invdate <= temp1.ddate1 and sale.invdate >=temp1.ddate2) or ((sale.invdate >= temp1.ddate1 and sale.invdate <= temp1.ddate2) and sale.invdate >=temp1.ddate2) or ((sale.invdate >= temp1.ddate1 and sale.invdate <= temp1.ddate2) and  sale.invdate <=temp1.ddate2) or ((sale.invdate <= temp1.ddate1 and sale.invdate <= temp1.ddate2) and (sale.invdate >=temp1.ddate1 and sale.invdate <=temp1.ddate2))) And compp.pcode In (" _
             & P_TCOM & ") And product.groupname In (" & grpname & ") and prt1.pcode in (" & P_Party & ") " _
             & " And product.pname<>'' " & " group by sale.csno,sale.invno,sale.invdate,compp.pcode,compp.pname,prt1.pname,prt1.pcode,product.pno1,product.groupname,product.pname,temp1.dstring4,temp1.dstring5,temp1.dstring6,temp1.dstring,temp1.dstring7,temp1.dstring8,temp1.pdouble2,temp1.pdouble3,temp1.pdouble1 order by compp.pname,prt1.pname,sale.invdate,sale.csno,sale.invno"

        Dim rsm As Object
        Dim rs17 As Object
        Dim rccno As Object
        Dim lnccno As Object
        Dim rccnoq As Object
        Dim qty1 As Object
        Dim qty3 As Object
        Dim cmpparty As Object
        Dim prevcmp As Object
        Dim preccno As Object
        Dim prodname As Object
        Dim prodname1 As Object
        Dim qty6 As Object
        Dim qty7 As Object

        ' Sums the per-invoice quantities into one row per company, party, product and scheme row.
        ' qty is the total sold, qty3 the scheme quantity, and diffqty = qty3 - qty. For example,
        ' a scheme of 100 with invoices of 40 and 70 gives qty 110 and diffqty -10. Within a
        ' group, rows with an empty dstring sort before 'gwise' rows.
        sumcmq = ("Select cmpcode,compname,pcode,party,Product,groupname,header,footer,narration,dstring,dstring7,dstring8,pdouble2 as fqty1,pdouble3 as fqty2,sum(qty1) as qty,qty3,(qty3-sum(qty1)) as diffqty from (" _
            & salecmq & ") group by cmpcode,compname,pcode,party,Product,groupname,header,footer,narration,dstring,dstring7,dstring8,pdouble2 ,pdouble3,qty3 order by compname,party,groupname,dstring,Product")


        mchk5555 = Nothing
        mchk5555 = New ADODB.Recordset

        mchk5555.Open(sumcmq, sCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Records arrive in company, party, group order, so the change checks below can compare
        ' each record with the one before.
        If mchk5555.RecordCount > 0 Then
            Do While mchk5555.EOF = False

                srno = mchk5555.AbsolutePosition
                ssrno = srno

                ' The first record opens the progress display. On every later record
                ' pmsProcessStatus is polled, and a True result closes the recordset and
                ' connection and leaves before any totals or the user log are written.
                If Val(ssrno) = 1 Then
                    rsm = pmsSetProcess("Please Wait !!! Preparing Report.....", mchk92)
                Else
                    If pmsProcessStatus(rsm, "") = True Then
                        mchk5555.Close()
                        sCn.Close()
                        Exit Sub
                    End If
                End If


                rs17 = "Gathering Information....."
                compname = mchk5555.Fields("compname").Value
                ' A new company name closes the previous company's block, then adds a yellow bold
                ' heading row for the new company and restarts the company totals at 0.
                If compname <> prvcompname Then
                    ' The previous company's total row is written only when that company produced
                    ' more than one record.
                    If cno > 1 Then
                        myform.MSHFlexGrid1.row = ccno
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(ccno, 1, "Comp Total:")

                        ' Totals go into the Sale Qty, Scheme Qty and Diff Qty columns (4, 5, 6).
                        ' cqty1 adds only product-level sales, while cqty3 and cqty5 add every
                        ' record.
                        rccno = cccno
                        myform.MSHFlexGrid1.row = ccno
                        myform.MSHFlexGrid1.col = rccno
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, cqty1)

                        rccno = rccno + 1
                        myform.MSHFlexGrid1.row = ccno
                        myform.MSHFlexGrid1.col = rccno
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, cqty3)

                        rccno = rccno + 1
                        myform.MSHFlexGrid1.row = ccno
                        myform.MSHFlexGrid1.col = rccno
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, cqty5)
                        ' Moves to a fresh last row so the heading written next does not overwrite
                        ' the totals.
                        ccno = myform.mshflexgrid1.rows
                        myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1
                    End If


                    myform.MSHFlexGrid1.row = ccno
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(ccno, 1, mchk5555.Fields("compname").Value)
                    ' Party rows for this company start on the row after its heading.
                    ccno = myform.mshflexgrid1.rows
                    myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1
                    cqty1 = 0
                    cno = 0
                    cqty5 = 0
                    cqty3 = 0


                End If

                prvcompname = mchk5555.Fields("compname").Value
                cno = cno + 1
                ' cno counts the records written for the current company; lnccno keeps this
                ' record's grid row for the check after the loop.
                lnccno = ccno
                rccno = 0
                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("pcode").Value)
                rccno = rccno + 1
                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("party").Value)
                rccno = rccno + 1
                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("groupname").Value)
                rccno = rccno + 1
                ' Group-wise rows leave the Product column blank, since their scheme line was
                ' matched by group rather than by product.
                If LTrim(RTrim(mchk5555.Fields("dstring").Value)) <> "gwise" Then
                    myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("product").Value)
                End If
                rccno = rccno + 1

                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("qty").Value)
                ' rccnoq keeps the Sale Qty column (4) as the base for offsets +1 to +6: scheme,
                ' difference and the four free-product cells.
                rccnoq = rccno
                rccno = rccno + 1

                ' For consecutive group-wise records of one party and group, qty1 keeps adding
                ' sales, so the later summary compares the combined sale with the single scheme
                ' quantity. A product-level record stands alone and also feeds the company sale
                ' total.
                If LTrim(RTrim(mchk5555.Fields("dstring").Value)) = "gwise" Then
                    qty1 = Val(qty1) + Val(mchk5555.Fields("qty").Value)
                    qty3 = Val(mchk5555.Fields("qty3").Value)
                Else
                    qty1 = Val(mchk5555.Fields("qty").Value)
                    qty3 = Val(mchk5555.Fields("qty3").Value)
                    cqty1 = Val(cqty1) + Val(mchk5555.Fields("qty").Value)
                End If


                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("qty3").Value)
                cqty3 = Val(cqty3) + Val(mchk5555.Fields("qty3").Value)
                rccno = rccno + 1


                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("diffqty").Value)
                cqty5 = Val(cqty5) + Val(mchk5555.Fields("diffqty").Value)

                ' A zero or negative difference means sales have reached the scheme quantity, so
                ' the free product names and quantities go into columns 7 to 10; otherwise this
                ' record writes nothing there.
                If Val(mchk5555.Fields("diffqty").Value) <= 0 Then

                    myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 3, mchk5555.Fields("dstring7").Value.ToString)
                    myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 4, Val(mchk5555.Fields("fqty1").Value.ToString))

                    myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 5, mchk5555.Fields("dstring8").Value.ToString)

                    myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 6, Val(mchk5555.Fields("fqty2").Value.ToString))
                End If


                ' Moves rccno from 6 past the four free-product columns to 11, so remarks, header
                ' and footer land in columns 11 to 13.
                rccno = rccno + 5

                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("narration").Value)
                rccno = rccno + 1
                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("header").Value)
                rccno = rccno + 1
                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, mchk5555.Fields("footer").Value)
                ' Key built from company, party, group and the gwise marker.
                cmpparty = mchk5555.Fields("compname").Value & "" & mchk5555.Fields("party").Value & "" & mchk5555.Fields("groupname").Value & "" & mchk5555.Fields("dstring").Value
                prnt = False
                ' A product-level record whose key differs from the previous record's moves to a
                ' new grid row at once, resets qty1 and qty3, and sets prnt so the look-ahead
                ' below does nothing.
                If LTrim(RTrim(mchk5555.Fields("dstring").Value)) <> "gwise" And cmpparty <> prevcmp Then
                    ccno = myform.mshflexgrid1.rows

                    myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1
                    qty3 = 0
                    qty1 = 0
                    prnt = True
                End If


                ' The key and grid row are kept for comparison with the next record, and with
                ' lnccno after the loop.
                prevcmp = mchk5555.Fields("compname").Value & "" & mchk5555.Fields("party").Value & "" & mchk5555.Fields("groupname").Value & "" & mchk5555.Fields("dstring").Value
                preccno = ccno
                ' Copied before MoveNext because no fields can be read once the recordset is past
                ' its last record; the summary after the loop uses these copies.
                prodname = mchk5555.Fields("dstring7").Value.ToString
                prodname1 = mchk5555.Fields("dstring8").Value.ToString
                qty6 = Val(mchk5555.Fields("fqty1").Value.ToString)
                qty7 = Val(mchk5555.Fields("fqty2").Value.ToString)

                mchk5555.MoveNext()

                ' Look-ahead: when another record follows and this one did not already advance,
                ' the pending summary is written into the current row and the grid moves on. The
                ' free-product cells here are filled from the next record's fields.
                If mchk5555.EOF = False Then
                    cmpparty = mchk5555.Fields("compname").Value & "" & mchk5555.Fields("party").Value & "" & mchk5555.Fields("groupname").Value & "" & mchk5555.Fields("dstring").Value
                    ' Fires when the next record is product-level, whatever its key.
                    If LTrim(RTrim(mchk5555.Fields("dstring").Value)) <> "gwise" And prnt = False Then
                        prnt = False
                        myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq, Val(qty1))

                        myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 1, Val(qty3))
                        myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 2, Val(qty3 - qty1))
                        If Val(qty3 - qty1) <= 0 Then

                            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 3, mchk5555.Fields("dstring7").Value.ToString)
                            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 4, Val(mchk5555.Fields("fqty1").Value.ToString))

                            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 5, mchk5555.Fields("dstring8").Value.ToString)

                            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 6, Val(mchk5555.Fields("fqty2").Value.ToString))

                        End If

                        qty3 = 0
                        qty1 = 0

                        ccno = myform.mshflexgrid1.rows
                        myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1

                    ElseIf LTrim(RTrim(mchk5555.Fields("dstring").Value)) = "gwise" And prnt = False And cmpparty <> prevcmp Then
                        ' Fires when the next record is group-wise with a different key. For
                        ' example, a group-wise scheme of 100 on a group, where one party bought
                        ' product A 60 and product B 50, puts both records on one grid row. qty1
                        ' grows to 60 and then 110, and this block overwrites Sale, Scheme and
                        ' Diff with 110, 100 and -10 and shows the free products.
                        prnt = False
                        myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq, Val(qty1))

                        myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 1, Val(qty3))
                        myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 2, Val(qty3 - qty1))
                        If Val(qty3 - qty1) <= 0 Then

                            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 3, mchk5555.Fields("dstring7").Value.ToString)
                            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 4, Val(mchk5555.Fields("fqty1").Value.ToString))

                            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 5, mchk5555.Fields("dstring8").Value.ToString)

                            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 6, Val(mchk5555.Fields("fqty2").Value.ToString))

                        End If

                        qty3 = 0
                        qty1 = 0

                        ccno = myform.mshflexgrid1.rows
                        myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1

                    End If

                End If

            Loop
        End If
        ' After the last record, if its row was never advanced, its summary is written here from
        ' the saved copies, the same way the look-ahead blocks do inside the loop.
        If prnt = False And lnccno = preccno Then
            prnt = False
            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq, Val(qty1))

            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 1, Val(qty3))
            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 2, Val(qty3 - qty1))
            If Val(qty3 - qty1) <= 0 Then

                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 3, prodname)
                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 4, Val(qty6))

                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 5, prodname1)

                myform.MSHFlexGrid1.set_TextMatrix(ccno, rccnoq + 6, Val(qty7))

            End If
            qty3 = 0
            qty1 = 0
            ccno = myform.mshflexgrid1.rows
            myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1

        End If
        ' Total row for the last company, under the same rule of more than one record as inside
        ' the loop.
        If cno > 1 Then
            myform.MSHFlexGrid1.row = ccno
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(ccno, 1, "Comp Total:")

            rccno = cccno
            myform.MSHFlexGrid1.row = ccno
            myform.MSHFlexGrid1.col = rccno
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, cqty1)

            rccno = rccno + 1
            myform.MSHFlexGrid1.row = ccno
            myform.MSHFlexGrid1.col = rccno
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, cqty3)

            rccno = rccno + 1
            myform.MSHFlexGrid1.row = ccno
            myform.MSHFlexGrid1.col = rccno
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(ccno, rccno, cqty5)
            ccno = myform.mshflexgrid1.rows
            myform.mshflexgrid1.rows = myform.mshflexgrid1.rows + 1
        End If

        ' mchk is closed here if it is still open, and the reference is released.
        If Not (IsNothing(mchk)) Then
            If mchk.State = ADODB.ObjectStateEnum.adStateOpen Then
                mchk.Close()
            End If
            mchk = Nothing
        End If
        ' Logs the report title and at most the first 200 characters of the caption, which carries
        ' the date range, against LoginOperator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' Closes the progress display that was opened on the first summary record.
        Call pmsCloseProcess(rsm)
        If sCn.State = ADODB.ObjectStateEnum.adStateOpen Then
            sCn.Close()


        End If


    End Sub
End Class
