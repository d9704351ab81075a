Imports ADODB
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a state-wise sample grid on myform's MSHFlexGrid1. It has a product-name column, one
    ''' column per entry of P_GMonth ("MMM yy" form, for example "Apr 23") and a TOTAL column. Each
    ''' state in P_TPROD1 gets a yellow heading row, a row per sampled product and an HQR TOTAL row,
    ''' and a GRAND TOTAL row closes the grid. ch_k = 1 limits every sum to the p_Dt1 to p_Dt2
    ''' range; any other value uses the month keys in P_Mnth, such as 'Apr23'.
    ''' </summary>
    Public Sub SK_StatewiseSampReport_g170318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_Mnth As Object, ByVal ch_k As Object, ByVal P_GMonth As Object, ByVal p_m As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim tt As Object
        Dim pr_Process As Long
        On Error Resume Next
        Dim J4 As Object
        Dim FPName As Object
        Dim int_row As Object
        Dim FNDVAl As Object, TFNDVal As Object
        Dim int_col As Object
        Dim FPno1 As Object
        Dim FQty As Object
        Dim g1 As Object
        Dim SF As Boolean
        Dim TOTCLM As Object
        Dim PCNT As Object
        Dim ncnt As String, TCNT As Object
        Dim pindent As Object
        Dim g2 As Object, T1 As Object
        Dim TOTALCNT As Object
        Dim m As Object
        Dim P_half As Object
        Dim P_court As Object
        Dim P_PEXP As Object
        Dim P_IExp As Object
        Dim P_other As Object
        Dim P_LTP As Object
        Dim P_PTR As Object
        Dim p_mrp As Object
        Dim P_GrpNo As Object
        Dim J3 As Object
        Dim topline As Long
        Dim psum As Double
        Dim ca As Double
        Dim rcnt As Double
        Dim tm As Double
        Dim Cm As Double
        Dim TTm As Double
        Dim TCm As Double, GTCm As Double
        Dim IGCR As Object
        Dim MF As ADODB.Recordset
        Dim NF As ADODB.Recordset

        Dim northq As Object
        Dim myedit As Object
        Dim e As Object
        Dim row_pos As Object
        Dim m1Sum As Object
        Dim col_pos As Object
        Dim n_Stname As Object
        Dim g As Object
        Dim myDate As Date
        Dim g_str As Date
        Dim n As Object
        Dim e_Str As Object
        Dim o As Object
        Dim TFclm As Double
        Dim S As Object
        Dim ak As Object
        Dim SecMnth As Object
        Dim SpmTg As Object
        Dim myconn As New ADODB.Connection
        Dim CR As Object
        ADOStrcnn = constring
        ' Every recordset below shares this one connection. It is closed as soon as the state loop
        ' ends, because the grand total needs only the arrays.
        myconn.Open(constring)
        Dim auto_update As Object
        ' auto_update is the form that the grid, heading and title are written to.
        auto_update = myform
        Dim RsQty As New ADODB.Recordset
        Dim Rs As New ADODB.Recordset
        ' p_m must hold the number of months here. SSum keeps one state's subtotal per month and
        ' m_sum the total over all states, both indexed by P_GMonth positions, so P_GMonth must
        ' run from 0 to p_m - 1. After this line p_m serves only as the loop index.
        Dim SSum(0 To p_m - 1), m_sum(0 To p_m - 1) As Object
        Dim p As Object
        Dim Flg As Boolean
        Dim Tflg As Boolean
        Dim BmtQty As Object
        Dim BbmtQty As Object
        Dim Amt As Object
        Dim G_Amt As Object
        Dim bmt_amt As Object
        Dim bbmt_amt As Object
        Dim FpbMnth As Object
        Dim SpbMnth As Object
        Dim TpbMnth As Object
        Dim FbmtQty As Object
        Dim SbmtQty As Object
        Dim TbmtQty As Object
        Dim ChmpQty As Object
        Dim head As Object
        Dim bin_r As Object
        Dim tot_r As Object
        Dim GR_T As Object
        Dim nORTHSDM As Object
        Dim OrCourse As Object
        Dim order As ADODB.Recordset
        Dim s1 As Object
        Dim cnt As Object
        Dim X As Long, Y As Long, z As Long
        Dim ExTax As Object
        Dim PRec As Object
        Dim sno As Object
        Dim Chk_Flag As Integer
        Dim SCm As Object, GCm As Object
        Dim TsCm As Object
        Dim kk, ABB As Object, BBM As Object
        Dim k As String
        Dim arrqty() As Object
        Dim rarrqty() As Object
        Dim CSm As Object, CGm As Long
        Dim CtgLev As Object
        Dim Fy_Fdate As Object, Fy_Tdate As Object
        Dim scmpqty() As Object
        Dim arrclm() As Object
        Dim FData As ADODB.Recordset
        Dim FBack As String
        Dim NBack As String
        Dim NData As ADODB.Recordset
        Dim ST As Recordset
        Dim TMP_QTY As Object
        Dim CNG As Object
        Dim stname As Object
        Dim PRd As Object
        Dim prd_only As Object
        Dim arrstqty() As Object
        Dim arrstclm() As String
        Dim stcnt As Object
        Dim val_mnth As Object
        sno = 0
        ' Starting with two rows leaves a blank row under the header. Every data row is appended
        ' by reading Rows and adding one.
        auto_update.MSHFlexGrid1.Rows = 2
        auto_update.MSHFlexGrid1.set_Cols(1)
        auto_update.MSHFlexGrid1.set_TextMatrix(0, 0, "Product Name")
        auto_update.MSHFlexGrid1.set_ColWidth(0, 3000)
        auto_update.MSHFlexGrid1.set_ColAlignment(0, 1)
        auto_update.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        ' m1Sum is the index of the column being added. With twelve months, the months land in
        ' columns 1 to 12 and TOTAL lands in column 13.
        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
            m1Sum = auto_update.MSHFlexGrid1.get_Cols()
            auto_update.MSHFlexGrid1.set_Cols(m1Sum + 1)
            auto_update.MSHFlexGrid1.set_TextMatrix(0, m1Sum, UCase(P_GMonth(p_m)))
            auto_update.MSHFlexGrid1.set_ColWidth(m1Sum, 1600)
            auto_update.MSHFlexGrid1.set_ColAlignment(m1Sum, 7)
            auto_update.MSHFlexGrid1.set_ColAlignmentFixed(m1Sum, 1)
        Next
        m1Sum = auto_update.MSHFlexGrid1.get_Cols()
        auto_update.MSHFlexGrid1.set_Cols(m1Sum + 1)
        auto_update.MSHFlexGrid1.set_TextMatrix(0, m1Sum, "TOTAL")
        auto_update.MSHFlexGrid1.set_ColWidth(m1Sum, 1600)
        auto_update.MSHFlexGrid1.set_ColAlignment(m1Sum, 7)
        auto_update.MSHFlexGrid1.set_ColAlignmentFixed(m1Sum, 1)
        order = New ADODB.Recordset
        ' P_TPROD1 is pasted into the IN clause as given, so it must already be a comma list of
        ' quoted state names. Sorting by name fixes the order of the state blocks.
        s1 = "Select * From State Where Statename IN(" & P_TPROD1 & ")" & " ORDER BY STATE.STATENAME "
        order.Open(s1, myconn, ADODB.CursorTypeEnum.adOpenStatic)
        If order.RecordCount > 0 Then
            order.MoveFirst()
        End If
        pr_Process = order.RecordCount
        Do While Not order.EOF()
            ' The progress window is opened at the first state and its handle tt is polled for
            ' each later one. True from pmsProcessStatus ends the run early: order and the
            ' connection are closed, the form is not shown and pmsCloseProcess is not reached.
            If letterformat = 0 Then
                CSm = order.AbsolutePosition
                CGm = CSm
                n_Stname = "STATE WISE SAMPLE REPORT FROM " & cdt1 & " To " & cdt2
                If Val(CGm) = 1 Then
                    tt = pmsSetProcess("Please Wait !!! Preparing Report.....", n_Stname)
                Else
                    If pmsProcessStatus(tt, "") Then
                        order.Close()
                        myconn.Close()
                        Exit Sub
                    End If
                End If
                ncnt = "Gathering Information....."
            End If
            ' stname holds the state number, not its name, and every query for this state filters
            ' on it.
            stname = order.Fields("Stateno").Value
            ' Products for the state come from samples in the date range when ch_k = 1, or else
            ' from the whole months in P_Mnth. The # delimiters make p_Dt1 and p_Dt2 Access date
            ' literals.
            If ch_k = 1 Then
                Rs.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno From Product,Sample,Sampledetail,District,Area,State Where Sample.Invno = Sampledetail.Invno And Sampledetail.Pno1 = Product.Pno1 And Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(State.Stateno) = '" & stname & "'", myconn, ADODB.CursorTypeEnum.adOpenStatic)
            Else
                Rs.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno From Product,Sample,Sampledetail,District,Area,State Where Sample.Invno = Sampledetail.Invno And Sampledetail.Pno1 = Product.Pno1 And Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sample.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(State.Stateno) = '" & stname & "'", myconn, ADODB.CursorTypeEnum.adOpenStatic)
            End If
            ak = Rs.RecordCount
            ' A state with no sampled products adds no rows and does not raise stcnt. stcnt counts
            ' the states shown and decides whether the grand total appears.
            If ak > 0 Then
                stcnt = stcnt + 1
                int_row = auto_update.MSHFlexGrid1.Rows
                auto_update.MSHFlexGrid1.Rows = int_row + 1
                auto_update.MSHFlexGrid1.set_TextMatrix(int_row, 0, order.Fields("STATENAME").Value)
                auto_update.MSHFlexGrid1.Row = int_row
                auto_update.MSHFlexGrid1.Col = 0
                auto_update.MSHFlexGrid1.CellBackColor = Color.Yellow
                ' Only the state subtotals are cleared; m_sum keeps adding across states.
                For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                    SSum(p_m) = 0
                Next
                PCNT = 0
                Do While Not Rs.EOF()
                    int_row = auto_update.MSHFlexGrid1.Rows
                    auto_update.MSHFlexGrid1.Rows = int_row + 1
                    auto_update.MSHFlexGrid1.set_TextMatrix(int_row, 0, Rs.Fields("Product").Value)
                    S = Rs.Fields("Prdno").Value
                    ' int_col walks the month columns from 1. After the loop it sits one past the
                    ' last month, which is the TOTAL column.
                    int_col = 1
                    For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                        ' Each cell is one Sum query for this product, state and month, matched by
                        ' formatting Invdate as 'MMM yy' to equal the column heading. With ch_k =
                        ' 1 the range also applies: for 20/01/2024 to 05/03/2024, Jan 24 holds
                        ' only 20 to 31 January and Mar 24 only 1 to 5 March.
                        If ch_k = 1 Then
                            RsQty.Open("Select Sum(Sampledetail.Quantity) As Qty From Sampledetail , Sample , District,Area,State" & " Where Sample.Invno = Sampledetail.Invno" & " And Sample.headqtr = District.Districtno" & " And District.Areano = Area.Areano" & " And Area.Stateno = State.Stateno" & " And Format(Sample.Invdate,'MMM yy') = '" & P_GMonth(p_m) & "' And Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Sampledetail.Pno1) = '" & S & "'" & " And VAl(State.Stateno) = '" & stname & "'", myconn, ADODB.CursorTypeEnum.adOpenStatic)
                        Else
                            RsQty.Open("Select Sum(Sampledetail.Quantity) As Qty From Sampledetail , Sample , District,Area,State" & " Where Sample.Invno = Sampledetail.Invno" & " And Sample.headqtr = District.Districtno" & " And District.Areano = Area.Areano" & " And Area.Stateno = State.Stateno" & " And Format(Sample.Invdate,'MMM yy') = '" & P_GMonth(p_m) & "' And Val(Sampledetail.Pno1) = '" & S & "'" & " And VAl(State.Stateno) = '" & stname & "'", myconn, ADODB.CursorTypeEnum.adOpenStatic)
                        End If
                        ' A month with no samples gives a Null sum, which is written as 0 so the
                        ' totals below can add the cell.
                        If Not IsDBNull(RsQty.Fields("Qty").Value) Then
                            auto_update.MSHFlexGrid1.set_TextMatrix(int_row, int_col, RsQty.Fields("Qty").Value)
                        Else
                            auto_update.MSHFlexGrid1.set_TextMatrix(int_row, int_col, 0)
                        End If
                        ' The cell text read back feeds three totals: TOTALCNT for the row, SSum
                        ' for the state subtotal and m_sum for the grand total.
                        TOTALCNT = Val(TOTALCNT) + auto_update.MSHFlexGrid1.get_TextMatrix(int_row, int_col)
                        SSum(p_m) = Val(SSum(p_m)) + auto_update.MSHFlexGrid1.get_TextMatrix(int_row, int_col)
                        m_sum(p_m) = Val(m_sum(p_m)) + auto_update.MSHFlexGrid1.get_TextMatrix(int_row, int_col)
                        ' RsQty is reopened for every cell, so it must be closed first.
                        RsQty.Close()
                        int_col = int_col + 1
                    Next
                    auto_update.MSHFlexGrid1.set_TextMatrix(int_row, int_col, Val(TOTALCNT))
                    ' TOTALCNT is cleared here so the next product row, and later the total rows,
                    ' start from zero.
                    TOTALCNT = 0
                    PCNT = PCNT + 1
                    Rs.MoveNext()
                Loop
                ' The HQR TOTAL row appears only for states with more than one product, since for
                ' one product it would equal that product's row. Its TOTAL is added up from the
                ' subtotal cells just written.
                If Val(PCNT) > 1 Then
                    int_col = 1
                    int_row = auto_update.MSHFlexGrid1.Rows
                    auto_update.MSHFlexGrid1.Rows = int_row + 1
                    auto_update.MSHFlexGrid1.set_TextMatrix(int_row, 0, "HQR TOTAL")
                    For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                        auto_update.MSHFlexGrid1.set_TextMatrix(int_row, int_col, SSum(p_m))
                        TOTALCNT = Val(TOTALCNT) + auto_update.MSHFlexGrid1.get_TextMatrix(int_row, int_col)
                        int_col = int_col + 1
                    Next
                    auto_update.MSHFlexGrid1.set_TextMatrix(int_row, int_col, Val(TOTALCNT))
                    TOTALCNT = 0
                End If
            End If
            ' Rs is closed for every state, with or without products, so it can be reopened for
            ' the next one.
            Rs.Close()
            order.MoveNext()
        Loop
        order.Close()
        myconn.Close()
        ' GRAND TOTAL is written only when two or more states produced rows. The first Rows
        ' increase leaves a blank row above it.
        If Val(stcnt) > 1 Then
            int_col = 1
            int_row = auto_update.MSHFlexGrid1.Rows
            auto_update.MSHFlexGrid1.Rows = int_row + 1
            int_row = auto_update.MSHFlexGrid1.Rows
            auto_update.MSHFlexGrid1.Rows = int_row + 1
            auto_update.MSHFlexGrid1.set_TextMatrix(int_row, 0, "GRAND TOTAL")
            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                auto_update.MSHFlexGrid1.set_TextMatrix(int_row, int_col, m_sum(p_m))
                TOTALCNT = Val(TOTALCNT) + auto_update.MSHFlexGrid1.get_TextMatrix(int_row, int_col)
                int_col = int_col + 1
            Next
            auto_update.MSHFlexGrid1.set_TextMatrix(int_row, int_col, Val(TOTALCNT))
            TOTALCNT = 0
        End If
        ' A trailing blank row is added; then row 0 and column 0 are fixed so the headings stay in
        ' view while scrolling.
        int_row = auto_update.MSHFlexGrid1.Rows
        auto_update.MSHFlexGrid1.Rows = int_row + 1
        If auto_update.MSHFlexGrid1.Rows > 1 Then
            auto_update.MSHFlexGrid1.FixedRows = 1
        Else
            auto_update.MSHFlexGrid1.Rows = auto_update.MSHFlexGrid1.Rows + 1
        End If
        auto_update.MSHFlexGrid1.FixedRows = 1
        If auto_update.MSHFlexGrid1.get_Cols() > 1 Then
            auto_update.MSHFlexGrid1.FixedCols = 1
        Else
            auto_update.MSHFlexGrid1.set_Cols(auto_update.MSHFlexGrid1.get_Cols() + 1)
        End If
        auto_update.MSHFlexGrid1.FixedCols = 1
        ' The heading shows the period as dd/MM/yy. After the form is shown, the user log gets the
        ' window title, the heading's first 200 characters, the connection string and the
        ' operator.
        auto_update.Label3.Text = "STATE WISE SAMPLE REPORT FROM " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        auto_update.Text = "STATE WISE SAMPLE REPORT"
        auto_update.Show()
        WriteUserlog(auto_update.Text, Mid(auto_update.Label3.Text, 1, 200), constring, LoginOperator)
        auto_update = Nothing
        ' tt is set only when letterformat = 0 and at least one state was read, so in other cases
        ' pmsCloseProcess gets an unset handle.
        pmsCloseProcess(tt)
    End Sub

End Class
