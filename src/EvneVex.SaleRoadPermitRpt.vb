' Builds a sales road-permit register in the grid of the form it is passed. It reads every sale in
' a date range whose rdpermit is non-blank, joined to its party and district, and writes one grid
' row per sale. After the last sale it adds a yellow total row holding the sale count and the
' summed gross. Three counters run through the loop: j is the next grid row, s counts the sales
' and GTotalR sums their gross. A progress window is opened on the first record and polled on each
' later one, and the user log is written only after the grid is complete.
Imports System.Data.SqlClient
Imports ADODB
Imports System.IO.Stream
Partial Public Class EvneVex
    Public Sub SaleRoadPermitRpt(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that raises an error is skipped, and execution continues with the next
        ' one, so a failed step does not stop the report.
        On Error Resume Next
        Dim clsPmsErrorLog As clsPmsErrorLog
        clsPmsErrorLog = New clsPmsErrorLog
        '******************************************
        Dim cn As New ADODB.Connection
        With cn
            .Open(constring)
        End With
        Dim s As Integer, j As Integer
        Dim strsql As String
        Dim tstr As String, taddress As String, legendstr As String
        Dim AbsPos As Integer, SP As Long
        Dim GTotalR As Double
        Dim mb As Integer
        Dim opcode As Long
        Dim rs As New ADODB.Recordset
        ' A letterformat of 0 shows the form and any other value hides it; the grid is filled
        ' either way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        Dim tArr(14) As String

        ' The two ? placeholders are bound in order to the two parameters appended below, start
        ' then end, and BETWEEN includes both ends. Trimming rdpermit drops sales whose value is
        ' only spaces. The left joins keep sales with no matching party or district, and those
        ' give null name, address or district columns.
        strsql = "SELECT sale.*,party.pname,party.address1 AS ADDRESS1,party.address2 AS ADDRESS2,party.city,district.districtname" & _
            " FROM (sale LEFT JOIN party ON party.pcode=sale.pcode) LEFT JOIN district ON district.districtno=party.partydistrict" & _
            " where (invdate between ? and ?  and len(ltrim(rtrim(rdpermit))) > 0) order by [invdate],[invno],PARTY.pcode"

        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = strsql
        cmd.CommandType = CommandTypeEnum.adCmdText
        ' Invariant culture means a text date like "03/04/.." is read month first.
        cmd.Parameters.Append(cmd.CreateParameter("pDt1", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, Convert.ToDateTime(p_Dt1, System.Globalization.CultureInfo.InvariantCulture)))
        cmd.Parameters.Append(cmd.CreateParameter("pDt2", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, Convert.ToDateTime(p_Dt2, System.Globalization.CultureInfo.InvariantCulture)))

        rs = Nothing
        rs = New ADODB.Recordset
        ' A static cursor gives a real RecordCount and AbsolutePosition; the loop uses
        ' AbsolutePosition to tell the first record from the rest.
        rs.Open(cmd, , CursorTypeEnum.adOpenStatic)

        '****************//////////////////////*************
        With myform
            ' Row 0 is the fixed header, and two spare rows are made beyond it. Each record then
            ' adds one row, so n records leave Rows at 3+n and j at n+1.
            .MSHFlexGrid1.Rows = 3

            .MSHFlexGrid1.set_Cols(13)
            .MSHFlexGrid1.Fixedrows = 1
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
            End If

            .Label3.Font = New Font(.Label3.Font.name.ToString(), .Label3.Font.size, FontStyle.Bold)

            .Text = "|| Accounts Register Sales Road Permit ||"

            If h_cdt1 = cdt1 Then
                .Label3.Text = "Sales Road Permit Account Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            Else

                .Label3.Text = "Sales Road Permit Account Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            End If


            tArr(1) = "INV NO"
            tArr(2) = "INV DATE"
            tArr(3) = "PARTY NAME"
            tArr(4) = "ADDRESS "
            tArr(5) = "HQtr"
            tArr(6) = "CASES"
            tArr(7) = "TRANSPORT"
            tArr(8) = "GROSS"
            tArr(9) = "ROAD PERMIT NO"
            tArr(10) = "LR NO"
            tArr(11) = "LR DATE"
            tArr(12) = "BANK NAME"
            tArr(13) = "PRODUCT DESC"
            '====Added lr no and lr date
            For s = 0 To 12
                .MSHFlexGrid1.set_TextMatrix(0, s, tArr(s + 1))
            Next s

            .MSHFlexGrid1.set_ColWidth(0, 1200)
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColWidth(2, 3000)
            .MSHFlexGrid1.set_ColWidth(3, 3000)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColWidth(5, 1000)
            .MSHFlexGrid1.set_ColWidth(6, 2500)
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColWidth(8, 2100)
            .MSHFlexGrid1.set_ColWidth(9, 1600)
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColWidth(11, 2000)
            .MSHFlexGrid1.set_ColWidth(12, 2000)

            ' An alignment of 1 is left-centre and 7 is right-centre; only CASES (column 5) and
            ' GROSS (column 7) are right-aligned.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
            .MSHFlexGrid1.set_ColAlignment(10, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
            .MSHFlexGrid1.set_ColAlignment(11, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(11, 1)
            .MSHFlexGrid1.set_ColAlignment(12, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(12, 1)

        End With

        '*****************************************************
        j = 1

        s = 0

        Do Until rs.EOF
            ' AbsolutePosition starts at 1, so the progress window is opened once, on the first
            ' record, and mb keeps its handle for the status checks and the final close.
            AbsPos = rs.AbsolutePosition
            SP = AbsPos
            tstr = "Sale Road Permit Accounts Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            If Val(SP) = 1 Then
                mb = pmsSetProcess("Please Wait !!! Preparing Report.....", tstr)
            Else
                ' If pmsProcessStatus returns True, the sub exits with the grid partly filled,
                ' before the log is written.
                If pmsProcessStatus(mb) Then
                    rs.Close()
                    cn.Close()
                    Exit Sub
                End If
            End If

            legendstr = "Gathering Information....."

            With myform
                .MSHFlexGrid1.set_TextMatrix(j, 0, rs.Fields("invno").Value)
                .MSHFlexGrid1.set_TextMatrix(j, 1, Format(rs.Fields("invdate").Value, "dd/MM/yy"))

                opcode = CLng(rs.Fields("pcode").Value)
                .MSHFlexGrid1.set_TextMatrix(j, 2, rs.Fields("pname").Value)

                ' Address2 and city are appended only when non-blank after trimming, each behind
                ' ", ". Address1 "A", address2 "  " and city "C" give "A, C".
                taddress = ""
                taddress = taddress + (rs.Fields("address1").Value)
                If Len(LTrim(RTrim(rs.Fields("address2").Value))) > 0 Then
                    taddress = taddress + ", " + (rs.Fields("address2").Value)
                End If
                If Len(LTrim(RTrim(rs.Fields("city").Value))) > 0 Then
                    taddress = taddress + ", " + (rs.Fields("city").Value)
                End If

                .MSHFlexGrid1.set_TextMatrix(j, 3, taddress)

                .MSHFlexGrid1.set_TextMatrix(j, 4, rs.Fields("districtname").Value)


                .MSHFlexGrid1.set_TextMatrix(j, 5, rs.Fields("nofcases").Value)
                .MSHFlexGrid1.set_TextMatrix(j, 6, rs.Fields("transport").Value)

                ' Gross is shown with two decimals and no grouping, so 1234.5 shows as "1234.50".
                ' GTotalR adds the unformatted field value.
                .MSHFlexGrid1.set_TextMatrix(j, 7, Format(rs.Fields("gross").Value, "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(j, 8, rs.Fields("rdpermit").Value)
                .MSHFlexGrid1.set_TextMatrix(j, 9, rs.Fields("lrno").Value)
                .MSHFlexGrid1.set_TextMatrix(j, 10, Format(rs.Fields("lrdate").Value, "dd/MM/yy"))
                .MSHFlexGrid1.set_TextMatrix(j, 11, rs.Fields("bank").Value)
                ' Column 12 gets the same fixed text on every row, not a field from the sale.
                .MSHFlexGrid1.set_TextMatrix(j, 12, "Greenfield Remedies")
                GTotalR = GTotalR + rs.Fields("gross").Value
                ' The grid grows after each row is written, so row j+1 always exists before the
                ' next record is written there.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                j = j + 1

                s = s + 1
                rs.MoveNext()

            End With

        Loop

        ' The recordset is closed here once the loop has run off the end.
        If Not IsNothing(rs) Then
            If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing
        End If
        '*************************************************

        With myform

            ' With n records this makes Rows 4+n and puts the total at row n+2, leaving row n+1
            ' blank above it. With no records the total lands on row 2.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            j = j + 1

            ' Cellbackcolor colours only the current cell, so row and col are set before each
            ' colour change: the count cell in column 0 and the gross cell in column 7.
            .MSHFlexGrid1.row = j
            .MSHFlexGrid1.col = 0
            .MSHFlexGrid1.cellbackcolor = Color.Yellow


            .MSHFlexGrid1.set_TextMatrix(j, 0, "TOTAL : " & s)
            .MSHFlexGrid1.row = j
            .MSHFlexGrid1.col = 7
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(j, 7, Format(GTotalR, "########0.00"))

        End With
        '**********************************

        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' This closes the progress window that pmsSetProcess opened for the first record.
        pmsCloseProcess(mb)

        cn.Close()
        rs = Nothing
        ' This forces a full garbage collection after the connection is closed and the recordset
        ' reference is dropped.
        System.GC.Collect()


    End Sub
End Class
