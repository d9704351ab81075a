' Builds one row of a sale-versus-target report from period and cumulative figures and writes it
' into row n of the flex grid P_Tgt, in columns 1 to 26. Balances, changes and percentages are all
' derived first, then written to the grid, with the last two achievement percentages computed and
' written at the end. In columns 1, 3, 5, 7, 9, 12, 15, 17, 19 and 22, P_Rt1 = 1 shows an amount
' and any other value shows a quantity. The column after each of these, where there is one, always
' holds the amount. P_MRt above 1 switches every amount balance to the FORSEC inputs, while
' quantities never change.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4

    Function Sk_FillGridForSaleVsTarget_210318(ByVal P_Tgt As MSHierarchicalFlexGridLib.MSHFlexGrid,
                                     ByVal n As Object, ByVal P_TGTQ As Object, ByVal P_TGTA As Object, ByVal P_PRYQ As Object, ByVal P_PRYA As Object, ByVal P_CDTQ As Object,
                                     ByVal P_CDTA As Object, ByVal P_OPINVQ As Object, ByVal P_OPINVA As Object, ByVal P_CURINVQ As Object, ByVal P_CURINVA As Object,
                                     ByVal P_CTGTQ As Object, ByVal P_CTGTA As Object, ByVal P_CPRYQ As Object, ByVal P_CPRYA As Object, ByVal P_CCDTQ As Object,
                                     ByVal P_CCDTA As Object, ByVal P_COPINVQ As Object, ByVal P_COPINVA As Object, ByVal P_CCURINVQ As Object, ByVal P_CCURINVA As Object,
                                     ByVal P_Rt1 As Object, ByVal P_CRt As Object, ByVal P_PRYAFORSEC As Object, ByVal P_CDTAFORSEC As Object, ByVal P_CPRYAFORSEC As Object,
                                     ByVal P_CCDTAFORSEC As Object, ByVal P_MRt As Object, ByVal P_OPINVAFORSEC As Object, ByVal P_CURINVAFORSEC As Object,
                                     ByVal P_COPINVAFORSEC As Object, ByVal P_CCURINVAFORSEC As Object)


        '-- BALANCE AMT. IN QTY.
        Dim Bal_Prior_Qty, Bal_Prior_Amt, Chg_Bal_Prior_Qty, Chg_Bal_Prior_Amt, Bal_Curr_Qty, Bal_Curr_Amt, Per_Bal_Prior_Qty, Chg_Bal_Curr_Qty, Sal_Var_Qty, Cum_Bal_Prior_Qty, Cum_Bal_Prior_Amt, Chg_Sal_Var_Qty, Chg_Sal_Var_Amt, Cum_Bal_Curr_Qty, Cum_Bal_Curr_Amt, Per_Sal_Var_Qty, Per_Cum_Bal_Curr_Qty, Ach_Prior_Qty, Ach_Cum_Prior_Qty As Object
        ' With Resume Next, a failed Val, division or grid write skips only that statement and
        ' does not reach the caller, so the remaining cells are still filled.
        On Error Resume Next
        Dim objError As New clsPmsErrorLog

        ' Prior balance is opening plus PRY minus current invoice, for example 100 + 50 - 30 =
        ' 120.
        Bal_Prior_Qty = Val(P_OPINVQ) + Val(P_PRYQ) - Val(P_CURINVQ)

        ' Only amounts depend on P_MRt. A value above 1 reads the FORSEC variants of opening, PRY
        ' and current invoice.
        If Val(P_MRt) > 1 Then
            Bal_Prior_Amt = Val(P_OPINVAFORSEC) + Val(P_PRYAFORSEC) - Val(P_CURINVAFORSEC)
        Else
            Bal_Prior_Amt = Val(P_OPINVA) + Val(P_PRYA) - Val(P_CURINVA)
        End If


        ' The change uses PRY minus CDT only, ignoring opening inventory, unlike the balances
        ' above.
        Chg_Bal_Prior_Qty = Val(P_PRYQ) - Val(P_CDTQ)
        Chg_Bal_Prior_Amt = Val(P_PRYA) - Val(P_CDTA)


        ' The current balance continues from the prior balance, for example 120 - 40 = 80.
        Bal_Curr_Qty = Val(Bal_Prior_Qty) - Val(P_CDTQ)

        If Val(P_MRt) > 1 Then
            Bal_Curr_Amt = Val(Bal_Prior_Amt) - Val(P_CDTAFORSEC)
        Else
            Bal_Curr_Amt = Val(Bal_Prior_Amt) - Val(P_CDTA)
        End If

        ' Both operands must be positive, which avoids division by zero and leaves a zero or
        ' negative change at 0%. For example, a change of 10 against a target of 200 gives 5.
        If Val(Chg_Bal_Prior_Qty) > 0 And Val(P_TGTQ) > 0 Then
            Per_Bal_Prior_Qty = Val(Chg_Bal_Prior_Qty) / Val(P_TGTQ) * 100
        Else
            Per_Bal_Prior_Qty = 0
        End If

        ' Using the example figures, 80 / 200 * 100 = 40.
        If Val(Bal_Curr_Qty) > 0 And Val(P_TGTQ) > 0 Then
            Chg_Bal_Curr_Qty = Val(Bal_Curr_Qty) / Val(P_TGTQ) * 100
        Else
            Chg_Bal_Curr_Qty = 0
        End If

        ' The result stays 0 whenever the prior-change percentage is not positive, even if the
        ' invoice and balance are valid. A negative current balance passes the <> 0 guard and
        ' yields a negative percentage. For example, 30 / 80 * 100 = 37.5.
        If Val(Per_Bal_Prior_Qty) > 0 And Val(P_CURINVQ) > 0 And Val(Bal_Curr_Qty) <> 0 Then
            Sal_Var_Qty = Val(P_CURINVQ) / Val(Bal_Curr_Qty) * 100
        Else
            Sal_Var_Qty = 0
        End If

        ' P_CRt is compared directly, without Val. At 0 the cumulative current-invoice figures are
        ' subtracted. Otherwise the period's current invoice is subtracted from the cumulative
        ' opening plus PRY.
        If P_CRt = 0 Then

            Cum_Bal_Prior_Qty = Val(P_COPINVQ) + Val(P_CPRYQ) - Val(P_CCURINVQ)
            If Val(P_MRt) > 1 Then
                Cum_Bal_Prior_Amt = Val(P_COPINVAFORSEC) + Val(P_CPRYAFORSEC) - Val(P_CCURINVAFORSEC)
            Else
                Cum_Bal_Prior_Amt = Val(P_COPINVA) + Val(P_CPRYA) - Val(P_CCURINVA)
            End If

        Else

            Cum_Bal_Prior_Qty = Val(P_COPINVQ) + Val(P_CPRYQ) - Val(P_CURINVQ)
            If Val(P_MRt) > 1 Then
                Cum_Bal_Prior_Amt = Val(P_COPINVAFORSEC) + Val(P_CPRYAFORSEC) - Val(P_CURINVAFORSEC)
            Else
                Cum_Bal_Prior_Amt = Val(P_COPINVA) + Val(P_CPRYA) - Val(P_CURINVA)
            End If

        End If


        ' This is the cumulative counterpart of the period change, PRY minus CDT over the
        ' cumulative inputs.
        Chg_Sal_Var_Qty = Val(P_CPRYQ) - Val(P_CCDTQ)
        Chg_Sal_Var_Amt = Val(P_CPRYA) - Val(P_CCDTA)

        ' The cumulative current balance follows from the cumulative prior balance, just as the
        ' period balance did.
        Cum_Bal_Curr_Qty = Val(Cum_Bal_Prior_Qty) - Val(P_CCDTQ)


        If Val(P_MRt) > 1 Then
            Cum_Bal_Curr_Amt = Val(Cum_Bal_Prior_Amt) - Val(P_CCDTAFORSEC)
        Else
            Cum_Bal_Curr_Amt = Val(Cum_Bal_Prior_Amt) - Val(P_CCDTA)
        End If

        ' Both percentages are measured against the cumulative quantity target P_CTGTQ, with the
        ' same positive-only guards as the period figures.
        If Val(Chg_Sal_Var_Qty) > 0 And Val(P_CTGTQ) > 0 Then
            Per_Sal_Var_Qty = Val(Chg_Sal_Var_Qty) / Val(P_CTGTQ) * 100
        Else
            Per_Sal_Var_Qty = 0
        End If

        If Val(Cum_Bal_Curr_Qty) > 0 And Val(P_CTGTQ) > 0 Then
            Per_Cum_Bal_Curr_Qty = Val(Cum_Bal_Curr_Qty) / Val(P_CTGTQ) * 100
        Else
            Per_Cum_Bal_Curr_Qty = 0
        End If

        ' Amounts use two fixed decimals. Quantities use one to four decimals.
        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 1, Format(Val(P_TGTA), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 1, Format(Val(P_TGTQ), "########0.0###"))
        End If

        ' Rewriting the cell with Val of its own text drops trailing zeros. For example, "12.0"
        ' becomes 12 and "1234.50" becomes 1234.5. The same rewrite follows every switchable
        ' column.
        P_Tgt.set_TextMatrix(n, 1, Val(P_Tgt.get_TextMatrix(n, 1)))
        ' With P_Rt1 = 1, columns 1 and 2 show the same amount.
        P_Tgt.set_TextMatrix(n, 2, Format(Val(P_TGTA), "########0.00"))

        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 3, Format(Val(P_PRYA), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 3, Format(Val(P_PRYQ), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 3, Val(P_Tgt.get_TextMatrix(n, 3)))
        P_Tgt.set_TextMatrix(n, 4, Format(Val(P_PRYA), "########0.00"))

        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 5, Format(Val(Bal_Prior_Amt), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 5, Format(Val(Bal_Prior_Qty), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 5, Val(P_Tgt.get_TextMatrix(n, 5)))
        P_Tgt.set_TextMatrix(n, 6, Format(Val(Bal_Prior_Amt), "########0.00"))

        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 7, Format(Val(P_CDTA), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 7, Format(Val(P_CDTQ), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 7, Val(P_Tgt.get_TextMatrix(n, 7)))
        P_Tgt.set_TextMatrix(n, 8, Format(Val(P_CDTA), "########0.00"))

        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 9, Format(Val(Chg_Bal_Prior_Amt), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 9, Format(Val(Chg_Bal_Prior_Qty), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 9, Val(P_Tgt.get_TextMatrix(n, 9)))
        P_Tgt.set_TextMatrix(n, 10, Format(Val(Chg_Bal_Prior_Amt), "########0.00"))
        ' Column 11 is the prior-change percentage of target and has no amount pair.
        P_Tgt.set_TextMatrix(n, 11, Format(Val(Per_Bal_Prior_Qty), "########0.00"))

        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 12, Format(Val(Bal_Curr_Amt), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 12, Format(Val(Bal_Curr_Qty), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 12, Val(P_Tgt.get_TextMatrix(n, 12)))
        P_Tgt.set_TextMatrix(n, 13, Format(Val(Bal_Curr_Amt), "########0.00"))
        ' Column 14 is the current balance as a percentage of the period target.
        P_Tgt.set_TextMatrix(n, 14, Format(Val(Chg_Bal_Curr_Qty), "########0.00"))

        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 15, Format(Val(P_CURINVA), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 15, Format(Val(P_CURINVQ), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 15, Val(P_Tgt.get_TextMatrix(n, 15)))
        ' Column 15 has no amount pair. Column 16 holds the invoice-to-balance percentage computed
        ' earlier.
        P_Tgt.set_TextMatrix(n, 16, Format(Val(Sal_Var_Qty), "########0.00"))

        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 17, Format(Val(P_CTGTA), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 17, Format(Val(P_CTGTQ), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 17, Val(P_Tgt.get_TextMatrix(n, 17)))
        ' Columns 17 to 24 repeat the period layout using the cumulative figures.
        P_Tgt.set_TextMatrix(n, 18, Format(Val(P_CTGTA), "########0.00"))

        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 19, Format(Val(Chg_Sal_Var_Amt), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 19, Format(Val(Chg_Sal_Var_Qty), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 19, Val(P_Tgt.get_TextMatrix(n, 19)))
        P_Tgt.set_TextMatrix(n, 20, Format(Val(Chg_Sal_Var_Amt), "########0.00"))
        P_Tgt.set_TextMatrix(n, 21, Format(Val(Per_Sal_Var_Qty), "########0.00"))

        If P_Rt1 = 1 Then


            P_Tgt.set_TextMatrix(n, 22, Format(Val(Cum_Bal_Curr_Amt), "########0.00"))
        Else

            P_Tgt.set_TextMatrix(n, 22, Format(Val(Cum_Bal_Curr_Qty), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 22, Val(P_Tgt.get_TextMatrix(n, 22)))
        P_Tgt.set_TextMatrix(n, 23, Format(Val(Cum_Bal_Curr_Amt), "########0.00"))
        P_Tgt.set_TextMatrix(n, 24, Format(Val(Per_Cum_Bal_Curr_Qty), "########0.00"))

        ' Achievement is CDT as a share of the prior balance, for example 40 / 120 * 100 ≈ 33.33.
        ' It falls to 0 unless both values are positive.
        If (Val(Bal_Prior_Qty) > 0) And Val(P_CDTQ) > 0 Then
            Ach_Prior_Qty = (Val(P_CDTQ) / Val(Bal_Prior_Qty)) * 100
        Else
            Ach_Prior_Qty = 0
        End If

        ' The cumulative achievement divides CCDT by the cumulative prior balance, which depends
        ' on the P_CRt branch above.
        If (Val(Cum_Bal_Prior_Qty) > 0) And Val(P_CCDTQ) > 0 Then
            Ach_Cum_Prior_Qty = (Val(P_CCDTQ) / Val(Cum_Bal_Prior_Qty)) * 100
        Else
            Ach_Cum_Prior_Qty = 0
        End If

        ' Columns 25 and 26 are always percentages with two decimals and are not rewritten through
        ' Val.
        P_Tgt.set_TextMatrix(n, 25, Format(Val(Ach_Prior_Qty), "########0.00"))
        P_Tgt.set_TextMatrix(n, 26, Format(Val(Ach_Cum_Prior_Qty), "########0.00"))

    End Function


End Class
