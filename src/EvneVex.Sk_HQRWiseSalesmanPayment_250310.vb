' Builds an on-screen payment report from one ADO query, listing each invoice with the payments
' made against it and grouping rows by salesman, then headquarters (HQR), then optionally party.
' The single method fills the form's MSHFlexGrid1 row by row, finding group breaks by comparing
' each record's Salesman, HQR, Party and Invno with the values kept from the previous record. The
' records must therefore arrive sorted by those keys. Before any new header is written, the
' subtotal rows of the group that just ended are emitted. A final pass after the loop writes the
' last group's subtotals and the grand total. Progress is shown through pmsSetProcess and
' pmsProcessStatus, and the run is logged through WriteUserlog.
Partial Public Class EvneVex
  ''' <summary>
  ''' myform is late-bound and must expose Label3, Text, Show, Hide and MSHFlexGrid1. P_Rsource is
  ''' opened as the record source and must return Salesman, HQR, Party, Invno, Invdate, Gross,
  ''' duedate, amount, mdate, Mop, Mno and Narration. P_RT chooses the grouping depth: party headers
  ''' appear only when it equals 2, and party subtotal rows only when it is greater than 1. A P_SRT
  ''' greater than zero turns on per-invoice BILL TOTAL rows.
  ''' </summary>
  Public Sub Sk_HQRWiseSalesmanPayment_250310(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TParty As Object, ByVal P_Rsource As String, ByVal P_TCRETERIA As Object, ByVal P_SCRETERIA As Object, ByVal P_RT As Integer, ByVal P_RTYPE As Object, ByVal P_SRT As Object, ByVal LoginOperator As String)
    On Error Resume Next
    Dim ObjPmsError As New clsPmsErrorLog

    ' This one connection serves the whole report and is closed at the end of the method, or
    ' earlier when the progress check stops the loop.
    Dim PrintCn As New ADODB.Connection
    PrintCn.Open(constring)

    Dim Ms As Long
    Dim t As String
    Dim J As String
    Dim Calls As Integer
    Dim counter As Integer
    Dim Loadfl As Object

    Dim oldParty As String
    Dim oldBill As String
    Dim oldMNo As String
    Dim oldHqr As String
    Dim oldm As String
    Dim PSaleMan As String
    Dim PParty As String
    Dim SMlongName As String

    ' N holds the grid row being written. Payment columns are later written to whatever row N
    ' points at, so every branch that adds a row must leave N on it.
    Dim N As Integer
    Dim SMTd As Double
    Dim SMTC As Double
    Dim BillTC As Double
    Dim BillTD As Double
    Dim PTc As Double
    Dim PTD As Double
    ' SMCnt counts HQR groups opened under the current salesman. SALESMAN TOTAL is printed only
    ' when it exceeds 1, because with a single HQR that HQR total would repeat the salesman total.
    Dim SMCnt As Integer
    Dim NcellHQRTd As Double
    Dim NcellHqrTC As Double
    ' HqrCnt counts party groups opened under the current HQR. It only grows when P_RT = 2
    ' produces party breaks.
    Dim HqrCnt As Integer
    ' PartyCnt counts payment rows since the last party or HQR break, and subtotal rows for the
    ' party or HQR are printed only when it exceeds 1.
    Dim PartyCnt As Integer
    ' countGrandoTotal counts salesman groups. The GRAND TOTAL row is added only when there is
    ' more than one, since otherwise it would equal the single salesman's totals.
    Dim countGrandoTotal As Integer
    ' The Td totals (gross) grow once per invoice, while the TC/Pc totals (paid) grow once per
    ' payment row. Each level, from bill through party, HQR and salesman up to grand, has its own
    ' pair.
    Dim GNDTotalPD As Double
    Dim GNDTotalPc As Double
    Dim rs As New ADODB.Recordset
    ' Decides whether the form is shown or hidden while it is filled.
    If Loadfl = 0 Then
      myform.Show()
    Else
      myform.Hide()
    End If
    myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, Drawing.FontStyle.Bold)

    ' The caption uses dd/MM/yy; for example, 5 March 2024 appears as 05/03/24.
    myform.Label3.Text = "SalesMan Bill Payment Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
    myform.Text = "|| SALES MAN BILL PAYMENT DETAIL (Special Report) ||"
    With myform
      ' Rows = 2 with one fixed row leaves row 0 for headings and row 1 as the first data row. N
      ' is set from this value further down.
      .MSHFlexGrid1.Rows = 2
      .MSHFlexGrid1.set_Cols(10)
      .MSHFlexGrid1.fixedRows = 1
      .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / HQtr / INVNO")
      .MSHFlexGrid1.set_ColWidth(0, 3000)
      ' In the flex grid's alignment constants, 1 is left-centre and 7 is right-centre, so text
      ' columns sit left and the amount columns GROSS and PAID AMT sit right.
      .MSHFlexGrid1.set_ColAlignment(0, 1)
      .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
      .MSHFlexGrid1.set_TextMatrix(0, 1, "INV DATE")
      .MSHFlexGrid1.set_ColWidth(1, 1100)
      .MSHFlexGrid1.set_ColAlignment(1, 1)
      .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
      .MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY NAME")
      .MSHFlexGrid1.set_ColWidth(2, 2500)
      .MSHFlexGrid1.set_ColAlignment(2, 1)
      .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
      .MSHFlexGrid1.set_TextMatrix(0, 3, "GROSS")
      .MSHFlexGrid1.set_ColWidth(3, 1500)
      .MSHFlexGrid1.set_ColAlignment(3, 7)
      .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
      .MSHFlexGrid1.set_TextMatrix(0, 4, "DUE DATE")
      .MSHFlexGrid1.set_ColWidth(4, 1100)
      .MSHFlexGrid1.set_ColAlignment(4, 1)
      .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

      .MSHFlexGrid1.set_TextMatrix(0, 5, "PAID AMT")
      .MSHFlexGrid1.set_ColWidth(5, 1500)
      .MSHFlexGrid1.set_ColAlignment(5, 7)
      .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

      .MSHFlexGrid1.set_TextMatrix(0, 6, "DATE")
      .MSHFlexGrid1.set_ColWidth(6, 1100)
      .MSHFlexGrid1.set_ColAlignment(6, 1)
      .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

      .MSHFlexGrid1.set_TextMatrix(0, 7, "CASH/CHEQUE")
      .MSHFlexGrid1.set_ColWidth(7, 1500)
      .MSHFlexGrid1.set_ColAlignment(7, 1)
      .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
      .MSHFlexGrid1.set_TextMatrix(0, 8, "MNO")
      .MSHFlexGrid1.set_ColWidth(8, 1000)
      .MSHFlexGrid1.set_ColAlignment(8, 1)
      .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)

      .MSHFlexGrid1.set_TextMatrix(0, 9, "NARRATION")
      .MSHFlexGrid1.set_ColWidth(9, 2500)
      .MSHFlexGrid1.set_ColAlignment(9, 1)
      .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)

      ' N starts at 1, the row under the headings. The first salesman header then lands on row 2,
      ' because Rows = N + 1 changes nothing before the header row is appended, which leaves row 1
      ' blank.
      N = .mshflexgrid1.rows - 1
      rs = Nothing
      rs = New ADODB.Recordset
      ' A static cursor is used so that RecordCount and AbsolutePosition return real values, which
      ' the guard and the progress logic below depend on.
      rs.Open(P_Rsource, PrintCn, ADODB.CursorTypeEnum.adOpenStatic)
      Dim recno As Integer = rs.RecordCount

      ' An empty result skips all grouping and totals, so the grid keeps only its heading row and
      ' blank rows, and the progress dialog is never opened.
      If recno > 0 Then

        While Not rs.EOF
          Dim PRSno As Integer
          ' AbsolutePosition is 1-based, so Ms = 1 identifies the first record.
          PRSno = CInt(rs.AbsolutePosition)

          Ms = PRSno
          t = "SalesMan Bill Payment Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
          ' The first record opens the progress display and keeps its handle in Calls. Each later
          ' record polls that handle, and a True result closes the recordset and connection and
          ' leaves the method, keeping the rows already written.
          If Val(Ms) = 1 Then
            Calls = pmsSetProcess("Please Wait !!! Preparing Report.....", t)
          Else
            If pmsProcessStatus(Calls, "") = True Then
              rs.Close()
              PrintCn.Close()
              Exit Sub
            End If
          End If

          J = "Gathering Information....."

          SMlongName = CStr(rs.Fields("Salesman").Value)
          If IsDBNull(rs.Fields("Salesman").Value) = True Then GoTo Showtot
Showtot:
          ' A salesman change closes the previous salesman's groups from the innermost out, in the
          ' order bill, party, HQR, salesman, and then writes the new salesman's header. On the
          ' first record PSaleMan is still Nothing, which VB compares as an empty string, so a
          ' non-empty name starts the first group.
          If SMlongName <> PSaleMan Then
            ' BILL TOTAL is printed only for an invoice with at least two payment rows. For
            ' example, payments of 500 and 300 on one invoice give counter = 2 and a total row
            ' showing gross once and paid 800.00.
            If counter > 1 And Val(P_SRT) > 0 Then
              N = .MSHFlexGrid1.Rows
              .MSHFlexGrid1.Rows = N + 1
              .MSHFlexGrid1.set_TextMatrix(N, 0, "BILL TOTAL : ")
              .MSHFlexGrid1.Row = N
              .MSHFlexGrid1.Col = 0
              .MSHFlexGrid1.CellFontBold = True

              .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(BillTD), "########0.00"))
              .MSHFlexGrid1.Row = N
              .MSHFlexGrid1.Col = 3
              .MSHFlexGrid1.CellFontBold = True

              .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(BillTC), "########0.00"))
              .MSHFlexGrid1.Row = N
              .MSHFlexGrid1.Col = 5
              .MSHFlexGrid1.CellFontBold = True
            End If
            ' When P_RT is above 1, party and HQR totals are printed separately. Otherwise there
            ' are no party breaks, so PartyCnt counts every row in the HQR and is used to decide
            ' on the HQtr TOTAL row.
            If Val(P_RT) > 1 Then

              ' All subtotal rows are bold in the label column and in the gross and paid columns.
              ' Each setting selects the cell through Row and Col first, because CellFontBold
              ' applies to the current cell.
              If PartyCnt > 1 Then
                N = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = N + 1
                .MSHFlexGrid1.set_TextMatrix(N, 0, "PARTY TOTAL : ")
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(PTD), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(PTc), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 5
                .MSHFlexGrid1.CellFontBold = True
              End If
              ' Shown only when the HQR contained more than one party, since a single party's
              ' total would equal the HQR total.
              If HqrCnt > 1 Then
                N = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = N + 1
                .MSHFlexGrid1.set_TextMatrix(N, 0, "HQtr TOTAL : ")
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(NcellHQRTd), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(NcellHqrTC), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 5
                .MSHFlexGrid1.CellFontBold = True
              End If
              If SMCnt > 1 Then
                N = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = N + 1
                .MSHFlexGrid1.set_TextMatrix(N, 0, "SALESMAN TOTAL : ")
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(SMTd), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellFontBold = True

                .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(SMTC), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 5
                .MSHFlexGrid1.CellFontBold = True
              End If
            Else
              ' In this branch PartyCnt stands in for the HQR row count, and the HQR accumulators
              ' are printed under the HQtr TOTAL label.
              If PartyCnt > 1 Then
                N = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = N + 1
                .MSHFlexGrid1.set_TextMatrix(N, 0, "HQtr TOTAL : ")
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellFontBold = True

                .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(NcellHQRTd), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(NcellHqrTC), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 5
                .MSHFlexGrid1.CellFontBold = True
              End If
              If SMCnt > 1 Then
                N = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = N + 1
                .MSHFlexGrid1.set_TextMatrix(N, 0, "SALESMAN TOTAL : ")
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(SMTd), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(SMTC), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 5
                .MSHFlexGrid1.CellFontBold = True
              End If
            End If
            ' With SMCnt > 0, the first Rows = N + 1 adds a blank spacer row before the new
            ' salesman header. On the first record N still points at row 1, so no spacer is added.
            If SMCnt > 0 Then
              N = .MSHFlexGrid1.Rows
            End If
            .MSHFlexGrid1.Rows = N + 1
            N = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = N + 1
            ' The header is the salesman value in column 0, with a yellow background that marks it
            ' as a top-level group.
            .MSHFlexGrid1.set_TextMatrix(N, 0, rs.Fields("Salesman").Value)
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            ' Every accumulator, counter and remembered key is reset so the new salesman starts
            ' with empty groups. Clearing oldm makes the HQR check below treat the first HQR as a
            ' change and write its header.
            BillTD = 0
            BillTC = 0
            counter = 0
            oldParty = ""
            PParty = ""
            oldMNo = ""
            oldBill = ""
            oldHqr = ""
            oldm = ""
            PartyCnt = 0
            HqrCnt = 0
            PTD = 0
            PTc = 0
            NcellHQRTd = 0
            NcellHqrTC = 0
            SMCnt = 0
            SMTd = 0
            SMTC = 0
            ' This counter is the only salesman-level value that carries across groups, and it
            ' controls the grand total.
            countGrandoTotal = countGrandoTotal + 1
          End If
          ' PSaleMan is updated only after the comparison above, so the next record is compared
          ' against this one.
          PSaleMan = CStr(rs.Fields("Salesman").Value)
          oldHqr = CStr(rs.Fields("HQR").Value)

          ' oldHqr and oldm are String variables, so IsDBNull returns False for both and only the
          ' comparison below decides.
          If IsDBNull(oldHqr) = False And IsDBNull(oldm) = False Then
            ' An HQR change, including the first HQR of each salesman, closes the bill and
            ' party/HQR groups. It does not close the salesman group.
            If oldHqr <> oldm Then

              ' This is the same BILL TOTAL rule as at the salesman break: the invoice that just
              ' ended must have had two or more payment rows.
              If counter > 1 And Val(P_SRT) > 0 Then
                N = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = N + 1
                .MSHFlexGrid1.set_TextMatrix(N, 0, "BILL TOTAL : ")
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellFontBold = True

                .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(BillTD), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellFontBold = True

                .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(BillTC), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 5
                .MSHFlexGrid1.CellFontBold = True

              End If
              ' Unlike the salesman break, no SALESMAN TOTAL is written here, because the salesman
              ' continues.
              If Val(P_RT) > 1 Then

                If PartyCnt > 1 Then
                  N = .MSHFlexGrid1.Rows
                  .MSHFlexGrid1.Rows = N + 1
                  .MSHFlexGrid1.set_TextMatrix(N, 0, "PARTY TOTAL : ")
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 0
                  .MSHFlexGrid1.CellFontBold = True
                  .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(PTD), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 3
                  .MSHFlexGrid1.CellFontBold = True
                  .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(PTc), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 5
                  .MSHFlexGrid1.CellFontBold = True
                End If
                If HqrCnt > 1 Then
                  N = .MSHFlexGrid1.Rows
                  .MSHFlexGrid1.Rows = N + 1
                  .MSHFlexGrid1.set_TextMatrix(N, 0, "HQtr TOTAL : ")
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 0
                  .MSHFlexGrid1.CellFontBold = True

                  .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(NcellHQRTd), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 3
                  .MSHFlexGrid1.CellFontBold = True
                  .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(NcellHqrTC), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 5
                  .MSHFlexGrid1.CellFontBold = True
                End If

              Else
                ' With P_RT at or below 1, the HQR total is printed when the HQR had more than one
                ' payment row.
                If PartyCnt > 1 Then
                  N = .MSHFlexGrid1.Rows
                  .MSHFlexGrid1.Rows = N + 1
                  .MSHFlexGrid1.set_TextMatrix(N, 0, "HQtr TOTAL : ")
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 0
                  .MSHFlexGrid1.CellFontBold = True

                  .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(NcellHQRTd), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 3
                  .MSHFlexGrid1.CellFontBold = True
                  .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(NcellHqrTC), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 5
                  .MSHFlexGrid1.CellFontBold = True
                End If
              End If
              ' The HQR header shows "HQtr : " plus the value, in yellow like the salesman header.
              N = .MSHFlexGrid1.Rows
              .MSHFlexGrid1.Rows = N + 1
              .MSHFlexGrid1.set_TextMatrix(N, 0, "HQtr : " & rs.Fields("HQR").Value)
              .MSHFlexGrid1.Row = N
              .mshflexgrid1.Col = 0
              .MSHFlexGrid1.cellBackColor = System.Drawing.Color.Yellow
              ' All totals below salesman level restart. SMTd and SMTC are kept because they keep
              ' adding up until the salesman changes.
              BillTD = 0
              BillTC = 0
              counter = 0
              oldParty = ""
              PParty = ""
              PartyCnt = 0
              HqrCnt = 0
              PTD = 0
              PTc = 0
              NcellHQRTd = 0
              NcellHqrTC = 0
              ' SMCnt becomes 1 after the first HQR of a salesman and 2 or more once a second HQR
              ' appears, which is what makes SALESMAN TOTAL print.
              SMCnt = SMCnt + 1
              oldMNo = ""
              oldBill = ""
            End If
          End If
          ' oldm keeps this record's HQR for the comparison on the next record.
          oldm = CStr(rs.Fields("HQR").Value)
          ' Party grouping runs only when P_RT is exactly 2.
          If P_RT = 2 Then

            ' PParty was cleared at the salesman and HQR breaks, so the first party of each HQR
            ' always counts as a change and gets a header.
            oldParty = CStr(rs.Fields("Party").Value)
            If IsDBNull(oldParty) = False And IsDBNull(PParty) = False Then

              If oldParty <> PParty Then

                ' A party change closes the open invoice group and, when the party had more than
                ' one payment row, writes its PARTY TOTAL.
                If counter > 1 And Val(P_SRT) > 0 Then

                  N = .MSHFlexGrid1.Rows
                  .MSHFlexGrid1.Rows = N + 1
                  .MSHFlexGrid1.set_TextMatrix(N, 0, "BILL TOTAL : ")
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 0
                  .MSHFlexGrid1.CellFontBold = True

                  .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(BillTD), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 3
                  .MSHFlexGrid1.CellFontBold = True

                  .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(BillTC), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 5
                  .MSHFlexGrid1.CellFontBold = True
                End If
                If PartyCnt > 1 Then
                  N = .MSHFlexGrid1.Rows
                  .MSHFlexGrid1.Rows = N + 1
                  .MSHFlexGrid1.set_TextMatrix(N, 0, "PARTY TOTAL : ")
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 0
                  .MSHFlexGrid1.CellFontBold = True

                  .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(PTD), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 3
                  .MSHFlexGrid1.CellFontBold = True
                  .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(PTc), "########0.00"))
                  .MSHFlexGrid1.Row = N
                  .MSHFlexGrid1.Col = 5
                  .MSHFlexGrid1.CellFontBold = True
                End If

                ' The party header is the party name in bold in column 0.
                N = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = N + 1
                .MSHFlexGrid1.set_TextMatrix(N, 0, rs.Fields("Party").Value)
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellFontBold = True

                PartyCnt = 0
                ' HqrCnt goes up once per party header, so HQtr TOTAL is printed only for HQRs
                ' with two or more parties.
                HqrCnt = HqrCnt + 1
                PTD = 0
                PTc = 0
                BillTD = 0
                BillTC = 0
                counter = 0
                oldMNo = ""
                oldBill = ""

              End If
            End If
          End If
          ' Stored after the party check so the next record compares against this one.
          PParty = CStr(rs.Fields("Party").Value)
          ' Invno is read into oldMNo and compared with oldBill, the invoice of the previous
          ' record. Both are Strings, so only the comparison decides.
          oldMNo = CStr(rs.Fields("Invno").Value)
          If IsDBNull(oldMNo) = False And IsDBNull(oldBill) = False Then

            ' A new invoice gets a full row with its gross. A repeated invoice gets a new row that
            ' carries only payment columns, so gross is counted once per invoice however many
            ' payments it has.
            If oldMNo <> oldBill Then
              If counter > 1 And Val(P_SRT) > 0 Then
                N = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = N + 1
                .MSHFlexGrid1.set_TextMatrix(N, 0, "BILL TOTAL : ")
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellFontBold = True

                .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(BillTD), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(BillTC), "########0.00"))
                .MSHFlexGrid1.Row = N
                .MSHFlexGrid1.Col = 5
                .MSHFlexGrid1.CellFontBold = True
              End If
              ' The new invoice row is appended before the bill accumulators are cleared. The
              ' cleared totals then pick up this invoice's gross below.
              N = .MSHFlexGrid1.Rows
              .MSHFlexGrid1.Rows = N + 1
              BillTD = 0
              BillTC = 0
              counter = 0

              .MSHFlexGrid1.set_TextMatrix(N, 0, rs.Fields("Invno").Value)
              If IsDBNull(rs.Fields("Invdate").Value) = False Then
                .MSHFlexGrid1.set_TextMatrix(N, 1, Format(rs.Fields("Invdate").Value, "dd/MM/yy"))
              End If
              .MSHFlexGrid1.set_TextMatrix(N, 2, rs.Fields("Party").Value)
              ' Gross is written as fixed two-decimal text; for example, 1234.5 becomes "1234.50".
              .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(rs.Fields("Gross").Value), "########0.00"))

              If IsDBNull(rs.Fields("duedate").Value) = False Then
                .MSHFlexGrid1.set_TextMatrix(N, 4, Format(rs.Fields("duedate").Value, "dd/MM/yy"))
              End If

              ' Gross totals are summed from the formatted cell text, so each invoice contributes
              ' its two-decimal value. Val("1234.50") returns 1234.5, and that amount is added to
              ' the bill, party, HQR, salesman and grand gross totals.
              BillTD = Val(BillTD) + Val(.MSHFlexGrid1.get_TextMatrix(N, 3))
              PTD = Val(PTD) + Val(.MSHFlexGrid1.get_TextMatrix(N, 3))
              NcellHQRTd = Val(NcellHQRTd) + Val(.MSHFlexGrid1.get_TextMatrix(N, 3))
              SMTd = Val(SMTd) + Val(.MSHFlexGrid1.get_TextMatrix(N, 3))
              GNDTotalPD = Val(GNDTotalPD) + Val(.MSHFlexGrid1.get_TextMatrix(N, 3))
            Else
              ' For a further payment on the same invoice, only a blank row is added. The payment
              ' fields below fill it.
              N = .MSHFlexGrid1.Rows
              .MSHFlexGrid1.Rows = N + 1
            End If
          End If
          ' oldBill is updated after the comparison so that the next record is tested against this
          ' invoice.
          oldBill = CStr(rs.Fields("Invno").Value)

          ' Every record adds one payment amount on row N, which is either the new invoice row or
          ' the continuation row just added.
          .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(rs.Fields("amount").Value), "########0.00"))
          ' Paid totals are also read back from the formatted cell. They are added at all five
          ' levels for every record, including the first payment of each invoice.
          BillTC = Val(BillTC) + Val(.MSHFlexGrid1.get_TextMatrix(N, 5))
          PTc = Val(PTc) + Val(.MSHFlexGrid1.get_TextMatrix(N, 5))
          NcellHqrTC = Val(NcellHqrTC) + Val(.MSHFlexGrid1.get_TextMatrix(N, 5))
          SMTC = Val(SMTC) + Val(.MSHFlexGrid1.get_TextMatrix(N, 5))
          GNDTotalPc = Val(GNDTotalPc) + Val(.MSHFlexGrid1.get_TextMatrix(N, 5))

          ' The payment date is printed only when the value is present and parses as a date.
          If IsDBNull(rs.Fields("mdate").Value) = False And IsDate(rs.Fields("mdate").Value) = True Then
            .MSHFlexGrid1.set_TextMatrix(N, 6, Format(Convert.ToDateTime(rs.Fields("mdate").Value), "dd/MM/yy"))
          End If
          ' Mop codes map to labels: C is CASH, H is CHEQUE, D is DRAFT and E is ECS. Any other
          ' code leaves column 7 empty.
          If IsDBNull(rs.Fields("Mop").Value) = False Then
          If rs.Fields("Mop").Value = "C" Then
            .MSHFlexGrid1.set_TextMatrix(N, 7, "CASH")
          End If
          If rs.Fields("Mop").Value = "H" Then
            .MSHFlexGrid1.set_TextMatrix(N, 7, "CHEQUE")
          End If
          If rs.Fields("Mop").Value = "D" Then
            .MSHFlexGrid1.set_TextMatrix(N, 7, "DRAFT")
          End If

          If rs.Fields("Mop").Value = "E" Then
            .MSHFlexGrid1.set_TextMatrix(N, 7, "ECS")
          End If
          End If

          ' Null Mno or Narration values leave their cells empty.
          If IsDBNull(rs.Fields("Mno").Value) = False Then
            .MSHFlexGrid1.set_TextMatrix(N, 8, rs.Fields("Mno").Value)
          End If

          If IsDBNull(rs.Fields("Narration").Value) = False Then
            .MSHFlexGrid1.set_TextMatrix(N, 9, rs.Fields("Narration").Value)
          End If

          ' These counts grow after the row is complete. The break checks on the next record
          ' therefore see how many payment rows the previous group held.
          PartyCnt = PartyCnt + 1
          counter = counter + 1
          rs.MoveNext()

        End While

        ' After the last record, no break fires for the final group. Its bill, party, HQR and
        ' salesman totals are written here, using the same rules as a salesman change.
        If counter > 1 And Val(P_SRT) > 0 Then
          N = .MSHFlexGrid1.Rows
          .MSHFlexGrid1.Rows = N + 1
          .MSHFlexGrid1.set_TextMatrix(N, 0, "BILL TOTAL : ")
          .MSHFlexGrid1.Row = N
          .MSHFlexGrid1.Col = 0
          .MSHFlexGrid1.CellFontBold = True

          .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(BillTD), "########0.00"))
          .MSHFlexGrid1.Row = N
          .MSHFlexGrid1.Col = 3
          .MSHFlexGrid1.CellFontBold = True
          .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(BillTC), "########0.00"))
          .MSHFlexGrid1.Row = N
          .MSHFlexGrid1.Col = 5
          .MSHFlexGrid1.CellFontBold = True
        End If
        ' This mirrors the subtotal choice made at a salesman break: separate party and HQR totals
        ' when P_RT is above 1, otherwise PartyCnt decides the HQtr TOTAL row.
        If Val(P_RT) > 1 Then

          If PartyCnt > 1 Then
            N = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = N + 1
            .MSHFlexGrid1.set_TextMatrix(N, 0, "PARTY TOTAL : ")
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(PTD), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(PTc), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellFontBold = True
          End If
          If HqrCnt > 1 Then
            N = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = N + 1
            .MSHFlexGrid1.set_TextMatrix(N, 0, "HQtr TOTAL : ")
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(NcellHQRTd), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(NcellHqrTC), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellFontBold = True
          End If
          If SMCnt > 1 Then
            N = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = N + 1
            .MSHFlexGrid1.set_TextMatrix(N, 0, "SALESMAN TOTAL : ")
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(SMTd), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(SMTC), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellFontBold = True
          End If

        Else
          ' With P_RT at or below 1, the HQR accumulators are printed under the HQtr TOTAL label
          ' when the last HQR had more than one payment row.
          If PartyCnt > 1 Then
            N = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = N + 1
            .MSHFlexGrid1.set_TextMatrix(N, 0, "HQtr TOTAL : ")
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(NcellHQRTd), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(NcellHqrTC), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellFontBold = True
          End If
          If SMCnt > 1 Then
            N = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = N + 1
            .MSHFlexGrid1.set_TextMatrix(N, 0, "SALESMAN TOTAL : ")
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(SMTd), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(SMTC), "########0.00"))
            .MSHFlexGrid1.Row = N
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellFontBold = True
          End If
        End If
        ' The grand total is printed only when the report covered two or more salesmen.
        If countGrandoTotal > 1 Then

          ' The first append leaves a blank separator row, and the grand total goes on the row
          ' after it.
          N = .MSHFlexGrid1.Rows
          .MSHFlexGrid1.Rows = N + 1
          N = .MSHFlexGrid1.Rows
          .MSHFlexGrid1.Rows = N + 1
          .MSHFlexGrid1.set_TextMatrix(N, 0, "GRAND TOTAL : ")
          .MSHFlexGrid1.Row = N
          .MSHFlexGrid1.Col = 0
          .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

          ' The grand gross is the sum of each invoice's gross once, and the grand paid is the sum
          ' of every payment row. The label, gross and paid cells are all highlighted yellow.
          .MSHFlexGrid1.set_TextMatrix(N, 3, Format(Val(GNDTotalPD), "########0.00"))
          .MSHFlexGrid1.Col = 3
          .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
          .MSHFlexGrid1.set_TextMatrix(N, 5, Format(Val(GNDTotalPc), "########0.00"))
          .MSHFlexGrid1.Col = 5
          .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        End If

      End If
      ' The recordset is closed only if it is still open (State 1), since the early-exit path has
      ' its own close.
      If Not IsNothing(rs) Then
        If rs.State = 1 Then
          rs.Close()
        End If
        rs = Nothing
      End If

      ' One extra empty row is left at the end of the grid.
      .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

      ' Closes the progress display opened on the first record using the saved handle.
      pmsCloseProcess(Calls)
      ' Logs the run with the form caption and up to the first 200 characters of the date-range
      ' label.
      WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
    End With

    ' The connection opened at the start is released only after all grid work and logging are
    ' done.
    PrintCn.Close()
    rs = Nothing
    ' Requests a garbage collection once the ADO objects have been released.
    GC.Collect()

  End Sub
End Class
