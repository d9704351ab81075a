' Builds the RSM/state target detail report: one row per product and one quantity-plus-amount
' column pair per month, with totals. The user first picks a date range, then RSMs, states and
' display options, and optionally product categories through the Sk_LoadCusparty dialog. The
' method reads the ticks back from that dialog's grids and turns them into the WHERE clause of a
' grouped target query. It then walks the sorted rows once, adding heading rows whenever the RSM
' or category changes. Three column-indexed arrays collect the running totals for group, RSM and
' grand-total rows.
Partial Public Class PmsMGTReportNet4

    Sub AR_RSMSTATETargetDetails(ByVal myform As Object, ByVal constring As String, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String)

        ' With On Error Resume Next a failing statement, such as a query error or a missing field,
        ' is skipped and execution continues, so later steps can run on stale or empty values
        ' instead of stopping.
        On Error Resume Next
        Dim DateChk, kl As Object
        Dim clsErr As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        ' The connection stays open for both dialogs and the report query, and is closed at the
        ' end or at label b1 when the user cancels.
        con.Open(constring)

        Dim SQL2, ProdStr, ProductType, OnRate, StateStr, StateTyp, StateCap, aex_frm As String
        Dim StateFilter, Lev1Prod, tmpprd, TmpCap, Ssmon, rsmFilter, CurPrd, Lev2prod As String
        Dim ProductStr, Arate, Lev4Typ, Lev4Rate, SProdTyp, Lev4Cap, Lev4Str, Rate As String
        Dim gg, LevelProduct, TmpCurGp, ProdTyp As String
        Dim pp, QCnt, ttt, PriSecTag, cnt, Lcnt, Tcnt, Rcnt, PrdRow, ColCnt As Integer
        Dim CurMy, SQL1, TmpCurMy, CurHq As String
        Dim Gpcnt, Pcnt, HqCnt, TmpCol, amt, AmtVal, TotAmt, qty As Double
        Dim cS1_Dt1, cs2_Dt2 As Date
        Dim SumMonthName, CurGp As String
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim QtySumValue(), TotAmtSumValue(), AmtSumValue() As Object

        With myform
            cdt1 = cddt1
            cdt2 = cddt2

            Dim bex_frm As String
            Dim rsCo As ADODB.Recordset

            ' DateChk is never assigned, so it stays Nothing, which VB converts to False in this
            ' comparison; the first branch is the one taken.
            If DateChk = False Then
                rsCo = New ADODB.Recordset
                SQL2 = "SELECT yearfrom, yearto,prefix From company"
                rsCo.Open(SQL2, con, ADODB.CursorTypeEnum.adOpenStatic)
                ' A missing date, or one equal to bare midnight (an unset Date), is replaced by
                ' the company's financial year range. Valid caller dates are kept as they are.
                If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                    cdt1 = rsCo.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = rsCo.Fields("yearto").Value
                    cdt1.AddDays(1)
                    h_cdt1 = rsCo.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                rsCo.Close()
                ' A return value of 5 from the date dialog leaves the report through b1, which
                ' only closes the connection.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    GoTo b1
                End If
            Else
                If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then
                        GoTo b1
                    End If
                End If
            End If

            ' The caller's p_Dt1/p_Dt2 and cddt1/cddt2 parameters are ByVal, so these assignments
            ' update only the local copies.
            p_Dt1 = Format(cdt1, "MM/dd/yyyy")
            p_Dt2 = Format(cdt2, "MM/dd/yyyy")

            cddt1 = cdt1
            cddt2 = cdt2

            ' A date that is still invalid after the dialog ends the method here, before any
            ' selection dialog is shown.
            If Not IsDate(cdt1) Then
                Exit Sub
            End If

            If Not IsDate(cdt2) Then
                Exit Sub
            End If

            ''Select Rsm
            ProductStr = "Select rsmname From rsm order by rsmname"
            ' The first dialog lists RSM names in grid 1 and state names in grid 2. Its grid 3
            ' offers the two options named in aex_frm, read back below as QCnt and ttt.
            ProdStr = "RSM NAME"
            ProductType = "3000"
            OnRate = "1"

            ''Select State Column
            StateStr = "Select statename From state order by statename"
            StateCap = "STATE NAME"
            StateTyp = "3000"
            Arate = "1"

            aex_frm = "TARGET AMT BY RATE,ROUNDED AMT FIGURE"

            SProdTyp = "SELECT"
            ProdTyp = "3000"

            Rate = "1"

            ' The row count of LevelProducts decides whether the dialog offers a product category
            ' option. pp is reused later to decide whether the category dialog can run.
            rs.Open("Select * From LevelProducts", con, ADODB.CursorTypeEnum.adOpenStatic)
            pp = rs.RecordCount
            rs.Close()
            If pp > 0 Then
                bex_frm = "PRODUCT CATEGORY SELECTION"
            Else
                bex_frm = ""
            End If

            SQL1 = "Select RSM State Wise Report"

            ' Sk_LoadCusparty fills SK_FrmCusparty. Everything below reads that form's grids, so
            ' it must not be closed before the category step is done.
            Call Sk_LoadCusparty(ProductStr, 0, ProdStr, ProductType, OnRate, 1, con, 0, "", bex_frm, StateStr, 0, StateCap, StateTyp, Arate, 1, con, aex_frm, 1, SProdTyp, ProdTyp, Rate, 1, con, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SQL1, "", "", False)

            ' Cancelling (cbCheckReject), or a dialog whose first grid has only its header row,
            ' ends the report with nothing drawn.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then GoTo b1
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo b1

            ' Column 1 holds the tick (1) and column 2 the name. Each ticked RSM name has its
            ' quotes doubled and is wrapped in quotes, so the list can be pasted into an SQL IN
            ' (...) clause. No ticks leaves rsmFilter empty, and no RSM condition is added later.
            For kl = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(kl, 1) = 1 Then
                    If rsmFilter = "" Then
                        rsmFilter = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(kl, 2), "'", "''") & "'"
                    Else
                        rsmFilter = rsmFilter & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(kl, 2), "'", "''") & "'"
                    End If
                End If
            Next kl

            ' The state list is built the same way; an empty StateFilter means every state is
            ' included.
            For kl = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(kl, 1) = 1 Then
                    If StateFilter = "" Then
                        StateFilter = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(kl, 2), "'", "''") & "'"
                    Else
                        StateFilter = StateFilter & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(kl, 2), "'", "''") & "'"
                    End If
                End If
            Next kl

            ''~~~~~~Select Yes or No For Column Values
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                ' The first option row chooses how AMT is computed. Ticked (QCnt = 1) uses the
                ' summed quantity × rate; otherwise the stored Amount column is used.
                QCnt = 1
            Else
                QCnt = 0
            End If
            ' The second option row (ttt) makes every AMT cell of product and total rows get
            ' rounded to a whole number once the row is complete.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                ttt = 1
            Else
                ttt = 0
            End If

            ' The category dialog runs only when LevelProducts has rows and Check1 was ticked. It
            ' reuses the same form with four linked grids, one per category level.
            If Val(pp) > 0 And SK_FrmCusparty.Check1.Checked = True Then
                ProductStr = "Select Sname,Sno From ProdLevel1 Order By Sname"
                ProdStr = "CATEGORY-LEVEL1,NO"
                ProductType = "3000,1"
                OnRate = "1,1"

                StateStr = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname 2=1"
                StateCap = "CATEGORY-LEVEL2,NO,Level1no"
                StateTyp = "3000,1,1"
                Arate = "1,1,1"

                aex_frm = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname 2=1"
                SProdTyp = "CATEGORY-LEVEL3,NO,Level2no"
                ProdTyp = "3000,1,1"
                Rate = "1,1,1"

                Lev4Str = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname 2=1"
                Lev4Cap = "CATEGORY-LEVEL4,NO,Level3no"
                Lev4Typ = "3000,1,1"
                Lev4Rate = "1,1,1"

                Call Sk_LoadCusparty(ProductStr, 0, ProdStr, ProductType, OnRate, 1, con, 0, "", "GROUP BY PRODUCT CATEGORY", StateStr, 0, StateCap, StateTyp, Arate, 1, con, aex_frm, 0, SProdTyp, ProdTyp, Rate, 1, con, Lev4Str, 0, Lev4Cap, Lev4Typ, Lev4Rate, 1, con, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

                ' Cancelling, or leaving any of the four level grids empty, ends the report
                ' without drawing it.
                If SK_FrmCusparty.cbCheckReject.Checked = True Then GoTo b1
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo b1
                If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then GoTo b1
                If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then GoTo b1
                If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then GoTo b1

                ' gg becomes 5 if any level-4 row is ticked. If none is ticked, gg stays 0 and
                ' every level-4 row is taken. Example: with 3 rows and only row 2 ticked,
                ' LevelProduct becomes that row's number; with nothing ticked, all 3 numbers are
                ' joined.
                gg = 0
                For kl = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(kl, 1) = 1 Then
                        gg = 5 : Exit For
                    End If
                Next kl

                ' Column 3 of the level-4 grid holds the category number (Sno). Val turns it
                ' numeric, so LevelProduct is an unquoted comma list for IN (...).
                For kl = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If gg = 0 Or SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(kl, 1) = 1 Then
                        If LevelProduct = "" Then
                            LevelProduct = Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(kl, 3))
                        Else
                            LevelProduct = LevelProduct & "," & Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(kl, 3))
                        End If
                    End If
                Next kl
                ' PriSecTag = 1 switches on grouping by level-4 category: a category query ordered
                ' by category, bold category rows, and GROUP TOTAL rows.
                If SK_FrmCusparty.Check1.Checked = True Then
                    PriSecTag = 1
                Else
                    PriSecTag = 0
                End If

            End If

            ' The dialog form is closed only after all its grids have been read; later code uses
            ' only the variables filled from it.
            SK_FrmCusparty.Close()
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
            ' The label shows the range as months. WriteUserlog reuses this text at the end as the
            ' log detail.
            myform.Label3.Text = "RSM/STATE WISE TARGET DETAIL FROM : " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
            myform.Text = "RSM/STATE WISE TARGET DETAIL"
            myform.Show()

            ''~~~~~Start TGT,AMT COLUMN VALUES

            .MSHFlexGrid1.Clear()
            ' The grid starts with a header row and one blank data row, plus column 0 for product,
            ' RSM, state and category captions.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            ' Columns start from the first day of cdt1's month so that a mid-month start still
            ' gets its own month. Example: the 15th of one month to the 10th of the month two
            ' later gives three month pairs in columns 1–6.
            cS1_Dt1 = DateSerial(Year(cdt1), Month(cdt1), 1)
            cs2_Dt2 = cdt2
            ' Each month adds a quantity column and an AMT column, both captioned with the
            ' month label that the row loop later searches for. Stepping by DateAdd from the
            ' first day of cdt1's month gives every month up to cdt2 its columns.
            Do While cS1_Dt1 <= cs2_Dt2
                SumMonthName = Format(cS1_Dt1, "MMM yy")
                Lcnt = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(Lcnt + 2)
                .MSHFlexGrid1.set_TextMatrix(0, Lcnt, SumMonthName & "-TGT(Q)")
                .MSHFlexGrid1.set_ColWidth(Lcnt, 1700)
                .MSHFlexGrid1.set_ColAlignment(Lcnt, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(Lcnt, 1)
                .MSHFlexGrid1.set_ColHeaderCaption(0, Lcnt, SumMonthName)
                .MSHFlexGrid1.set_TextMatrix(0, Lcnt + 1, "AMT")
                .MSHFlexGrid1.set_ColWidth(Lcnt + 1, 1700)
                .MSHFlexGrid1.set_ColAlignment(Lcnt + 1, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(Lcnt + 1, 1)
                .MSHFlexGrid1.set_ColHeaderCaption(0, Lcnt + 1, SumMonthName)
                If CurGp = "" Then
                    CurGp = "'" & SumMonthName & "'"
                Else
                    CurGp = CurGp & ",'" & SumMonthName & "'"
                End If
                cS1_Dt1 = DateAdd("m", 1, cS1_Dt1)
            Loop

            ' The last two columns hold each row's total quantity and total AMT. In the
            ' three-month example they are columns 7 and 8, with Cols = 9.
            Lcnt = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(Lcnt + 2)
            .MSHFlexGrid1.set_TextMatrix(0, Lcnt, "TOTAL-TGT(Q)")
            .MSHFlexGrid1.set_ColWidth(Lcnt, 1700)
            .MSHFlexGrid1.set_ColAlignment(Lcnt, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(Lcnt, 1)
            .MSHFlexGrid1.set_TextMatrix(0, Lcnt + 1, "AMT")
            .MSHFlexGrid1.set_ColWidth(Lcnt + 1, 1700)
            .MSHFlexGrid1.set_ColAlignment(Lcnt + 1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(Lcnt + 1, 1)

            ' The three accumulator arrays are indexed by grid column number, so QtySumValue(k)
            ' collects the same figure that column k shows.
            ColCnt = .MSHFlexGrid1.get_Cols() - 1
            ReDim QtySumValue(ColCnt), TotAmtSumValue(ColCnt), AmtSumValue(ColCnt)

            ' CurGp lists every month label built above, so the query returns only rows whose
            ' target month falls within the chosen months.
            TmpCurGp = "Format(rsmtarget.targetmonth,'MMM yy') In (" & CurGp & ") "
            ' Empty RSM or state lists add no condition, which means all RSMs or all states are
            ' included.
            If LTrim(RTrim(rsmFilter)) <> "" Then
                TmpCurGp = TmpCurGp & " And rsm.rsmname In (" & rsmFilter & ")"
            End If
            If LTrim(RTrim(StateFilter)) <> "" Then
                TmpCurGp = TmpCurGp & " And State.Statename In (" & StateFilter & ")"
            End If
            ' The category join and the Levelno filter are used only when category numbers were
            ' collected. Otherwise the plainer query below runs without LevelProducts.
            If LTrim(RTrim(LevelProduct)) <> "" Then
                If PriSecTag = 1 Then
                    ' With grouping on, the rows are ordered by RSM, then category, then product,
                    ' then month. This keeps each category's products together, so the loop's
                    ' category-change check sees each category once per RSM.
                    rs.Open("SELECT rsm.rsmname As MSR, State.Statename As HQR, product.pname As Product, Sum(rsmtargetdetail.quantity) AS Qty, Sum(rsmtargetdetail.quantity * rsmtargetdetail.rate) AS Amt, Sum(rsmtargetdetail.Amount) AS Amount, Format(rsmtarget.targetmonth,'MMM YY') As SMonth,ProdLevel4.Sname As PCategory " & _
                    " FROM (((((rsmtarget INNER JOIN rsmtargetdetail ON rsmtarget.targetno = rsmtargetdetail.targetno) INNER JOIN product ON rsmtargetdetail.pno = product.pno1) LEFT JOIN State ON rsmtarget.stateno = State.Stateno) LEFT JOIN rsm ON rsmtarget.rsmno = rsm.rsmno) LEFT JOIN LevelProducts On Product.Pno1 = LevelProducts.Pno1) LEFT JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " & _
                    " Where " & TmpCurGp & " And LevelProducts.Levelno In (" & LevelProduct & ") GROUP BY ProdLevel4.Sname,rsm.rsmname, State.Statename, product.pname, rsmtarget.targetmonth " & _
                    "Order BY rsm.rsmname,ProdLevel4.Sname,Product.Pname,rsmtarget.targetmonth", con, ADODB.CursorTypeEnum.adOpenStatic)
                Else
                    ' This query has the same joins and filter but leaves the category out of the
                    ' ORDER BY.
                    rs.Open("SELECT rsm.rsmname As MSR, State.Statename As HQR, product.pname As Product, Sum(rsmtargetdetail.quantity) AS Qty, Sum(rsmtargetdetail.quantity * rsmtargetdetail.rate) AS Amt, Sum(rsmtargetdetail.Amount) AS Amount, Format(rsmtarget.targetmonth,'MMM YY') As SMonth,ProdLevel4.Sname As PCategory " & _
                    " FROM (((((rsmtarget INNER JOIN rsmtargetdetail ON rsmtarget.targetno = rsmtargetdetail.targetno) INNER JOIN product ON rsmtargetdetail.pno = product.pno1) LEFT JOIN State ON rsmtarget.stateno = State.Stateno) LEFT JOIN rsm ON rsmtarget.rsmno = rsm.rsmno) LEFT JOIN LevelProducts On Product.Pno1 = LevelProducts.Pno1) LEFT JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " & _
                    " Where " & TmpCurGp & " And LevelProducts.Levelno In (" & LevelProduct & ") GROUP BY ProdLevel4.Sname,rsm.rsmname, State.Statename, product.pname, rsmtarget.targetmonth " & _
                    "Order BY rsm.rsmname,Product.Pname,rsmtarget.targetmonth", con, ADODB.CursorTypeEnum.adOpenStatic)
                End If
            Else
                ' Each result row is one RSM/state/product/month group with summed quantity,
                ' quantity×rate (Amt) and stored Amount, and a month label that is matched against
                ' the column captions.
                rs.Open("SELECT rsm.rsmname As MSR, State.Statename As HQR, product.pname As Product, Sum(rsmtargetdetail.quantity) AS Qty, Sum(rsmtargetdetail.quantity * rsmtargetdetail.rate) AS Amt, Sum(rsmtargetdetail.Amount) AS Amount, Format(rsmtarget.targetmonth,'MMM YY') As SMonth " & _
                " FROM (((rsmtarget INNER JOIN rsmtargetdetail ON rsmtarget.targetno = rsmtargetdetail.targetno) INNER JOIN product ON rsmtargetdetail.pno = product.pno1) LEFT JOIN State ON rsmtarget.stateno = State.Stateno) LEFT JOIN rsm ON rsmtarget.rsmno = rsm.rsmno " & _
                " Where " & TmpCurGp & " GROUP BY rsm.rsmname, State.Statename, product.pname, rsmtarget.targetmonth " & _
                "Order BY rsm.rsmname,Product.Pname,rsmtarget.targetmonth", con, ADODB.CursorTypeEnum.adOpenStatic)
            End If

            ' An empty result leaves only the header and blank rows, and no totals are written.
            cnt = rs.RecordCount
            If cnt > 0 Then
                Do While Not rs.EOF
                    If Not IsDBNull(rs.Fields("MSR").Value) Then
                        CurMy = rs.Fields("MSR").Value
                    Else
                        CurMy = ""
                    End If
                    If Not IsDBNull(rs.Fields("HQR").Value) Then
                        CurHq = rs.Fields("HQR").Value
                    Else
                        CurHq = ""
                    End If
                    ' A new RSM closes off the previous one: its pending GROUP TOTAL and RSM TOTAL
                    ' rows are written before the new yellow heading rows. TmpCurMy starts empty,
                    ' so the first record always opens a heading.
                    If CurMy <> TmpCurMy Then
                        ' A GROUP TOTAL is written only when the closing category held more than
                        ' one product. A single product row already shows the same figures.
                        If Gpcnt > 1 And PriSecTag = 1 Then
                            Rcnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Rcnt + 1
                            .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "GROUP TOTAL")
                            For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                                If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                    .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Format(Val(AmtSumValue(kl)), "########0.00"))
                                End If
                            Next kl
                            Tcnt = .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt, Format(Val(AmtSumValue(Tcnt)), "########0.00"))
                            If Val(ttt) > 0 Then
                                For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                        .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, kl))))
                                    End If
                                Next kl
                            End If
                        End If
                        ' Pcnt counts categories in grouped mode and products otherwise. The RSM
                        ' TOTAL is skipped when there is only one, and in the rows it writes, only
                        ' the AMT columns and the last column are filled, from QtySumValue.
                        If Pcnt > 1 Then
                            Rcnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Rcnt + 1
                            .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "RSM TOTAL")
                            For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                                If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                    .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Format(Val(QtySumValue(kl)), "########0.00"))
                                End If
                            Next kl
                            Tcnt = .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt, Format(Val(QtySumValue(Tcnt)), "########0.00"))
                            If Val(ttt) > 0 Then
                                For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                        .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, kl))))
                                    End If
                                Next kl
                            End If
                        End If
                        ' Two yellow rows open each RSM: its name, then "ARE" with the state of
                        ' that RSM's first record.
                        Rcnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Rcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, CurMy)
                        .MSHFlexGrid1.Row = Rcnt
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        Rcnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Rcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "ARE " & CurHq)
                        .MSHFlexGrid1.Row = Rcnt
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' Resetting tmpprd and Lev2prod forces the next record to open a fresh
                        ' category and product row under the new RSM, even if it has the same
                        ' product or category as the last record. QtySumValue and AmtSumValue
                        ' restart, while TotAmtSumValue keeps running for the grand total.
                        Pcnt = 0
                        HqCnt = HqCnt + 1
                        Gpcnt = 0
                        Lev2prod = ""
                        tmpprd = ""

                        ' Both arrays have the same bounds (0 to ColCnt), so the QtySumValue
                        ' bounds cover AmtSumValue as well.
                        For kl = LBound(QtySumValue) To UBound(QtySumValue)
                            QtySumValue(kl) = 0
                            AmtSumValue(kl) = 0
                        Next kl

                    End If

                    If Not IsDBNull(rs.Fields("MSR").Value) Then
                        TmpCurMy = rs.Fields("MSR").Value
                    Else
                        TmpCurMy = ""
                    End If

                    ' PCategory exists only in the category queries, so this block must stay tied
                    ' to PriSecTag = 1.
                    If PriSecTag = 1 Then
                        Lev1Prod = rs.Fields("PCategory").Value

                        ' A new category writes the previous category's GROUP TOTAL, if it had
                        ' more than one product, then adds a bold category heading row.
                        If Lev1Prod <> Lev2prod Then
                            If Gpcnt > 1 Then
                                Rcnt = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = Rcnt + 1
                                .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "GROUP TOTAL")
                                For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                        .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Format(Val(AmtSumValue(kl)), "########0.00"))
                                    End If
                                Next kl
                                Tcnt = .MSHFlexGrid1.get_Cols() - 1
                                .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt, Format(Val(AmtSumValue(Tcnt)), "########0.00"))

                                If Val(ttt) > 0 Then
                                    For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                                        If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                            .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, kl))))
                                        End If
                                    Next kl
                                End If
                            End If
                            Rcnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Rcnt + 1
                            .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, Lev1Prod)

                            .MSHFlexGrid1.Row = Rcnt
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True

                            ' Only AmtSumValue restarts per category; QtySumValue keeps adding up
                            ' across categories for the RSM TOTAL.
                            Gpcnt = 0
                            Pcnt = Pcnt + 1
                            CurPrd = ""
                            tmpprd = ""
                            For kl = LBound(QtySumValue) To UBound(QtySumValue)
                                AmtSumValue(kl) = 0
                            Next kl
                        End If
                        Lev2prod = rs.Fields("PCategory").Value
                    End If

                    ''Product
                    CurPrd = rs.Fields("Product").Value

                    ' A new product closes the previous product row. If rounding is on, that row's
                    ' AMT cells are rounded before a new zero-filled row is added. PrdRow starts
                    ' at 0, so there is nothing to round for the first product.
                    If CurPrd <> tmpprd Then
                        If Val(ttt) > 0 And Val(PrdRow) > 0 Then
                            For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                                If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                    .MSHFlexGrid1.set_TextMatrix(PrdRow, kl, Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(PrdRow, kl))))
                                End If
                            Next kl
                        End If
                        ' New product rows start with "0.00" in AMT columns and 0 in quantity
                        ' columns, so the additions below always begin from a number.
                        Rcnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Rcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, CurPrd)
                        For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                            If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, "0.00")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, 0)
                            End If
                        Next kl
                        ' In grouped mode products are counted per category (Gpcnt); otherwise
                        ' they count toward Pcnt for the RSM TOTAL check.
                        If PriSecTag = 1 Then
                            Gpcnt = Gpcnt + 1
                        Else
                            Pcnt = Pcnt + 1
                        End If
                        ' PrdRow remembers the product row so it can be rounded later. Rcnt also
                        ' points at it while the month values are added.
                        PrdRow = Rcnt
                    End If
                    ''Product
                    tmpprd = rs.Fields("Product").Value
                    ''Month
                    Ssmon = rs.Fields("Smonth").Value

                    ' Only the month columns are searched (up to Cols−3), so a label can never
                    ' match the total pair. The match is case-insensitive because the query
                    ' formats the month as 'MMM YY' while the captions use "MMM yy". TmpCol lands
                    ' on the quantity column, and its AMT column is TmpCol + 1.
                    For kl = 1 To .MSHFlexGrid1.get_Cols() - 3
                        TmpCap = .MSHFlexGrid1.get_ColHeaderCaption(0, kl)
                        If UCase(LTrim(RTrim(Ssmon))) = UCase(LTrim(RTrim(TmpCap))) Then
                            TmpCol = kl
                            Exit For
                        End If
                    Next kl

                    ''Quantity
                    If Not IsDBNull(rs.Fields("Qty").Value) Then
                        ' Null sums from the left joins are treated as 0.
                        qty = CDbl(rs.Fields("Qty").Value)
                    Else
                        qty = 0
                    End If

                    ''Amount
                    If Not IsDBNull(rs.Fields("Amt").Value) Then
                        ' Amt and Amount are rounded to two decimals by formatting and converting
                        ' back, before they are added anywhere.
                        amt = CDbl(Format(rs.Fields("Amt").Value, "########0.00"))
                    Else
                        amt = 0
                    End If

                    ''Total
                    If Not IsDBNull(rs.Fields("Amount").Value) Then
                        TotAmt = CDbl(Format(rs.Fields("Amount").Value, "########0.00"))
                    Else
                        TotAmt = 0
                    End If

                    ' QCnt picks which figure goes into the AMT columns: quantity×rate when the
                    ' first option was ticked, the stored Amount otherwise.
                    If QCnt = 1 Then
                        AmtVal = amt
                    Else
                        AmtVal = TotAmt
                    End If

                    ' Fractions between 0 and 1 are shown as 1; everything else is cut to its
                    ' whole part. Example: 0.4 → 1 and 2.7 → 2, while −0.5 becomes 0 through Fix.
                    If Val(qty) > 0 And Val(qty) < 1 Then
                        qty = 1
                    Else
                        qty = Fix(Val(qty))
                    End If

                    ' Nothing is added until a month column has matched. After a match, the
                    ' figures go into the current product row at the matched month.
                    If TmpCol > 0 Then
                        ''Quantity
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, TmpCol, Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, TmpCol)) + Val(qty))
                        ' Formatting and then applying Val again stores the quantity as a plain
                        ' number without trailing zeros. For example, 5 is stored as "5", not
                        ' "5.0".
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, TmpCol, Format(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, TmpCol)), "########0.0###"))
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, TmpCol, Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, TmpCol)))

                        ''AMT
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, TmpCol + 1, Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, TmpCol + 1)) + Val(AmtVal))
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, TmpCol + 1, Format(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, TmpCol + 1)), "########0.00"))

                        ' QtySumValue holds the RSM-level sums. The AMT entry is kept as a
                        ' formatted string and converted with Val when it is read.
                        QtySumValue(TmpCol) = Val(QtySumValue(TmpCol)) + Val(qty)
                        QtySumValue(TmpCol) = Format(Val(QtySumValue(TmpCol)), "########0.0###")
                        QtySumValue(TmpCol) = Val(QtySumValue(TmpCol))
                        QtySumValue(TmpCol + 1) = Val(QtySumValue(TmpCol + 1)) + Val(AmtVal)
                        QtySumValue(TmpCol + 1) = Format(Val(QtySumValue(TmpCol + 1)), "########0.0###")

                        ' TotAmtSumValue is never reset inside the loop, so it holds the sums for
                        ' the whole report that feed GRAND TOTAL.
                        TotAmtSumValue(TmpCol) = Val(TotAmtSumValue(TmpCol)) + Val(qty)
                        TotAmtSumValue(TmpCol) = Format(Val(TotAmtSumValue(TmpCol)), "########0.0###")
                        TotAmtSumValue(TmpCol) = Val(TotAmtSumValue(TmpCol))
                        TotAmtSumValue(TmpCol + 1) = Val(TotAmtSumValue(TmpCol + 1)) + Val(AmtVal)
                        TotAmtSumValue(TmpCol + 1) = Format(Val(TotAmtSumValue(TmpCol + 1)), "########0.0###")

                        ' AmtSumValue is reset per category and per RSM, and feeds the GROUP TOTAL
                        ' rows.
                        AmtSumValue(TmpCol) = Val(AmtSumValue(TmpCol)) + Val(qty)
                        AmtSumValue(TmpCol) = Format(Val(AmtSumValue(TmpCol)), "########0.0###")
                        AmtSumValue(TmpCol) = Val(AmtSumValue(TmpCol))
                        AmtSumValue(TmpCol + 1) = Val(AmtSumValue(TmpCol + 1)) + Val(AmtVal)
                        AmtSumValue(TmpCol + 1) = Format(Val(AmtSumValue(TmpCol + 1)), "########0.0###")

                        ''Total
                        Tcnt = .MSHFlexGrid1.get_Cols() - 2
                        ' Tcnt (Cols−2) is the total quantity column and Tcnt + 1 the total AMT
                        ' column. Each record adds the same quantity and amount there too, so
                        ' every row total equals the sum of its month columns.
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt, Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, Tcnt)) + Val(qty))
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt, Format(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, Tcnt)), "########0.0###"))
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt, Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, Tcnt)))

                        ''AMT
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt + 1, Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, Tcnt + 1)) + Val(AmtVal))
                        .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt + 1, Format(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, Tcnt + 1)), "########0.00"))

                        QtySumValue(Tcnt) = Val(QtySumValue(Tcnt)) + Val(qty)
                        QtySumValue(Tcnt) = Format(Val(QtySumValue(Tcnt)), "########0.0###")
                        QtySumValue(Tcnt) = Val(QtySumValue(Tcnt))
                        QtySumValue(Tcnt + 1) = Val(QtySumValue(Tcnt + 1)) + Val(AmtVal)
                        QtySumValue(Tcnt + 1) = Format(Val(QtySumValue(Tcnt + 1)), "########0.0###")

                        TotAmtSumValue(Tcnt) = Val(TotAmtSumValue(Tcnt)) + Val(qty)
                        TotAmtSumValue(Tcnt) = Format(Val(TotAmtSumValue(Tcnt)), "########0.0###")
                        TotAmtSumValue(Tcnt) = Val(TotAmtSumValue(Tcnt))
                        TotAmtSumValue(Tcnt + 1) = Val(TotAmtSumValue(Tcnt + 1)) + Val(AmtVal)
                        TotAmtSumValue(Tcnt + 1) = Format(Val(TotAmtSumValue(Tcnt + 1)), "########0.0###")

                        AmtSumValue(Tcnt) = Val(AmtSumValue(Tcnt)) + Val(qty)
                        AmtSumValue(Tcnt) = Format(Val(AmtSumValue(Tcnt)), "########0.0###")
                        AmtSumValue(Tcnt) = Val(AmtSumValue(Tcnt))
                        AmtSumValue(Tcnt + 1) = Val(AmtSumValue(Tcnt + 1)) + Val(AmtVal)
                        AmtSumValue(Tcnt + 1) = Format(Val(AmtSumValue(Tcnt + 1)), "########0.0###")
                    End If

                    rs.MoveNext()
                Loop

                ' After the last record, the final product row is rounded here because no later
                ' product change will do it.
                If Val(ttt) > 0 And Val(PrdRow) > 0 Then
                    For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                        If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                            .MSHFlexGrid1.set_TextMatrix(PrdRow, kl, Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(PrdRow, kl))))
                        End If
                    Next kl
                End If

                ' The last category and RSM have no following change to trigger their totals, so
                ' those totals are written here with the same rules as inside the loop.
                If Gpcnt > 1 And PriSecTag = 1 Then
                    Rcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Rcnt + 1
                    .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "GROUP TOTAL")
                    For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                        If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                            .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Format(Val(AmtSumValue(kl)), "########0.00"))
                        End If
                    Next kl
                    Tcnt = .MSHFlexGrid1.get_Cols() - 1
                    .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt, Format(Val(AmtSumValue(Tcnt)), "########0.00"))
                    If Val(ttt) > 0 Then
                        For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                            If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, kl))))
                            End If
                        Next kl
                    End If
                End If

                If Pcnt > 1 Then
                    ' With a single RSM an empty row is added before the RSM TOTAL. Otherwise Rcnt
                    ' already equals Rows−1, so setting Rows leaves the count unchanged and the
                    ' total follows directly.
                    If HqCnt <= 1 Then
                        Rcnt = .MSHFlexGrid1.Rows
                    End If
                    .MSHFlexGrid1.Rows = Rcnt + 1
                    Rcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Rcnt + 1
                    .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "RSM TOTAL")
                    For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                        If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                            .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Format(Val(QtySumValue(kl)), "########0.00"))
                        End If
                    Next kl
                    Tcnt = .MSHFlexGrid1.get_Cols() - 1
                    .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt, Format(Val(QtySumValue(Tcnt)), "########0.00"))
                    If Val(ttt) > 0 Then
                        For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                            If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, kl))))
                            End If
                        Next kl
                    End If
                End If

                ''~~~~~~Grand Total
                If HqCnt > 1 Then
                    ' GRAND TOTAL is written only when more than one RSM appeared. It sits after
                    ' an empty spacer row and takes its AMT figures from TotAmtSumValue.
                    Rcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Rcnt + 1
                    Rcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Rcnt + 1
                    .MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "GRAND TOTAL")
                    For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                        If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                            .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Format(Val(TotAmtSumValue(kl)), "########0.00"))
                        End If
                    Next kl
                    Tcnt = .MSHFlexGrid1.get_Cols() - 1
                    .MSHFlexGrid1.set_TextMatrix(Rcnt, Tcnt, Format(Val(TotAmtSumValue(Tcnt)), "########0.00"))
                    If Val(ttt) > 0 Then
                        For kl = 1 To .MSHFlexGrid1.get_Cols() - 1
                            If .MSHFlexGrid1.get_TextMatrix(0, kl) = "AMT" Then
                                .MSHFlexGrid1.set_TextMatrix(Rcnt, kl, Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(Rcnt, kl))))
                            End If
                        Next kl
                    End If
                End If
            End If

            ' All data has been read by now, so the connection is closed before the grid is
            ' finished off.
            con.Close()

            ' One extra empty row is added at the end, and FixedRows = 1 keeps the header row
            ' frozen; the grid always has at least two rows here.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1

            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

            ' The form title and up to 200 characters of the range label are logged for the
            ' operator.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
' Cancelled dialogs jump here. The state check keeps the connection from being closed twice when
' the normal path has already closed it.
b1:
        If con.State = ADODB.ObjectStateEnum.adStateOpen Then con.Close()
    End Sub
End Class
