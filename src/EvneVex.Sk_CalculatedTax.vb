' Computes tax for one recordset row. It reads quantity, free quantity, rate, MRP, discount and
' tax percent, picks a taxable base by the TaxOnRate code, lowers it by LessPerOnAmt and possibly
' the line discount, and returns tax at Percent. The ByRef arguments return the base, free value,
' gross value and net value.
Imports ADODB
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Partial Public Class EvneVex
    Function Sk_CalculatedTax(ByVal Rsd As Recordset, ByRef P_Ontax As Double, ByRef P_Amt As Double, ByRef P_FreeA As Double, ByRef P_NetA As Double, ByRef P_SValueA As Double) As Double
        ' A failing field read or conversion skips only that statement, so a value may keep what
        ' it held before.
        On Error Resume Next
        Dim Oclsfun As New clsPmsErrorLog
        Dim rate, Tax As Double, Value, Qty, Disf As Double
        Dim Disper, surtax, lessval, Extax, Incval, MRP, Doper, CessPer, CessA As Double
        Dim SKduty, Perduty, DutyVal, DutyExtax, PerExcise, VAT, Convalue, Onval, P_Qty, SpValue, Tvalue As Double
        Dim FreeV, FreeA, StaxV, Fsizeval, Tcst, NetA, Cstaxv, totaltav, Ctaxav As Double
        Dim Ftaxdisf As Double
        Dim Surval As Double
        Dim Strm As String
        Disper = 0
        Doper = 0
        surtax = 0
        lessval = 0
        totaltav = 0
        Ctaxav = 0
        Value = 0
        If Not IsDBNull(Rsd.Fields("NAmt").Value) Then
            Value = Rsd.Fields("NAmt").Value
        Else : Value = 0
        End If
        P_Qty = 0
        If Not IsDBNull(Rsd.Fields("Qty").Value) Then
            P_Qty = Rsd.Fields("Qty").Value
        Else : P_Qty = 0
        End If
        Qty = 0
        If Not IsDBNull(Rsd.Fields("Qty").Value) Then
            Qty = Rsd.Fields("Qty").Value
        Else : Qty = 0
        End If
        FreeV = 0
        If Not IsDBNull(Rsd.Fields("Free").Value) Then
            FreeV = Rsd.Fields("Free").Value
        Else : FreeV = 0
        End If
        Disf = 0
        If Not IsDBNull(Rsd.Fields("DisPer").Value) Then
            Disf = Rsd.Fields("DisPer").Value
        Else : Disf = 0
        End If
        rate = 0
        SpValue = Qty * rate
        Extax = (0 - rate) * Qty
        lessval = Extax * Doper
        If Not IsDBNull(Rsd.Fields("Rate").Value) Then
            Tcst = Rsd.Fields("Rate").Value
        Else : Tcst = 0
        End If
        Ftaxdisf = (Tcst - rate) * Qty
        If Not IsDBNull(Rsd.Fields("Mrp").Value) Then
            MRP = Rsd.Fields("Mrp").Value
        Else : MRP = 0
        End If
        If Not IsDBNull(Rsd.Fields("Percent").Value) Then
            VAT = Rsd.Fields("Percent").Value
        Else : VAT = 0
        End If
        If Not IsDBNull(Rsd.Fields("LessPerOnAmt").Value) Then
            Convalue = CDbl(Format((Rsd.Fields("LessPerOnAmt").Value), "########0.00"))
        Else
            Convalue = 0
        End If
        Onval = 0

        ' Free units are added to P_Qty only, so the tax base counts them while Qty, and so gross
        ' and net values, do not.
        If Rsd.Fields("TaxonFree").Value = True Then
            Dim FreeT, FreeQ As Double
            FreeQ = Val(P_Qty) + Val(FreeV)
            FreeT = Val(FreeQ)
            P_Qty = FreeT
            Ctaxav = (0 - rate) * Val(FreeV)
        End If

        If Rsd.Fields("CalculateOn").Value = "2" And Rsd.Fields("TaxSur").Value = "1" Then
            Onval = 0
        End If

        ' TaxOnRate "1" is quantity times Rate, or NAmt for a credit note. "2" is quantity times
        ' MRP. "3" treats MRP as tax-inclusive: 10 units at MRP 11 with Percent 10 gives 110 / 110
        ' * 100 = 100.
        If Rsd.Fields("TaxOnRate").Value = "1" Then '"Rate"
            If Rsd.Fields("Type2").Value = "CREDIT NOTE" Then
                Tax = Val(Value)
            Else
                Tax = Val(P_Qty) * Val(Tcst)
            End If
        ElseIf Rsd.Fields("TaxOnRate").Value = "2" Then  'MRP
            Tax = Val(P_Qty) * Val(MRP)
        ElseIf Rsd.Fields("TaxOnRate").Value = "3" Then 'MRP
            Tax = Val(P_Qty) * Val(MRP)
            If Val(Tax) > 0 And Val(VAT) > 0 Then
                Tax = Val(P_Qty) * Val(MRP) / (100 + Val(VAT)) * 100
            Else
                Ctaxav = 0
            End If
        End If

        StaxV = 0
        Fsizeval = 0
        ' For example, Rate 50, Qty 4 and DisPer 5 give 200 * 5 / 100 = 10. A zero or negative
        ' amount or percent gives 0.
        If Val(Ftaxdisf) > 0 And Val(Disf) > 0 Then
            Cstaxv = Val(Ftaxdisf) * Val(Disf) / 100
        Else
            Cstaxv = 0
        End If
        ' Storing the formatted text in a Double rounds it to two decimals.
        Cstaxv = Format(Val(Cstaxv), "########0.00")
        Tvalue = Format(Val(Cstaxv), "########0.00")

        ' LessPerOnAmt 5 on a base of 100 removes 5.00.
        If Val(Convalue) > 0 Then
            Incval = Val(Tax) * Val(Convalue) / 100
        End If
        Incval = Format(Val(Incval), "########0.00")

        Tax = Val(Tax) - Val(Incval)

        ' The discount lowers the base only when afterbefore is 1 and the base comes from Rate.
        If Rsd.Fields("afterbefore").Value = 1 And Rsd.Fields("TaxOnRate").Value = "1" Then
            Tax = Val(Tax) - Val(Cstaxv)
        Else
            Tax = Tax
        End If

        Tax = Val(Tax) + Val(Onval)

        If Rsd.Fields("TaxSur").Value = 2 Then
            Tax = Onval
        End If

        ' Base 90 at Percent 10 returns 9.
        Surval = Val(Tax) * Val(VAT) / 100
        FreeA = Val(FreeV) * Val(Tcst)
        SpValue = Val(Qty) * Val(Tcst)
        ' Uses Qty rather than P_Qty, so free units never enter the net value.
        NetA = Val(Qty) * Val(Tcst) - Val(Tvalue)
        P_Ontax = Val(Onval)
        P_Amt = Val(Tax)
        P_FreeA = Val(FreeA)
        P_SValueA = Val(SpValue)
        P_NetA = Val(NetA)
        Sk_CalculatedTax = Surval

    End Function
End Class
