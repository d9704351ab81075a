Imports ADODB
Imports System.Drawing
Imports VB = Microsoft.VisualBasic
Imports VBA = Microsoft.VisualBasic.Compatibility.VB6
Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Fills myform's MSHFlexGrid1 with sample quantities per product and month, grouped under each
    ''' state named in P_TPROD1, then shows the form and logs the run. P_TPROD1 is a comma list of
    ''' quoted state names, placed as given into an IN clause. P_GMonth holds month headings in "MMM
    ''' yy" form such as "Apr 23", and P_Mnth holds the same months as quoted "MMMyy" keys such as
    ''' 'Apr23'. ch_k = 1 switches both queries to the p_Dt1 to p_Dt2 range.
    ''' </summary>
    Public Sub SK_StatewiseSampReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_Mnth As Object, ByVal ch_k As Object, ByVal P_GMonth As Object, ByVal p_m As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        Dim l_tran As Integer, l_mtrun As Integer, l_rec As String, k As String, kk As String, l_three As String, l_five As String, J As Double, q As Double, w As Double, temp As String, my_rec As Object, k1 As Object, pat As Object
        On Error Resume Next

        Dim sk_Log As New clsPmsErrorLog

        Dim cn As New ADODB.Connection

        ADOStrcnn = constring
        cn.Open(constring)
        Dim HQRCount As Double, TotRow As Integer, prdstr As String, ProdNo1 As String, prdno2 As Double, HQRCntStr As String
        Dim HQRSam, GrandSam, PrdSam As Double, CurrSam As Double, PrdCount As Double
        Dim statestr As String, Rptname As String

        Dim myform1 As Object = myform, Prd1 As New ADODB.Recordset, Cnt As Integer
        Dim prd_a() As Object, prd_b() As Object, chmonth As String, Row As Integer, Col As Integer

        ' p_m arrives as the number of months and sizes the per-month accumulators. It is then
        ' reused as the loop index over P_GMonth, so P_GMonth must run from 0 to p_m - 1. prd_a
        ' holds one state's monthly subtotals and prd_b the grand totals across all states.
        ReDim prd_b(p_m - 1)
        ReDim prd_a(p_m - 1)

        HQRCount = 0

        ' Rows = 2 leaves the header row plus one blank row under it. Every later row is appended
        ' by reading Rows and growing it by one.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Product Name")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        ' One column per month follows the name column, then TOTAL comes last. With three months
        ' the columns are 0 for the name, 1 to 3 for the months and 4 for TOTAL.
        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
            Cnt = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(Cnt + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, Cnt, UCase(P_GMonth(p_m)))
            myform.MSHFlexGrid1.set_ColWidth(Cnt, 1600)
            myform.MSHFlexGrid1.set_ColAlignment(Cnt, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cnt, 1)
        Next
        Cnt = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(Cnt + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, Cnt, "TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(Cnt, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(Cnt, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(Cnt, 1)

        Dim TotalState As New ADODB.Recordset
        ' Sorting by name fixes the order of the state blocks in the grid.
        statestr = "Select * From State Where Statename IN(" & P_TPROD1 & ") ORDER BY STATE.STATENAME "

        TotalState.Open(statestr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If TotalState.RecordCount > 0 Then
            TotalState.MoveFirst()
        End If
        Dim ST As Long, nst As String, Lval As Double, RCount As String
        Dim TotalHQR As New ADODB.Recordset
        Dim i, rcnt, rcnt1, rcnt2 As Integer

        Dim RecordNum1 As Long, state_bachpor2 As String, state_bachpor1 As String
        ST = TotalState.RecordCount
        While Not TotalState.EOF

            ' The progress window is opened on the first state and polled on each later one. When
            ' pmsProcessStatus returns True, the routine closes its recordset and connection and
            ' leaves before the form is shown. A letterformat other than 0 runs with no progress
            ' window.
            If letterformat = 0 Then
                i = TotalState.AbsolutePosition
                RecordNum1 = i
                Rptname = "STATE WISE SAMPLE REPORT FROM " & cdt1 & " To " & cdt2
                If Val(RecordNum1) = 1 Then
                    state_bachpor2 = pmsSetProcess("Please Wait !!! Preparing Report.....", Rptname)
                Else
                    If pmsProcessStatus(state_bachpor2, "") Then
                        TotalState.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If
                state_bachpor1 = "Gathering Information....."
            End If

            ' The state number, not its name, keys every later query for this state.
            HQRCntStr = TotalState.Fields("Stateno").Value

            ' With ch_k = 1, products come from samples dated inside p_Dt1 to p_Dt2, written as
            ' Access # date literals. Otherwise they come from the whole months listed in P_Mnth.
            If ch_k = 1 Then
                TotalHQR.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno From Product,Sample,Sampledetail,District,Area,State Where Sample.Invno = Sampledetail.Invno And Sampledetail.Pno1 = Product.Pno1 And Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(State.Stateno) = '" & HQRCntStr & "'", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Else
                TotalHQR.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno From Product,Sample,Sampledetail,District,Area,State Where Sample.Invno = Sampledetail.Invno And Sampledetail.Pno1 = Product.Pno1 And Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sample.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(State.Stateno) = '" & HQRCntStr & "'", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            End If
            RCount = TotalHQR.RecordCount
            ' A state with no sampled products gets no rows at all and is not counted in HQRCount,
            ' which decides whether the grand total row appears.
            If RCount > 0 Then
                HQRCount = HQRCount + 1


                rcnt1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rcnt1 + 1

                ' The state name row is a block heading: only its first cell is filled and painted
                ' yellow, and its month cells stay empty.
                myform.MSHFlexGrid1.set_TextMatrix(rcnt1, 0, TotalState.Fields("STATENAME").Value)

                myform.MSHFlexGrid1.Row = rcnt1
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                ' Only this state's monthly subtotals are reset; prd_b is not reset, so it keeps
                ' adding across states.
                For p_m = LBound(P_GMonth) To UBound(P_GMonth)

                    prd_a(p_m) = 0

                Next

                PrdCount = 0

                While Not TotalHQR.EOF
                    rcnt1 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rcnt1 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rcnt1, 0, TotalHQR.Fields("Product").Value)
                    prdno2 = TotalHQR.Fields("Prdno").Value
                    ' PrdSam is the grid column being filled: month k of P_GMonth goes to column k
                    ' + 1, and after the loop PrdSam points at the TOTAL column.
                    PrdSam = 1
                    For p_m = LBound(P_GMonth) To UBound(P_GMonth)


                        ' The month cell matches Invdate against the heading in 'MMM yy' form.
                        ' Under ch_k = 1 the date range also applies, so the end months are
                        ' clipped: for 15/04/2023 to 10/06/2023, the Apr 23 cell sums only 15 to
                        ' 30 April.
                        If ch_k = 1 Then

                            Prd1.Open("Select Sum(Sampledetail.Quantity) As Qty From Sampledetail , Sample , District,Area,State Where Sample.Invno = Sampledetail.Invno And Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sample.Invdate,'MMM yy') = '" & P_GMonth(p_m) & "' And Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Val(Sampledetail.Pno1) = '" & prdno2 & "' And VAl(State.Stateno) = '" & HQRCntStr & "'", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        Else
                            Prd1.Open("Select Sum(Sampledetail.Quantity) As Qty From Sampledetail , Sample , District,Area,State Where Sample.Invno = Sampledetail.Invno And Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sample.Invdate,'MMM yy') = '" & P_GMonth(p_m) & "' And Val(Sampledetail.Pno1) = '" & prdno2 & "' And VAl(State.Stateno) = '" & HQRCntStr & "'", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        End If
                        ' Sum returns Null when no sample row matches, so the cell gets 0 and the
                        ' sums below stay numeric.
                        If Not IsDBNull(Prd1.Fields("Qty").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rcnt1, PrdSam, Prd1.Fields("Qty").Value)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rcnt1, PrdSam, 0)
                        End If

                        ' The value read back from the cell is added to three running totals:
                        ' HQRSam for this row's TOTAL, prd_a for the state subtotal and prd_b for
                        ' the grand total.
                        HQRSam = Val(HQRSam) + myform.MSHFlexGrid1.get_TextMatrix(rcnt1, PrdSam)

                        prd_a(p_m) = Val(prd_a(p_m)) + myform.MSHFlexGrid1.get_TextMatrix(rcnt1, PrdSam)

                        prd_b(p_m) = Val(prd_b(p_m)) + myform.MSHFlexGrid1.get_TextMatrix(rcnt1, PrdSam)
                        ' Prd1 is reused for every cell, so it must be closed before the next
                        ' Open.
                        Prd1.Close()
                        PrdSam = PrdSam + 1

                    Next

                    myform.MSHFlexGrid1.set_TextMatrix(rcnt1, PrdSam, Val(HQRSam))

                    ' HQRSam is cleared after each row so the next product's TOTAL starts from
                    ' zero.
                    HQRSam = 0
                    PrdCount = PrdCount + 1
                    TotalHQR.MoveNext()
                End While

                ' The HQR TOTAL row is added only when the state has two or more products, since
                ' with one product it would repeat that product's row. Its TOTAL is summed from
                ' the subtotal cells just written.
                If Val(PrdCount) > 1 Then
                    PrdSam = 1
                    rcnt1 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rcnt1 + 1

                    myform.MSHFlexGrid1.set_TextMatrix(rcnt1, 0, "HQR TOTAL")
                    For p_m = LBound(P_GMonth) To UBound(P_GMonth)

                        myform.MSHFlexGrid1.set_TextMatrix(rcnt1, PrdSam, prd_a(p_m))

                        HQRSam = Val(HQRSam) + myform.MSHFlexGrid1.get_TextMatrix(rcnt1, PrdSam)
                        PrdSam = PrdSam + 1
                    Next
                    myform.MSHFlexGrid1.set_TextMatrix(rcnt1, PrdSam, Val(HQRSam))
                    HQRSam = 0
                End If
            End If
            TotalHQR.Close()

            TotalState.MoveNext()
        End While


        ' The grand total needs at least two states with products. Rows is grown twice, which
        ' leaves one blank row before GRAND TOTAL.
        If Val(HQRCount) > 1 Then
            PrdSam = 1
            rcnt1 = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rcnt1 + 1
            rcnt1 = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rcnt1 + 1
            myform.MSHFlexGrid1.set_TextMatrix(rcnt1, 0, "GRAND TOTAL")

            For p_m = LBound(P_GMonth) To UBound(P_GMonth)

                myform.MSHFlexGrid1.set_TextMatrix(rcnt1, PrdSam, prd_b(p_m))

                HQRSam = Val(HQRSam) + myform.MSHFlexGrid1.get_TextMatrix(rcnt1, PrdSam)
                PrdSam = PrdSam + 1
            Next
            myform.MSHFlexGrid1.set_TextMatrix(rcnt1, PrdSam, Val(HQRSam))
            HQRSam = 0
        End If

        ' A blank row is left after the last data row; then the header row and the product name
        ' column are frozen.
        rcnt1 = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = rcnt1 + 1

        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        myform.MSHFlexGrid1.FixedRows = 1

        If myform.MSHFlexGrid1.get_Cols() > 1 Then
            myform.MSHFlexGrid1.FixedCols = 1
        Else
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
        End If

        myform.MSHFlexGrid1.FixedCols = 1


        ' The heading shows dates as dd/MM/yy, while the progress title above uses the default
        ' date text of cdt1 and cdt2.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "STATE WISE SAMPLE REPORT FROM " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "STATE WISE SAMPLE REPORT"
        myform.Show()
        ' The user log gets the window title and at most the first 200 characters of the heading.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform1 = Nothing
        pmsCloseProcess(state_bachpor2)
        TotalState.Close()
        cn.Close()
    End Sub
End Class
