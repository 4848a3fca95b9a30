' Computes interest on principal P_Amt from duedate to cdt2 and returns the text
' "amount::interest". It first looks up adjustvalue rows recorded against the invoice number,
' turns each into a dated payment query against money, journal or credit, and walks those payments
' in date order, accruing interest between dates and reducing principal. Without such rows it
' accrues directly from duedate to cdt2, simple when INTEREST_TYPE is 1 and otherwise compounded
' yearly. On Error Resume Next means a failing step is skipped and later steps use earlier values.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class EvneVex


	Public Function nk_ReturnInterenst_Original(ByVal invno As String, ByVal cdt2 As Date, ByVal duedate As Date, ByVal P_Amt As Double, ByVal in_rate As Double, ByVal INTEREST_TYPE As Object, ByVal R_amt As Object, ByVal constring As String) As Object
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEC3D8445A2"'
		On Error Resume Next


        ' The connection is opened only when constring is non-empty; the end of the method closes
        ' it only if its State is 1.
        Dim cn As New ADODB.Connection
        If constring <> "" Then
            cn.Open(constring)

        End If


		Dim sql, Sql2, a As String
		Dim y As Integer
		Dim mon_int As Double
		Dim rst, rst2 As New ADODB.Recordset
		Dim total_yy_int As Double
		Dim s As String
        Dim tmp_dd As Integer
		Dim P_amt_ori As Double
		Dim Sql2Param As String
		Dim sqlParams As New List(Of String)
		P_amt_ori = P_Amt
		' s is placed inside #...# date literals in every sub-query, in month/day/year order.
		s = Format(duedate, "MM/dd/yyyy")

		'********************************************************
		'先检查是否有调账

		'***********************查询adjustvalue的值，结果与调账方向有关
		sql = "SELECT adjustvalue.* FROM adjustvalue WHERE ucase(totype) in ('Distribution','transferout') and tono = ?"

        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = sql
        cmd.Parameters.Append(cmd.CreateParameter("tono", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, invno))

        ' A static cursor is used so that RecordCount gives a real count, which the branch below
        ' depends on.
        rst.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
		If rst.RecordCount > 0 Then
			rst.MoveFirst()

			sql = ""

			Do Until rst.EOF
				Sql2 = ""
				a = rst.Fields("fromno").Value
				mon_int = rst.Fields("amount").Value


				' Rows of any other type add no sub-query. The adjustvalue amount is written as a
				' literal column, so every matching dated row repeats that same amount.
				If rst.Fields("type").Value = pmsTranstype.ttadjustvariation_CheckInv_out Then

                    Sql2 = "select " & mon_int & " as amount ," & "[money].mdate as mdate " & " from [money] where money.mno=? and mdate >= #" & s & "#"
                    Sql2Param = a

				ElseIf rst.Fields("type").Value = pmsTranstype.ttadjustvariation_VIPAccount_Out Then
                    Sql2 = "select " & mon_int & " as amount,journal.mdate as mdate from journal where journal.mno =? and mdate >= #" & s & "#"
                    Sql2Param = a

				ElseIf rst.Fields("type").Value = pmsTranstype.ttadjustvariation_CreditCard_out Then
					Sql2 = "select " & mon_int & " as amount,credit.creditdate as mdate from credit where credit.creditno =? and creditdate >= #" & s & "#"
					Sql2Param = a

				End If

				If Sql2 = "" Then
				ElseIf sql = "" Then
					sql = Sql2

				Else
					sql = sql & " union all " & Sql2

				End If

				' Parameters are added in the same order as the sub-queries, so each ? placeholder
				' in the union receives its own fromno.
				If Sql2 <> "" Then
					sqlParams.Add(Sql2Param)
				End If


				rst.MoveNext()

            Loop

            Dim cmd2 As New ADODB.Command
            cmd2.ActiveConnection = cn
            ' The ordering applies to the whole union, so payments from all three tables are
            ' processed in date order.
            cmd2.CommandText = sql & " order by mdate "
            For Each p As String In sqlParams
                cmd2.Parameters.Append(cmd2.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p))
            Next

            rst2.Open(cmd2, , ADODB.CursorTypeEnum.adOpenStatic)


            y = rst2.RecordCount

            If rst2.RecordCount > 0 Then
                Do Until rst2.EOF

                    ' Interest runs from the previous date, because duedate is moved forward
                    ' below. For example, P_Amt 1000 at rate 10 over 73 days gives 1000*10*0.2/100
                    ' = 20.
                    tmp_dd = DateDiff("d", duedate, rst2.Fields("mdate").Value)

                    mon_int = P_Amt * in_rate * (tmp_dd / 365) / 100

                    If INTEREST_TYPE = 1 Then
                        P_Amt -= (rst2.Fields("amount").Value)
                    Else
                        ' Unless INTEREST_TYPE is 1, interest is added to principal before the
                        ' payment is subtracted.
                        P_Amt = P_Amt + mon_int - (rst2.Fields("amount").Value)
                    End If

                    total_yy_int += mon_int
                    duedate = rst2.Fields("mdate").Value

                    rst2.MoveNext()
                Loop

                ' One extra day of interest is added only when the principal changed and there was
                ' more than one payment row.
                If P_amt_ori = P_Amt Then
                Else
                    If y <> 1 Then
                        mon_int = P_Amt * in_rate * (1 / 365) / 100
                        total_yy_int += mon_int
                    End If

                End If


                ' Final stretch from the last payment date up to cdt2.
                tmp_dd = DateDiff("d", duedate, cdt2)
                mon_int = P_Amt * in_rate * (tmp_dd / 365) / 100

                If INTEREST_TYPE = 1 Then
                    P_Amt = P_Amt
                Else
                    P_Amt += mon_int
                End If

                total_yy_int += mon_int

            End If

            rst2.Close()

            mon_int = total_yy_int
            If INTEREST_TYPE = 1 Then
                ' For simple interest, the result is the total interest plus the remaining
                ' principal; otherwise P_Amt already includes the interest.
                R_amt = mon_int + P_Amt
            Else
                R_amt = P_Amt
            End If
        Else

            tmp_dd = DateDiff("d", duedate, cdt2)

            If INTEREST_TYPE = 1 Then
                mon_int = mon_int + P_Amt * in_rate * (tmp_dd / 365) / 100
            Else
                ' Example: 1000 at 10 over 365 days gives 1000*(1.1^1-1) = 100.
                mon_int = mon_int + P_Amt * ((1 + (in_rate / 100)) ^ (tmp_dd / 365) - 1)
            End If

            R_amt = mon_int + P_Amt
        End If


        If cn.State = 1 Then
            cn.Close()
        End If

        ' mon_int is still zero from its declaration here, so only this period's interest is
        ' counted.
        nk_ReturnInterenst_Original = R_amt & "::" & Format(mon_int, "#######0.00")

    End Function




End Class
