' Two routines write one row of a ratio-analysis grid. Sk_FillGridForRatioanalysis puts seven
' amounts into columns 1, 2, 3, 5, 7, 9 and 11, then reads those cells back to fill the percentage
' columns 4, 6, 8, 10 and 12 and the derived columns 13 to 15. Sk_TotalForRatioanalysis writes
' only the seven amount columns. Each amount is rounded to a whole number when P_Rt is 1, or else
' written with two decimals. Both routines run under On Error Resume Next, so a step that fails is
' skipped silently and the rest of the row is still written.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' The ratios are computed from the cell text already written, not from the parameters. So when
    ''' P_Rt is 1 they use the rounded amounts. For example, P_Tgt1 = 100000 and P_SecAmt1 = 80000
    ''' give column 4 = 80.00.
    ''' </summary>
    Public Sub Sk_FillGridForRatioanalysis(ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal n As Integer, ByVal P_Rt As Integer, ByVal P_Tgt1 As Object, ByVal P_NetSale1 As Double, ByVal P_SecAmt1 As Double, ByVal P_Expense1 As Double, ByVal P_Sample1 As Double, ByVal P_GiftAmt1 As Double, ByVal P_Coll1 As Double)
        'P_Tgt      = Target Matrix
        'P_NetSale  = Net Sale Amt
        'P_Rt       = Rounding
        'P_SecAmt   = Secured Amt
        'P_Expense  = Expense Amt
        'P_Sample   = Sample Amt
        'P_GiftAmt  = Gift Amt
        'P_Coll     = Collection%

        On Error Resume Next
        Dim AvgArHold As Double
        Dim Avgholdprcnt As Double
        Dim TnoDays As Double
        Dim TargetDays As Double
        Dim PotHold As Double

        Dim PmsErrorLog As New clsPmsErrorLog

        ' Math.Round on a Double rounds a midpoint to the even neighbour, so 2.5 becomes 2 and 3.5
        ' becomes 4.
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 1, Math.Round(Val(P_Tgt1)))
        Else
            ' The format keeps at least one integer digit and exactly two decimals with no
            ' thousands separator, so 0.5 becomes "0.50".
            P_Tgt.set_TextMatrix(n, 1, Format(Val(P_Tgt1), "########0.00"))
        End If
        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 2, Math.Round(Val(P_NetSale1)))
        Else
            P_Tgt.set_TextMatrix(n, 2, Format(Val(P_NetSale1), "########0.00"))
        End If
        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 3, Math.Round(Val(P_SecAmt1)))
        Else
            P_Tgt.set_TextMatrix(n, 3, Format(Val(P_SecAmt1), "########0.00"))
        End If
        '=================================================
        Dim x As Double
        ' Both cells must be nonzero, so a zero column 1 yields 0 rather than a division by zero.
        If Val(P_Tgt.get_TextMatrix(n, 1)) <> 0 And Val(P_Tgt.get_TextMatrix(n, 3)) <> 0 Then
            x = Val(P_Tgt.get_TextMatrix(n, 3)) / Val(P_Tgt.get_TextMatrix(n, 1)) * 100
        Else
            x = 0
        End If
        P_Tgt.set_TextMatrix(n, 4, Format(Val(x), "########0.00"))
        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 5, Math.Round(Val(P_Expense1)))
        Else
            P_Tgt.set_TextMatrix(n, 5, Format(Val(P_Expense1), "########0.00"))
        End If

        ' Columns 6, 8, 10 and 12 follow one pattern: the amount in the column to their left as a
        ' percentage of column 3. Each is 0 when either cell is zero.
        If Val(P_Tgt.get_TextMatrix(n, 3)) <> 0 And Val(P_Tgt.get_TextMatrix(n, 5)) <> 0 Then
            x = Val(P_Tgt.get_TextMatrix(n, 5)) / Val(P_Tgt.get_TextMatrix(n, 3)) * 100
        Else
            x = 0
        End If
        P_Tgt.set_TextMatrix(n, 6, Format(Val(x), "########0.00"))
        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 7, Math.Round(Val(P_Sample1)))
        Else
            P_Tgt.set_TextMatrix(n, 7, Format(Val(P_Sample1), "########0.00"))
        End If

        If Val(P_Tgt.get_TextMatrix(n, 3)) <> 0 And Val(P_Tgt.get_TextMatrix(n, 7)) <> 0 Then
            x = Val(P_Tgt.get_TextMatrix(n, 7)) / Val(P_Tgt.get_TextMatrix(n, 3)) * 100
        Else
            x = 0
        End If
        P_Tgt.set_TextMatrix(n, 8, Format(Val(x), "########0.00"))
        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 9, Math.Round(Val(P_GiftAmt1)))
        Else
            P_Tgt.set_TextMatrix(n, 9, Format(Val(P_GiftAmt1), "########0.00"))
        End If

        If Val(P_Tgt.get_TextMatrix(n, 3)) <> 0 And Val(P_Tgt.get_TextMatrix(n, 9)) <> 0 Then
            x = Val(P_Tgt.get_TextMatrix(n, 9)) / Val(P_Tgt.get_TextMatrix(n, 3)) * 100
        Else
            x = 0
        End If
        P_Tgt.set_TextMatrix(n, 10, Format(Val(x), "########0.00"))
        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 11, Math.Round(Val(P_Coll1)))
        Else
            P_Tgt.set_TextMatrix(n, 11, Format(Val(P_Coll1), "########0.00"))
        End If
        If Val(P_Tgt.get_TextMatrix(n, 3)) <> 0 And Val(P_Tgt.get_TextMatrix(n, 11)) <> 0 Then
            x = Val(P_Tgt.get_TextMatrix(n, 11)) / Val(P_Tgt.get_TextMatrix(n, 3)) * 100
        Else
            x = 0
        End If
        P_Tgt.set_TextMatrix(n, 12, Format(Val(x), "########0.00"))
        '=============================================
        If Val(P_Tgt.get_TextMatrix(n, 3)) <> 0 Then
            If Val(P_Tgt.get_TextMatrix(n, 3)) <> 0 Then
                ' AvgArHold is half of column 3. With column 3 = 80000 it is 40000.
                AvgArHold = Val(P_Tgt.get_TextMatrix(n, 3)) / 2
            Else
                AvgArHold = 0
            End If
            Avgholdprcnt = 0
            ' PotHold adds the expense, sample and gift cells. TnoDays is AvgArHold minus that sum
            ' and can be negative. With 4000 + 2000 + 2000 = 8000, TnoDays is 32000 and column 13
            ' is 32000 / 80000 * 100 = 40.00.
            PotHold = Val(P_Tgt.get_TextMatrix(n, 5)) + Val(P_Tgt.get_TextMatrix(n, 7)) + Val(P_Tgt.get_TextMatrix(n, 9))
            TnoDays = Val(AvgArHold) - Val(PotHold)
            If Val(P_Tgt.get_TextMatrix(n, 3)) <> 0 And Val(TnoDays) <> 0 Then
                Avgholdprcnt = Val(TnoDays) / Val(P_Tgt.get_TextMatrix(n, 3)) * 100
            Else
                Avgholdprcnt = 0
            End If
            P_Tgt.set_TextMatrix(n, 13, Format(Val(Avgholdprcnt), "########0.00"))
            ' The adjustment band is chosen from column 4 as formatted to two decimals. Below 65
            ' it subtracts 10, from 65 to below 75 it subtracts 3, from 75 to below 80 it adds
            ' nothing, and at 80 or above it adds 3. With column 4 = 80.00 and column 13 = 40.00,
            ' column 14 is 43.00.
            If (Val(P_Tgt.get_TextMatrix(n, 4)) < 65) Then
                TargetDays = Val(Avgholdprcnt) - 10
            ElseIf (Val(P_Tgt.get_TextMatrix(n, 4)) >= 65) And (Val(P_Tgt.get_TextMatrix(n, 4)) < 75) Then
                TargetDays = Val(Avgholdprcnt) - 3
            ElseIf (Val(P_Tgt.get_TextMatrix(n, 4)) >= 75) And (Val(P_Tgt.get_TextMatrix(n, 4)) < 80) Then
                TargetDays = Val(Avgholdprcnt) - 0
            ElseIf (Val(P_Tgt.get_TextMatrix(n, 4)) >= 80) Then
                TargetDays = Val(Avgholdprcnt) + 3
            End If
            P_Tgt.set_TextMatrix(n, 14, Format(Val(TargetDays), "########0.00"))
            Dim tc As Double
            ' tc repeats the column 12 calculation from the raw quotient rather than reading back
            ' the two-decimal text in column 12.
            If Val(P_Tgt.get_TextMatrix(n, 3)) <> 0 And Val(P_Tgt.get_TextMatrix(n, 11)) <> 0 Then
                tc = Val(P_Tgt.get_TextMatrix(n, 11)) / Val(P_Tgt.get_TextMatrix(n, 3)) * 100
            Else
                tc = 0
            End If
            Dim G_Tadh As Double
            ' Column 15 is tc plus TargetDays. With column 11 = 20000 and column 3 = 80000, tc is
            ' 25, so column 15 is 25 + 43 = 68.00.
            G_Tadh = Val(tc) + Val(TargetDays)
            P_Tgt.set_TextMatrix(n, 15, Format(Val(G_Tadh), "########0.00"))
        Else
            P_Tgt.set_TextMatrix(n, 13, "0.00")
            P_Tgt.set_TextMatrix(n, 14, "0.00")
            P_Tgt.set_TextMatrix(n, 15, "0.00")
        End If
        '=============================================
    End Sub
    
    ''' <summary>
    ''' Fills a totals row with the same amount columns and the same rounding rule. It never writes
    ''' columns 4, 6, 8, 10, 12 or 13 to 15, so those cells keep whatever text they already held.
    ''' </summary>
    Public Sub Sk_TotalForRatioanalysis(ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal n As Integer, ByVal P_Rt As Integer, ByVal P_Tgt1 As Object, ByVal P_NetSale1 As Double, ByVal P_SecAmt1 As Double, ByVal P_Expense1 As Double, ByVal P_Sample1 As Double, ByVal P_GiftAmt1 As Double, ByVal P_Coll1 As Double)
        'P_Tgt      = Target Matrix
        'P_NetSale  = Net Sale Amt
        'P_Rt       = Rounding
        'P_SecAmt   = Secured Amt
        'P_Expense  = Expense Amt
        'P_Sample   = Sample Amt
        'P_GiftAmt  = Gift Amt
        'P_Coll     = Collection%

        On Error Resume Next

        Dim PmsErrorLog As New clsPmsErrorLog

        ' P_Tgt1 is an Object, so Val turns its value into a number first. Text that Val cannot
        ' read as a number gives 0.
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 1, Math.Round(Val(P_Tgt1)))
        Else
            P_Tgt.set_TextMatrix(n, 1, Format(Val(P_Tgt1), "########0.00"))
        End If
        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 2, Math.Round(Val(P_NetSale1)))
        Else
            P_Tgt.set_TextMatrix(n, 2, Format(Val(P_NetSale1), "########0.00"))
        End If
        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 3, Math.Round(Val(P_SecAmt1)))
        Else
            P_Tgt.set_TextMatrix(n, 3, Format(Val(P_SecAmt1), "########0.00"))
        End If

        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 5, Math.Round(Val(P_Expense1)))
        Else
            P_Tgt.set_TextMatrix(n, 5, Format(Val(P_Expense1), "########0.00"))
        End If

        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 7, Math.Round(Val(P_Sample1)))
        Else
            P_Tgt.set_TextMatrix(n, 7, Format(Val(P_Sample1), "########0.00"))
        End If

        '=============================================
        If Val(P_Rt) = 1 Then
            P_Tgt.set_TextMatrix(n, 9, Math.Round(Val(P_GiftAmt1)))
        Else
            P_Tgt.set_TextMatrix(n, 9, Format(Val(P_GiftAmt1), "########0.00"))
        End If

        '=============================================
        If Val(P_Rt) = 1 Then
            ' Column 11 is written like every other amount. No percentage is derived from it in
            ' this routine.
            P_Tgt.set_TextMatrix(n, 11, Math.Round(Val(P_Coll1)))
        Else
            P_Tgt.set_TextMatrix(n, 11, Format(Val(P_Coll1), "########0.00"))
        End If

        '=============================================
    End Sub

End Class
