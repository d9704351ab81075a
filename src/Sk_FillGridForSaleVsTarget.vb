' Computes one row of a sale-versus-target report from two parallel sets of figures, a plain set
' and a set prefixed with C, and writes the results into row n of an MSHFlexGrid, columns 1 to 26.
' For each set it derives a net quantity (opening stock plus previous-year figure minus closing
' stock), differences against the CDT figures, and percentages against the target quantity. When
' P_MRt is above 1, the FORSEC arguments are used for the stock-based amounts. When P_Rt1 is 1,
' the switchable columns show amounts instead of quantities. A nonzero P_CRt makes the C set
' subtract the plain set's closing stock. The percentage variables are written to columns 11 and
' 21 first and then reused for columns 25 and 26, so the order of steps matters.
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Every argument is an Object read through Val, so text is parsed only up to its first
    ''' non-numeric character, and text with no leading digits counts as zero.
    ''' </summary>
    Public Function Sk_FillGridForSaleVsTarget(ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal n As Object, ByVal P_TGTQ As Object, ByVal P_TGTA As Object, ByVal P_PRYQ As Object, ByVal P_PRYA As Object, ByVal P_CDTQ As Object, ByVal P_CDTA As Object, ByVal P_OPINVQ As Object, ByVal P_OPINVA As Object, ByVal P_CURINVQ As Object, ByVal P_CURINVA As Object, ByVal P_CTGTQ As Object, ByVal P_CTGTA As Object, ByVal P_CPRYQ As Object, ByVal P_CPRYA As Object, ByVal P_CCDTQ As Object, ByVal P_CCDTA As Object, ByVal P_COPINVQ As Object, ByVal P_COPINVA As Object, ByVal P_CCURINVQ As Object, ByVal P_CCURINVA As Object, ByVal P_Rt1 As Object, ByVal P_CRt As Object, ByVal P_PRYAFORSEC As Object, ByVal P_CDTAFORSEC As Object, ByVal P_CPRYAFORSEC As Object, ByVal P_CCDTAFORSEC As Object, ByVal P_MRt As Object, ByVal P_OPINVAFORSEC As Object, ByVal P_CURINVAFORSEC As Object, ByVal P_COPINVAFORSEC As Object, ByVal P_CCURINVAFORSEC As Object)

        ' Any step that raises an error is skipped and the rest of the row is still filled, so a
        ' failure leaves that cell as it was instead of stopping the report.
        On Error Resume Next
        Dim SK_ERR As clsPmsErrorLog

        SK_ERR = New clsPmsErrorLog


        Dim SK_TTL_CPRYA, SK_TTL_CTTLOH, SK_TTL_CLOBH, SK_TTL_CTTL, SK_TTL_CCDTA As Double
        Dim SK_TTL_OPINV, SK_TTL_CDTQ, SK_TTL_CDTA, SK_TTL_TTLOH, SK_TTL_LOBH, SK_TTL_TTL, SK_TTL_COPINV As Double
        Dim SK_TTL_DIFFPER, SK_TTL_CDTAQTY, SK_TTL_CLOBHPER, SK_TTL_CDIFFPER, SK_TTL_COPINVA As Double

        ' Worked example: opening 40 plus previous year 150 minus closing 30 gives 160.
        SK_TTL_OPINV = Val(P_OPINVQ) + Val(P_PRYQ) - Val(P_CURINVQ)


        ' P_MRt above 1 switches the stock-based amounts to their FORSEC forms, including
        ' SK_TTL_LOBH and the C amounts below. SK_TTL_CDTA and SK_TTL_CCDTA always use the plain
        ' amounts.
        If Val(P_MRt) > 1 Then
            SK_TTL_CDTAQTY = Val(P_OPINVAFORSEC) + Val(P_PRYAFORSEC) - Val(P_CURINVAFORSEC)

        Else
            SK_TTL_CDTAQTY = Val(P_OPINVA) + Val(P_PRYA) - Val(P_CURINVA)

        End If
        ' With P_PRYQ 150 and P_CDTQ 100 this is 50, shown in column 9 and used for column 11.
        SK_TTL_CDTQ = Val(P_PRYQ) - Val(P_CDTQ)

        SK_TTL_CDTA = Val(P_PRYA) - Val(P_CDTA)

        'this for direct 
        SK_TTL_TTL = Val(SK_TTL_OPINV) - Val(P_CDTQ)

        If Val(P_MRt) > 1 Then
            SK_TTL_LOBH = Val(SK_TTL_CDTAQTY) - Val(P_CDTAFORSEC)
        Else
            SK_TTL_LOBH = Val(SK_TTL_CDTAQTY) - Val(P_CDTA)
        End If

        ' Continuing the example with target 200, this gives 50 / 200 * 100 = 25. The guard yields
        ' 0 when either value is zero or negative, which also prevents dividing by zero.
        If Val(SK_TTL_CDTQ) > 0 And Val(P_TGTQ) > 0 Then
            SK_TTL_DIFFPER = (Val(SK_TTL_CDTQ) / Val(P_TGTQ)) * 100
        Else
            SK_TTL_DIFFPER = 0
        End If

        ' SK_TTL_TTL is 160 - 100 = 60, so column 14 shows 60 / 200 * 100 = 30.
        If Val(SK_TTL_TTL) > 0 And Val(P_TGTQ) > 0 Then
            SK_TTL_TTLOH = (Val(SK_TTL_TTL) / Val(P_TGTQ)) * 100
        Else
            SK_TTL_TTLOH = 0
        End If

        ' This is closing stock as a share of SK_TTL_TTL. It is shown only when the column 11
        ' percentage, the closing quantity and SK_TTL_TTL are all positive.
        If Val(SK_TTL_DIFFPER) > 0 And Val(P_CURINVQ) > 0 And Val(SK_TTL_TTL) > 0 Then
            ' In the example this is 30 / 60 * 100 = 50.
            SK_TTL_CLOBHPER = (Val(P_CURINVQ) / Val(SK_TTL_TTL)) * 100
        Else
            SK_TTL_CLOBHPER = 0
        End If

        'for coal

        If P_CRt = 0 Then

            ' A zero P_CRt makes the C set subtract its own closing stock.
            SK_TTL_COPINV = Val(P_COPINVQ) + Val(P_CPRYQ) - Val(P_CCURINVQ)
            If Val(P_MRt) > 1 Then
                SK_TTL_COPINVA = Val(P_COPINVAFORSEC) + Val(P_CPRYAFORSEC) - Val(P_CCURINVAFORSEC)
            Else
                SK_TTL_COPINVA = Val(P_COPINVA) + Val(P_CPRYA) - Val(P_CCURINVA)
            End If

        Else

            ' With a nonzero P_CRt, the plain closing quantity and amounts replace the C ones,
            ' which changes columns 22, 23, 24 and 26.
            SK_TTL_COPINV = Val(P_COPINVQ) + Val(P_CPRYQ) - Val(P_CURINVQ)

            If Val(P_MRt) > 1 Then
                SK_TTL_COPINVA = Val(P_COPINVAFORSEC) + Val(P_CPRYAFORSEC) - Val(P_CURINVAFORSEC)
            Else
                SK_TTL_COPINVA = Val(P_COPINVA) + Val(P_CPRYA) - Val(P_CURINVA)
            End If
        End If
        ' Despite its name this holds a quantity: the C previous-year quantity minus the C CDT
        ' quantity, used for columns 19 and 21.
        SK_TTL_CPRYA = Val(P_CPRYQ) - Val(P_CCDTQ)

        SK_TTL_CCDTA = Val(P_CPRYA) - Val(P_CCDTA)

        ' The C counterpart of SK_TTL_TTL, feeding columns 22 and 24.
        SK_TTL_CTTL = Val(SK_TTL_COPINV) - Val(P_CCDTQ)

        If Val(P_MRt) > 1 Then
            SK_TTL_CLOBH = Val(SK_TTL_COPINVA) - Val(P_CCDTAFORSEC)
        Else
            SK_TTL_CLOBH = Val(SK_TTL_COPINVA) - Val(P_CCDTA)
        End If

        ' Same rule as column 11: zero unless both the difference and the C target quantity are
        ' positive.
        If Val(SK_TTL_CPRYA) > 0 And Val(P_CTGTQ) > 0 Then

            SK_TTL_CDIFFPER = (Val(SK_TTL_CPRYA) / Val(P_CTGTQ)) * 100
        Else
            SK_TTL_CDIFFPER = 0
        End If

        If Val(SK_TTL_CTTL) > 0 And Val(P_CTGTQ) > 0 Then
            SK_TTL_CTTLOH = Val(SK_TTL_CTTL) / Val(P_CTGTQ) * 100
        Else
            SK_TTL_CTTLOH = 0
        End If


        ' Columns 1, 3, 5, 7, 9, 12, 15, 17, 19 and 22 each show the amount with two decimals when
        ' P_Rt1 is 1, otherwise the quantity with up to four decimals.
        If P_Rt1 = 1 Then
            P_Tgt.set_TextMatrix(n, 1, Format(Val(P_TGTA), "########0.00"))

        Else
            P_Tgt.set_TextMatrix(n, 1, Format(Val(P_TGTQ), "########0.0###"))
        End If
        ' Reading the cell back through Val and writing the number again drops the fixed
        ' formatting, so "12.50" is stored as 12.5 and "0.00" as 0.
        P_Tgt.set_TextMatrix(n, 1, Val(P_Tgt.get_TextMatrix(n, 1)))

        ' Column 2 always holds the target amount, whichever figure column 1 shows.
        P_Tgt.set_TextMatrix(n, 2, Format(Val(P_TGTA), "########0.00"))

        ''coal prev yr
        If P_Rt1 = 1 Then
            P_Tgt.set_TextMatrix(n, 3, Format(Val(P_PRYA), "########0.00"))
        Else
            P_Tgt.set_TextMatrix(n, 3, Format(Val(P_PRYQ), "########0.0###"))
        End If
        P_Tgt.set_TextMatrix(n, 3, Val(P_Tgt.get_TextMatrix(n, 3)))

        P_Tgt.set_TextMatrix(n, 4, Format(Val(P_PRYA), "########0.00"))

        '''Acc Windows Selection
        If P_Rt1 = 1 Then

            ' Column 5 takes the derived amount, which follows P_MRt, rather than a passed-in
            ' amount.
            P_Tgt.set_TextMatrix(n, 5, Format(Val(SK_TTL_CDTAQTY), "########0.00"))

        Else
            P_Tgt.set_TextMatrix(n, 5, Format(Val(SK_TTL_OPINV), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 5, Val(P_Tgt.get_TextMatrix(n, 5)))

        ' Column 6 shows this amount even when column 5 shows the quantity.
        P_Tgt.set_TextMatrix(n, 6, Format(Val(SK_TTL_CDTAQTY), "########0.00"))

        If P_Rt1 = 1 Then
            P_Tgt.set_TextMatrix(n, 7, Format(Val(P_CDTA), "########0.00"))
        Else
            P_Tgt.set_TextMatrix(n, 7, Format(Val(P_CDTQ), "########0.0###"))
        End If


        P_Tgt.set_TextMatrix(n, 7, Val(P_Tgt.get_TextMatrix(n, 7)))

        P_Tgt.set_TextMatrix(n, 8, Format(Val(P_CDTA), "########0.00"))

        If P_Rt1 = 1 Then
            P_Tgt.set_TextMatrix(n, 9, Format(Val(SK_TTL_CDTA), "########0.00"))
        Else
            P_Tgt.set_TextMatrix(n, 9, Format(Val(SK_TTL_CDTQ), "########0.0###"))
        End If
        P_Tgt.set_TextMatrix(n, 9, Val(P_Tgt.get_TextMatrix(n, 9)))

        P_Tgt.set_TextMatrix(n, 10, Format(Val(SK_TTL_CDTA), "########0.00"))


        'txtObhDiffPer
        P_Tgt.set_TextMatrix(n, 11, Format(Val(SK_TTL_DIFFPER), "########0.00"))

        ' Column 12 shows SK_TTL_LOBH or SK_TTL_TTL, and column 13 always repeats SK_TTL_LOBH.
        If P_Rt1 = 1 Then
            P_Tgt.set_TextMatrix(n, 12, Format(Val(SK_TTL_LOBH), "########0.00"))
        Else
            P_Tgt.set_TextMatrix(n, 12, Format(Val(SK_TTL_TTL), "########0.0###"))
        End If
        P_Tgt.set_TextMatrix(n, 12, Val(P_Tgt.get_TextMatrix(n, 12)))
        'direct
        P_Tgt.set_TextMatrix(n, 13, Format(Val(SK_TTL_LOBH), "########0.00"))

        'direct

        P_Tgt.set_TextMatrix(n, 14, Format(Val(SK_TTL_TTLOH), "########0.00"))

        ''closing stock                       
        If P_Rt1 = 1 Then
            ' Column 15 has no amount companion; column 16 shows the closing percentage instead.
            P_Tgt.set_TextMatrix(n, 15, Format(Val(P_CURINVA), "########0.00"))
        Else
            P_Tgt.set_TextMatrix(n, 15, Format(Val(P_CURINVQ), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 15, Val(P_Tgt.get_TextMatrix(n, 15)))

        'clo%
        P_Tgt.set_TextMatrix(n, 16, Format(Val(SK_TTL_CLOBHPER), "########0.00"))

        ''coal tgt q
        If P_Rt1 = 1 Then
            P_Tgt.set_TextMatrix(n, 17, Format(Val(P_CTGTA), "########0.00"))
        Else
            P_Tgt.set_TextMatrix(n, 17, Format(Val(P_CTGTQ), "########0.0###"))
        End If

        P_Tgt.set_TextMatrix(n, 17, Val(P_Tgt.get_TextMatrix(n, 17)))

        P_Tgt.set_TextMatrix(n, 18, Format(Val(P_CTGTA), "########0.00"))

        If P_Rt1 = 1 Then
            ' Column 19 shows either the C amount difference or the C quantity difference.
            P_Tgt.set_TextMatrix(n, 19, Format(Val(SK_TTL_CCDTA), "########0.00"))
        Else
            P_Tgt.set_TextMatrix(n, 19, Format(Val(SK_TTL_CPRYA), "########0.0###"))
        End If
        P_Tgt.set_TextMatrix(n, 19, Val(P_Tgt.get_TextMatrix(n, 19)))

        P_Tgt.set_TextMatrix(n, 20, Format(Val(SK_TTL_CCDTA), "########0.00"))

        P_Tgt.set_TextMatrix(n, 21, Format(Val(SK_TTL_CDIFFPER), "########0.00"))

        If P_Rt1 = 1 Then
            ' Column 22 shows SK_TTL_CLOBH or SK_TTL_CTTL, and column 23 always repeats
            ' SK_TTL_CLOBH.
            P_Tgt.set_TextMatrix(n, 22, Format(Val(SK_TTL_CLOBH), "########0.00"))
        Else
            P_Tgt.set_TextMatrix(n, 22, Format(Val(SK_TTL_CTTL), "########0.0###"))
        End If
        P_Tgt.set_TextMatrix(n, 22, Val(P_Tgt.get_TextMatrix(n, 22)))

        P_Tgt.set_TextMatrix(n, 23, Format(Val(SK_TTL_CLOBH), "########0.00"))


        ''bnk total o/h
        P_Tgt.set_TextMatrix(n, 24, Format(Val(SK_TTL_CTTLOH), "########0.00"))

        ' SK_TTL_DIFFPER is reused here with a new meaning, the CDT quantity as a share of net
        ' quantity. It must stay after the column 11 write and the SK_TTL_CLOBHPER test that read
        ' the old value. In the example this is 100 / 160 * 100 = 62.5.
        If Val(SK_TTL_OPINV) > 0 And Val(P_CDTQ) > 0 Then
            SK_TTL_DIFFPER = Val(P_CDTQ) / Val(SK_TTL_OPINV) * 100
        Else
            SK_TTL_DIFFPER = 0
        End If

        ' Same reuse for the C set. It must come after the column 21 write, and when P_CRt is
        ' nonzero the denominator already reflects the plain closing stock.
        If Val(SK_TTL_COPINV) > 0 And Val(P_CCDTQ) > 0 Then
            SK_TTL_CDIFFPER = Val(P_CCDTQ) / Val(SK_TTL_COPINV) * 100
        Else
            SK_TTL_CDIFFPER = 0
        End If

        P_Tgt.set_TextMatrix(n, 25, Format(Val(SK_TTL_DIFFPER), "########0.00"))


        ' Column 26 is the C counterpart of column 25 and completes the row.
        P_Tgt.set_TextMatrix(n, 26, Format(Val(SK_TTL_CDIFFPER), "########0.00"))

    End Function


End Class
