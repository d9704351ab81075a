' Builds a month-by-month target report of quantities and amounts per MSR, headquarters and
' product into the MSHFlexGrid1 grid of the form passed in, reading target data over an ADODB
' connection. The date range comes from the arguments or, when they are not usable, from the
' company year and a date dialog. One or two selection dialogs then supply MSR and district names,
' amount options and optional product-category levels. Those choices become a WHERE clause for one
' of three grouped queries, and the sorted rows are walked once, opening header, product and
' subtotal rows whenever the MSR, category or product changes. Three parallel arrays keep running
' sums for MSR, category and grand totals, indexed by grid column.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills the grid of myform, which is also used through frm1, and then writes a user-log entry.
    ''' constring opens the report's own connection and is also passed on to the dialogs and to the
    ''' log. cddt1 and cddt2 seed cdt1 and cdt2, which the rest of the method reads.
    ''' </summary>
    Public Sub AR_MSRHQRTargetDetails(ByVal myform As Object, ByVal constring As String, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String)
        ' With On Error Resume Next a failing statement is skipped and execution goes on with the
        ' next one, so later steps still run after a failed query, conversion or grid call.
        On Error Resume Next
        Dim PmsCon As Object, i As Object
        Dim objErrLog As New clsPmsErrorLog
        ' marketcon is opened once here and is also handed to the selection dialogs as the
        ' connection for their lists.
        Dim marketcon As New ADODB.Connection
        marketcon.Open(constring)
        Dim sms As String, MSRHdr As String, p_MSR As String, MgrValstk As String, p_MSRType As String, myMgrlst As String, p_Dist As String, MgrHdr As String, TransportCaption As String
        Dim gstrlevpro As String, tmpPchk As String, MnthSal As String, mnth As String, PrdNameChk As String, tmpstrlevpro As String, mysrlst As String, p_DistType As String
        Dim p_State As String, p_Div As String, DlrHdr As String, ItemHdr As String, DlDlrLvlVal As String, p_Pro As String, GrpLoPitcat As String, strlevpro As String, DomtVal As String, DistValstk As String, datecondition As String, p_Trans As String
        Dim prdLvlcntlist As Integer, BnRt As Integer, BnQt As Integer, Grouplevelinc As Integer, RecCount1 As Integer, ColIndx As Integer, TCol As Integer, GrpCtVal As Integer, rowindx As Integer, maxno As Integer
        Dim iRecordCnt As Long
        Dim DepChild As String
        Dim mnthLP As Date, mnthEnd As Date
        Dim mnthNme As String, remarks As String, indxvalva As String
        Dim smsr As String, tempKey As String, sdtp As String
        ' CUMTotal counts product rows in the current category. CUMTotalR counts categories in the
        ' current MSR when grouping by category, or products when not. GrandTotr counts MSR
        ' blocks. Each subtotal row is written only when its count is above 1. CurCol is the grid
        ' column of the current record's month.
        Dim CUMTotal As Double, CUMTotalR As Double, GrandTotr As Double, CurCol As Double
        Dim qty As Double, amt As Double, amtR As Double, amtVal As Double
        Dim Rstmain As New ADODB.Recordset
        Dim Rstmain1 As New ADODB.Recordset
        ' All three arrays are indexed by grid column. arr holds the current MSR's sums, SumAmtPM
        ' holds the current category's sums, and arrrstcomp holds the sums over the whole report
        ' and is never reset.
        Dim arr(), arrrstcomp(), SumAmtPM() As Object
        Dim frm1 As Object
        Dim Cmpnyrs As ADODB.Recordset

        frm1 = myform
        cdt1 = cddt1
        cdt2 = cddt2

        ' Only this branch reads the company year bounds, which serve as the range when the passed
        ' dates are not usable.
        If PmsCon = False Then

            ' Only the first row of company is read.
            sms = "SELECT yearfrom, yearto,prefix From company"
            Cmpnyrs = New ADODB.Recordset
            Cmpnyrs.Open(sms, marketcon, ADODB.CursorTypeEnum.adOpenStatic)

            ' A bound that is not a date, or whose text is exactly "12:00:00 AM", counts as not
            ' chosen. In that case both bounds fall back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                cdt1 = Cmpnyrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Cmpnyrs.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = Cmpnyrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Cmpnyrs.Close()

            ' cdt1 and cdt2 are read after this call. A return value of 5 closes the connection
            ' and ends the method with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then marketcon.Close() : Exit Sub
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                If Sk_CallDateDialog(constring, 0) = 5 Then marketcon.Close() : Exit Sub
            End If
        End If


        p_Dt1 = Format(cdt1, "MM/dd/yyyy")
        p_Dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' The method stops here when either bound is still not a date.
        If Not IsDate(cdt1) Then Exit Sub
        If Not IsDate(cdt2) Then Exit Sub

        ' These lists and captions set up the first selection dialog: MSR names in its first grid,
        ' district names in its second, and the two amount options named in TransportCaption for
        ' its third.
        mysrlst = "Select msrname From MSR order by msrname"
        MSRHdr = "MSR NAME"
        p_MSR = "3000"
        p_MSRType = "1"

        myMgrlst = "Select districtname From district order by districtname"
        MgrHdr = "HQtr Name"
        p_Dist = "3000"
        p_DistType = "1"

        TransportCaption = "TARGET AMT BY RATE,ROUNDED AMT FIGURE"
        DlrHdr = "SELECT"
        p_Trans = "3000"
        p_Pro = "1"

        ' Counting LevelProducts rows decides whether the dialog offers the product-category
        ' choice; with no rows DepChild stays empty.
        Rstmain.Open("Select * From LevelProducts", marketcon, ADODB.CursorTypeEnum.adOpenStatic)
        prdLvlcntlist = Rstmain.RecordCount
        Rstmain.Close()
        If prdLvlcntlist > 0 Then
            DepChild = "PRODUCT CATEGORY SELECTION"
        Else
            DepChild = ""
        End If

        remarks = "Select MSR HQtr Wise Report"
        Call Sk_LoadCusparty(mysrlst, 0, MSRHdr, p_MSR, p_MSRType, 1, marketcon, 0, "", DepChild, myMgrlst, 0, MgrHdr, p_Dist, p_DistType, 1, marketcon, TransportCaption, 1, DlrHdr, p_Trans, p_Pro, 1, marketcon, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, remarks, "", "", False)

        ' When cbCheckReject is checked, the method ends with no report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            marketcon.Close()
            Exit Sub
        Else
            ' Each row whose column 1 holds 1 adds its column-2 name to a comma list of quoted SQL
            ' literals, with every single quote doubled. For example, names A'B and C give
            ' 'A''B','C'. An empty list later leaves the MSR filter out, so checking nothing means
            ' all MSRs.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1) Then
                    If MgrValstk = "" Then
                        MgrValstk = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        MgrValstk = MgrValstk & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If
                End If
            Next i


            ' Builds the same kind of list for district names, which feeds the headquarters
            ' filter.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1) Then
                    If DistValstk = "" Then
                        DistValstk = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        DistValstk = DistValstk & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If
                End If
            Next i

            ' Row 1 of the third grid sets BnRt, which picks the quantity-times-rate sum over the
            ' stored Amount. Row 2 sets BnQt, which rounds displayed amounts to whole numbers.
            ' Their order matches the two options named in TransportCaption.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                BnRt = 1
            Else
                BnRt = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                BnQt = 1
            Else
                BnQt = 0
            End If


            ' The second dialog, which lists four product-category levels, opens only when
            ' LevelProducts has rows and Check1 was checked in the first dialog.
            If Val(prdLvlcntlist) > 0 And SK_FrmCusparty.Check1.Checked = True Then

                mysrlst = "Select Sname,Sno From ProdLevel1 Order By Sname"
                MSRHdr = "CATEGORY-LEVEL1,NO"
                p_MSR = "3000,1"
                p_MSRType = "1,1"
                myMgrlst = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname 2=1"
                MgrHdr = "CATEGORY-LEVEL2,NO,Level1no"
                p_Dist = "3000,1,1"
                p_DistType = "1,1,1"
                TransportCaption = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname 2=1"
                DlrHdr = "CATEGORY-LEVEL3,NO,Level2no"
                p_Trans = "3000,1,1"
                p_Pro = "1,1,1"
                DlDlrLvlVal = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname 2=1"
                ItemHdr = "CATEGORY-LEVEL4,NO,Level3no"
                p_State = "3000,1,1"
                p_Div = "1,1,1"


                Call Sk_LoadCusparty(mysrlst, 0, MSRHdr, p_MSR, p_MSRType, 1, marketcon, 0, "", "GROUP BY PRODUCT CATEGORY", myMgrlst, 0, MgrHdr, p_Dist, p_DistType, 1, marketcon, TransportCaption, 0, DlrHdr, p_Trans, p_Pro, 1, marketcon, DlDlrLvlVal, 0, ItemHdr, p_State, p_Div, 1, marketcon, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    marketcon.Close()
                    Exit Sub
                Else
                    ' A first grid holding only its header row leaves nothing to choose from, so
                    ' the method ends.
                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        marketcon.Close()
                        Exit Sub
                    End If

                    ' GrpLoPitcat becomes nonzero as soon as any row of the fourth grid is
                    ' checked.
                    GrpLoPitcat = 0
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                        If (SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 1) = 1) Then
                            GrpLoPitcat = 5
                            Exit For
                        End If
                    Next i

                    ' strlevpro collects the numbers in column 3 of the fourth grid: from every
                    ' row when none is checked, otherwise only from checked rows. With three rows
                    ' and only the second checked, it holds just that row's number; with none
                    ' checked, it holds all three, comma-separated.
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                        If (GrpLoPitcat = 0 Or SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 1) = 1) Then
                            If strlevpro = "" Then
                                strlevpro = Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3))
                            Else
                                strlevpro = strlevpro & "," & Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3))
                            End If
                        End If
                    Next i

                    ' Grouplevelinc = 1 makes the report insert a bold category row and a GROUP
                    ' TOTAL row for each category.
                    If SK_FrmCusparty.Check1.Checked = True Then
                        Grouplevelinc = 1
                    Else
                        Grouplevelinc = 0
                    End If
                End If
            End If
            ' All dialog choices have been copied into local variables by this point; the dialog's
            ' grids are not read again after Close.
            SK_FrmCusparty.Close()

            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            ' The title shows only the month and year of each bound, even though the query below
            ' selects whole months.
            myform.Label3.Text = "MSR HQtr TARGET DETAIL FROM : " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
            myform.Text = "MSR HQtr TARGET DETAIL"
            ' The form is shown before the grid is filled.
            myform.Show()


            iRecordCnt = 1
            DomtVal = "MSR HQtr TARGET DETAIL FROM :  " & Format(cdt1, "MMM YY") & " To " & Format(cdt2, "MMM YY")


            ' Column 0 carries product names and row labels. Every other column is added by the
            ' month loop and the totals block below.
            frm1.MSHFlexGrid1.Clear()
            frm1.MSHFlexGrid1.Rows = 2
            frm1.MSHFlexGrid1.set_Cols(1)
            frm1.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            frm1.MSHFlexGrid1.set_ColWidth(0, 3500)
            frm1.MSHFlexGrid1.set_ColAlignment(0, 1)
            frm1.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            ' mnthEnd is cdt2 itself, compared against month starts. A range from mid-month to two
            ' months later gives three passes: columns 1-2, 3-4 and 5-6, with the totals at 7-8.
            mnthLP = DateSerial(Year(cdt1), Month(cdt1), 1)
            mnthEnd = cdt2
            ' Each step adds one month to the first of cdt1's month, so every month up to cdt2
            ' gets its pair of columns.
            Do While mnthLP <= mnthEnd
                mnthNme = Format(mnthLP, "MMM yy")

                ' Each month adds a quantity column and an amount column. Both get the month label
                ' as header caption, so the record loop can find the month by caption. Only the
                ' amount column's header text is "AMT", which is what the total-row loops look
                ' for.
                ColIndx = frm1.MSHFlexGrid1.get_Cols
                frm1.MSHFlexGrid1.set_Cols(ColIndx + 2)
                Call frm1.MSHFlexGrid1.set_TextMatrix(0, ColIndx, mnthNme & "-TGT(Q)")
                frm1.MSHFlexGrid1.set_ColWidth(ColIndx, 1700)
                frm1.MSHFlexGrid1.set_ColAlignment(ColIndx, 7)
                frm1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndx, 1)

                Call frm1.MSHFlexGrid1.set_ColHeaderCaption(0, ColIndx, mnthNme)

                Call frm1.MSHFlexGrid1.set_TextMatrix(0, ColIndx + 1, "AMT")
                frm1.MSHFlexGrid1.set_ColWidth(ColIndx + 1, 1700)
                frm1.MSHFlexGrid1.set_ColAlignment(ColIndx + 1, 7)
                frm1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndx + 1, 1)
                Call frm1.MSHFlexGrid1.set_ColHeaderCaption(0, ColIndx + 1, mnthNme)

                ' indxvalva collects the month labels as quoted SQL literals for the IN list in
                ' datecondition.
                If indxvalva = "" Then
                    indxvalva = "'" & mnthNme & "'"
                Else
                    indxvalva = indxvalva & ",'" & mnthNme & "'"
                End If


                mnthLP = DateAdd("m", 1, mnthLP)
            Loop


            ' The last two columns hold row totals. The amount total's header is also "AMT", so
            ' loops that fill "AMT" columns include it.
            ColIndx = frm1.MSHFlexGrid1.get_Cols

            frm1.MSHFlexGrid1.set_Cols(ColIndx + 2)
            frm1.MSHFlexGrid1.set_TextMatrix(0, ColIndx, "TOTAL-TGT(Q)")
            frm1.MSHFlexGrid1.set_ColWidth(ColIndx, 1700)
            frm1.MSHFlexGrid1.set_ColAlignment(ColIndx, 7)
            frm1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndx, 1)

            frm1.MSHFlexGrid1.set_TextMatrix(0, ColIndx + 1, "AMT")
            frm1.MSHFlexGrid1.set_ColWidth(ColIndx + 1, 1700)
            frm1.MSHFlexGrid1.set_ColAlignment(ColIndx + 1, 7)
            frm1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndx + 1, 1)

            ' maxno is the last column index, which is 8 in the three-month example. The arrays
            ' are sized 0 to maxno so that a grid column indexes them directly.
            maxno = frm1.MSHFlexGrid1.get_Cols - 1

            ReDim arr(maxno)
            ReDim arrrstcomp(maxno)
            ReDim SumAmtPM(maxno)

            ' Target months are matched through their formatted labels, so the database's Format
            ' must yield the same labels as the month loop. The record loop later matches SMonth
            ' against the column captions case-insensitively after trimming.
            datecondition = "Format(target.targetmonth,'MMM YY') In (" & indxvalva & ")"

            ' An empty selection list adds no condition, so every MSR or headquarters is included.
            If Not LTrim(RTrim(MgrValstk)) = "" Then
                datecondition = datecondition & " And Msr.msrname In (" & MgrValstk & ")"
            End If

            If Not LTrim(RTrim(DistValstk)) = "" Then
                datecondition = datecondition & " And district.districtname In (" & DistValstk & ")"
            End If
            If Not LTrim(RTrim(strlevpro)) = "" Then


                ' Both category queries filter on the chosen level numbers and return PCategory;
                ' they differ only in sort order. Every query sorts by MSR name first, and the
                ' record loop relies on that: a change of MSR name is what closes one MSR block.
                If Grouplevelinc = 1 Then
                    If Rstmain.State = 1 Then
                        Rstmain.Close()
                    End If
                    Rstmain.Open("SELECT msr.msrname As MSR, district.districtname As HQR, product.pname As Product, Sum(targetdetail.quantity) AS Qty, Sum(targetdetail.quantity * Targetdetail.rate) AS Amt, Sum(targetdetail.Amount) AS Amount, Format(target.targetmonth,'MMM YY') As SMonth,ProdLevel4.Sname As PCategory  " & _
                    "FROM (((((target INNER JOIN targetdetail ON target.targetno = targetdetail.targetno) INNER JOIN product ON targetdetail.pno = product.pno1) " & _
                    "LEFT JOIN district ON target.districtno = district.districtno) LEFT JOIN msr ON target.msrno = msr.msrno) " & _
                    "LEFT JOIN LevelProducts On Product.Pno1 = LevelProducts.Pno1) LEFT JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno  Where " & datecondition & " And LevelProducts.Levelno In (" & strlevpro & _
                    ") GROUP BY ProdLevel4.Sname,msr.msrname, district.districtname, product.pname, target.targetmonth Order BY Msr.msrname,Product.Pname,target.targetmonth", marketcon, ADODB.CursorTypeEnum.adOpenStatic)
                Else
                    Rstmain.Open("SELECT msr.msrname As MSR, district.districtname As HQR, product.pname As Product, Sum(targetdetail.quantity) AS Qty, Sum(targetdetail.quantity * Targetdetail.rate) AS Amt, Sum(targetdetail.Amount) AS Amount, Format(target.targetmonth,'MMM YY') As SMonth,ProdLevel4.Sname As PCategory  " & _
                    "FROM (((((target INNER JOIN targetdetail ON target.targetno = targetdetail.targetno) INNER JOIN product ON targetdetail.pno = product.pno1) " & _
                    "LEFT JOIN district ON target.districtno = district.districtno) LEFT JOIN msr ON target.msrno = msr.msrno) " & _
                    "LEFT JOIN LevelProducts On Product.Pno1 = LevelProducts.Pno1) LEFT JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno  Where " & datecondition & " And LevelProducts.Levelno In (" & strlevpro & _
                    ") GROUP BY ProdLevel4.Sname,msr.msrname, district.districtname, product.pname, target.targetmonth Order BY Msr.msrname,ProdLevel4.Sname,Product.Pname,target.targetmonth", marketcon, ADODB.CursorTypeEnum.adOpenStatic)
                End If

            Else
                ' Without category levels, the query has no category joins and no PCategory
                ' column.
                Rstmain.Open("SELECT msr.msrname As MSR, district.districtname As HQR, product.pname As Product, Sum(targetdetail.quantity) AS Qty, Sum(targetdetail.quantity * Targetdetail.rate) AS Amt, Sum(targetdetail.Amount) AS Amount, Format(target.targetmonth,'MMM YY') As SMonth  " & _
                "FROM (((target INNER JOIN targetdetail ON target.targetno = targetdetail.targetno) INNER JOIN product ON targetdetail.pno = product.pno1) " & _
                "LEFT JOIN district ON target.districtno = district.districtno) LEFT JOIN msr ON target.msrno = msr.msrno  Where " & datecondition & _
                " GROUP BY msr.msrname, district.districtname, product.pname, target.targetmonth Order BY Msr.msrname,Product.Pname,target.targetmonth", marketcon, ADODB.CursorTypeEnum.adOpenStatic)
            End If


            ' A static cursor gives a real RecordCount. With no rows, the grid keeps only its
            ' header and one blank row.
            RecCount1 = Rstmain.RecordCount

            If RecCount1 > 0 Then
                Do While Not Rstmain.EOF
                    ' A null MSR or HQ name becomes an empty string, so such records form one
                    ' block under an empty name.
                    If Not IsDBNull(Rstmain.Fields("MSR").Value) Then
                        smsr = Rstmain.Fields("MSR").Value
                    Else
                        smsr = ""
                    End If
                    If Not IsDBNull(Rstmain.Fields("HQR").Value) Then
                        sdtp = Rstmain.Fields("HQR").Value
                    Else
                        sdtp = ""
                    End If
                    ' An MSR change first closes the previous MSR. It writes that MSR's last GROUP
                    ' TOTAL (only if that category had more than one product), then its MSR TOTAL.
                    ' It then adds two yellow rows for the new MSR name and its headquarters,
                    ' which comes from the block's first record. On the first record the counters
                    ' are zero, so only the two header rows appear.
                    If Not smsr = tempKey Then
                        If CUMTotal > 1 And Grouplevelinc = 1 Then
                            GrpCtVal = frm1.MSHFlexGrid1.Rows
                            frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                            ' Total rows fill only the "AMT" columns, here from SumAmtPM; quantity
                            ' cells in total rows stay blank.
                            Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, "GROUP TOTAL")
                            For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                                If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                    Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Format(Val(SumAmtPM(i)), "########0.00"))
                                End If
                            Next i
                            TCol = frm1.MSHFlexGrid1.get_Cols - 1

                            Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol, Format(Val(SumAmtPM(TCol)), "########0.00"))

                            ' With BnQt set, a subtotal is rounded from unrounded sums, so it can
                            ' differ from adding the rounded product rows. For example, two rows
                            ' of 10.40 show as 10 and 10, while their total shows 21, rounded from
                            ' 20.80.
                            If Val(BnQt) > 0 Then
                                For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                                    If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Math.Round(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, i))))
                                    End If
                                Next i
                            End If
                        End If


                        If CUMTotalR > 1 Then

                            GrpCtVal = frm1.MSHFlexGrid1.Rows
                            frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                            Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, "MSR TOTAL")


                            For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                                If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                    Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Format(Val(arr(i)), "########0.00"))
                                End If
                            Next i
                            TCol = frm1.MSHFlexGrid1.get_Cols - 1

                            Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol, Format(Val(arr(TCol)), "########0.00"))
                            If Val(BnQt) > 0 Then
                                For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                                    If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Math.Round(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, i))))
                                    End If
                                Next i
                            End If

                        End If

                        GrpCtVal = frm1.MSHFlexGrid1.Rows
                        frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, smsr)
                        frm1.MSHFlexGrid1.Row = GrpCtVal
                        frm1.MSHFlexGrid1.Col = 0
                        frm1.MSHFlexGrid1.CellBackColor = Color.Yellow

                        GrpCtVal = frm1.MSHFlexGrid1.Rows
                        frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, "HEAD QT " & sdtp)
                        frm1.MSHFlexGrid1.Row = GrpCtVal
                        frm1.MSHFlexGrid1.Col = 0
                        frm1.MSHFlexGrid1.CellBackColor = Color.Yellow

                        ' The new MSR's first category and product start their own rows, even
                        ' when their names equal the previous MSR's last ones.
                        CUMTotalR = 0
                        CUMTotal = 0
                        tmpstrlevpro = ""
                        tmpPchk = ""
                        ' A GRAND TOTAL row appears at the end only when this count passes 1.
                        GrandTotr = GrandTotr + 1

                        ' arr and SumAmtPM restart for the new MSR, while arrrstcomp keeps running
                        ' for the grand total.
                        For i = LBound(arr) To UBound(arr)
                            arr(i) = 0
                            SumAmtPM(i) = 0
                        Next i


                    End If


                    If Not IsDBNull(Rstmain.Fields("MSR").Value) Then
                        tempKey = Rstmain.Fields("MSR").Value
                    Else
                        tempKey = ""
                    End If

                    ' PCategory exists only in the two category queries.
                    If Grouplevelinc = 1 Then
                        gstrlevpro = Rstmain.Fields("PCategory").Value

                        ' A category change closes the previous category with a GROUP TOTAL when
                        ' it had more than one product. It then adds a bold row with the new
                        ' category name and counts the category toward the MSR TOTAL condition.
                        If Not gstrlevpro = tmpstrlevpro Then
                            If CUMTotal > 1 Then
                                GrpCtVal = frm1.MSHFlexGrid1.Rows
                                frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                                Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, "GROUP TOTAL")

                                For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                                    If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Format(Val(SumAmtPM(i)), "########0.00"))
                                    End If
                                Next i
                                TCol = frm1.MSHFlexGrid1.get_Cols - 1

                                Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol, Format(Val(SumAmtPM(TCol)), "########0.00"))

                                If Val(BnQt) > 0 Then
                                    For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                                        If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                            Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Math.Round(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, i))))
                                        End If
                                    Next i
                                End If
                            End If

                            GrpCtVal = frm1.MSHFlexGrid1.Rows
                            frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                            Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, gstrlevpro)
                            frm1.MSHFlexGrid1.Row = GrpCtVal
                            frm1.MSHFlexGrid1.Col = 0
                            frm1.MSHFlexGrid1.CellFontBold = True

                            CUMTotal = 0
                            CUMTotalR = CUMTotalR + 1
                            ' Clearing tmpPchk forces a new product row even when this category's
                            ' first product has the same name as the previous category's last one.
                            PrdNameChk = ""
                            tmpPchk = ""

                            For i = LBound(arr) To UBound(arr)
                                SumAmtPM(i) = 0
                            Next i
                        End If
                        tmpstrlevpro = Rstmain.Fields("PCategory").Value
                    End If


                    ' The queries sort by product within each MSR, so all records of one product
                    ' are adjacent. A product row opens only when the name changes, and later
                    ' records of the same product, such as other months, add into that row.
                    PrdNameChk = Rstmain.Fields("Product").Value

                    If Not PrdNameChk = tmpPchk Then

                        ' Before the next product row opens, the finished row's amount cells are
                        ' rounded when BnQt is set. rowindx is 0 until the first product row
                        ' exists, so nothing is rounded before that.
                        If Val(BnQt) > 0 And Val(rowindx) > 0 Then
                            For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                                If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                    Call frm1.MSHFlexGrid1.set_TextMatrix(rowindx, i, Math.Round(Val(frm1.MSHFlexGrid1.get_TextMatrix(rowindx, i))))
                                End If
                            Next i
                        End If

                        GrpCtVal = frm1.MSHFlexGrid1.Rows
                        frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, PrdNameChk)

                        ' A new product row starts with "0.00" in amount columns and 0 in quantity
                        ' columns, so the additions below read numbers.
                        For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                            If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, "0.00")
                            Else
                                Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, 0)
                            End If
                        Next i

                        If Grouplevelinc = 1 Then
                            CUMTotal = CUMTotal + 1
                        Else
                            CUMTotalR = CUMTotalR + 1
                        End If

                        rowindx = GrpCtVal
                    End If

                    tmpPchk = Rstmain.Fields("Product").Value
                    mnth = Rstmain.Fields("Smonth").Value

                    ' The search stops before the two total columns. Because each month's quantity
                    ' column comes before its amount column, the first caption match is the
                    ' quantity column, and CurCol + 1 is its amount column.
                    For i = 1 To frm1.MSHFlexGrid1.get_Cols - 3
                        MnthSal = frm1.MSHFlexGrid1.get_ColHeaderCaption(0, i)

                        If UCase(LTrim(RTrim(mnth))) = UCase(LTrim(RTrim(MnthSal))) Then
                            CurCol = i
                            Exit For
                        End If
                    Next i

                    If Not IsDBNull(Rstmain.Fields("Qty").Value) Then
                        qty = Rstmain.Fields("Qty").Value
                    Else
                        qty = 0
                    End If

                    ' Amt is the quantity-times-rate sum and Amount is the stored amount. Both
                    ' pass through a two-decimal format before use.
                    If Not IsDBNull(Rstmain.Fields("Amt").Value) Then
                        amtR = Format(Rstmain.Fields("Amt").Value, "########0.00")
                    Else
                        amtR = 0
                    End If

                    If Not IsDBNull(Rstmain.Fields("Amount").Value) Then
                        amt = Format(Rstmain.Fields("Amount").Value, "########0.00")
                    Else
                        amt = 0
                    End If

                    If BnRt = 1 Then
                        amtVal = amtR
                    Else
                        amtVal = amt
                    End If


                    ' Quantities above 0 and below 1 count as 1, and all others are truncated. For
                    ' example, 0.4 becomes 1 and 2.7 becomes 2.
                    If Val(qty) > 0 And Val(qty) < 1 Then

                        qty = 1
                    Else
                        qty = Fix(Val(qty))
                    End If


                    ' CurCol starts at 0, so nothing is added until some month caption has
                    ' matched.
                    If CurCol > 0 Then
                        ' Each cell is added to, formatted with up to four decimals and read back
                        ' with Val, so it holds plain numeric text. The amount cell keeps two
                        ' decimals.
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, CurCol, Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, CurCol)) + Val(qty))
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, CurCol, Format(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, CurCol)), "########0.0###"))
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, CurCol, Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, CurCol)))

                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, CurCol + 1, Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, CurCol + 1)) + Val(amtVal))
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, CurCol + 1, Format(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, CurCol + 1)), "########0.00"))

                        ' The same quantity and amount go into the MSR, grand and category sums at
                        ' the month's columns, then again at the total columns.
                        arr(CurCol) = Val(arr(CurCol)) + Val(qty)
                        arr(CurCol) = Format(Val(arr(CurCol)), "########0.0###")
                        arr(CurCol) = Val(arr(CurCol))
                        arr(CurCol + 1) = Val(arr(CurCol + 1)) + Val(amtVal)
                        arr(CurCol + 1) = Format(Val(arr(CurCol + 1)), "########0.0###")

                        arrrstcomp(CurCol) = Val(arrrstcomp(CurCol)) + Val(qty)
                        arrrstcomp(CurCol) = Format(Val(arrrstcomp(CurCol)), "########0.0###")
                        arrrstcomp(CurCol) = Val(arrrstcomp(CurCol))
                        arrrstcomp(CurCol + 1) = Val(arrrstcomp(CurCol + 1)) + Val(amtVal)
                        arrrstcomp(CurCol + 1) = Format(Val(arrrstcomp(CurCol + 1)), "########0.0###")

                        SumAmtPM(CurCol) = Val(SumAmtPM(CurCol)) + Val(qty)
                        SumAmtPM(CurCol) = Format(Val(SumAmtPM(CurCol)), "########0.0###")
                        SumAmtPM(CurCol) = Val(SumAmtPM(CurCol))
                        SumAmtPM(CurCol + 1) = Val(SumAmtPM(CurCol + 1)) + Val(amtVal)
                        SumAmtPM(CurCol + 1) = Format(Val(SumAmtPM(CurCol + 1)), "########0.0###")

                        ' TCol is the total quantity column and TCol + 1 the total amount column,
                        ' so each record also adds to its product row's totals.
                        TCol = frm1.MSHFlexGrid1.get_Cols - 2

                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol, Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, TCol)) + Val(qty))
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol, Format(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, TCol)), "########0.0###"))
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol, Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, TCol)))

                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol + 1, Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, TCol + 1)) + Val(amtVal))
                        Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol + 1, Format(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, TCol + 1)), "########0.00"))

                        arr(TCol) = Val(arr(TCol)) + Val(qty)
                        arr(TCol) = Format(Val(arr(TCol)), "########0.0###")
                        arr(TCol) = Val(arr(TCol))
                        arr(TCol + 1) = Val(arr(TCol + 1)) + Val(amtVal)
                        arr(TCol + 1) = Format(Val(arr(TCol + 1)), "########0.0###")

                        arrrstcomp(TCol) = Val(arrrstcomp(TCol)) + Val(qty)
                        arrrstcomp(TCol) = Format(Val(arrrstcomp(TCol)), "########0.0###")
                        arrrstcomp(TCol) = Val(arrrstcomp(TCol))
                        arrrstcomp(TCol + 1) = Val(arrrstcomp(TCol + 1)) + Val(amtVal)
                        arrrstcomp(TCol + 1) = Format(Val(arrrstcomp(TCol + 1)), "########0.0###")

                        SumAmtPM(TCol) = Val(SumAmtPM(TCol)) + Val(qty)
                        SumAmtPM(TCol) = Format(Val(SumAmtPM(TCol)), "########0.0###")
                        SumAmtPM(TCol) = Val(SumAmtPM(TCol))
                        SumAmtPM(TCol + 1) = Val(SumAmtPM(TCol + 1)) + Val(amtVal)
                        SumAmtPM(TCol + 1) = Format(Val(SumAmtPM(TCol + 1)), "########0.0###")
                    End If


                    Rstmain.MoveNext()
                Loop

                ' The last product row is rounded here, because no later product change will do
                ' it.
                If Val(BnQt) > 0 And Val(rowindx) > 0 Then
                    For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                        If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                            Call frm1.MSHFlexGrid1.set_TextMatrix(rowindx, i, Math.Round(Val(frm1.MSHFlexGrid1.get_TextMatrix(rowindx, i))))
                        End If
                    Next i
                End If


                ' The last category and the last MSR get their subtotals after the loop, under the
                ' same count rules as inside it.
                If CUMTotal > 1 And Grouplevelinc = 1 Then
                    GrpCtVal = frm1.MSHFlexGrid1.Rows
                    frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                    Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, "GROUP TOTAL")

                    For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                        If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                            Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Format(Val(SumAmtPM(i)), "########0.00"))
                        End If
                    Next i
                    TCol = frm1.MSHFlexGrid1.get_Cols - 1
                    Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol, Format(Val(SumAmtPM(TCol)), "########0.00"))
                    If Val(BnQt) > 0 Then
                        For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                            If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Math.Round(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, i))))
                            End If
                        Next i
                    End If
                End If


                ' With a single MSR block, GrpCtVal is reset so that an empty spacer row comes
                ' before the MSR TOTAL. Otherwise GrpCtVal still points at the last written row,
                ' Rows stays unchanged, and no spacer is added.
                If CUMTotalR > 1 Then
                    If GrandTotr <= 1 Then
                        GrpCtVal = frm1.MSHFlexGrid1.Rows
                    End If
                    frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                    GrpCtVal = frm1.MSHFlexGrid1.Rows
                    frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                    Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, "MSR TOTAL")

                    For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                        If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                            Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Format(Val(arr(i)), "########0.00"))
                        End If
                    Next i
                    TCol = frm1.MSHFlexGrid1.get_Cols - 1
                    Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol, Format(Val(arr(TCol)), "########0.00"))

                    If Val(BnQt) > 0 Then
                        For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                            If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Math.Round(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, i))))
                            End If
                        Next i
                    End If
                End If

                ' The GRAND TOTAL row, filled from arrrstcomp, follows an empty row and appears
                ' only with more than one MSR block.
                If GrandTotr > 1 Then
                    GrpCtVal = frm1.MSHFlexGrid1.Rows
                    frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                    GrpCtVal = frm1.MSHFlexGrid1.Rows
                    frm1.MSHFlexGrid1.Rows = GrpCtVal + 1
                    Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, 0, "GRAND TOTAL")
                    For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                        If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                            Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Format(Val(arrrstcomp(i)), "########0.00"))
                        End If
                    Next i
                    TCol = frm1.MSHFlexGrid1.get_Cols - 1
                    Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, TCol, Format(Val(arrrstcomp(TCol)), "########0.00"))

                    If Val(BnQt) > 0 Then
                        For i = 1 To frm1.MSHFlexGrid1.get_Cols - 1
                            If frm1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                Call frm1.MSHFlexGrid1.set_TextMatrix(GrpCtVal, i, Math.Round(Val(frm1.MSHFlexGrid1.get_TextMatrix(GrpCtVal, i))))
                            End If
                        Next i
                    End If
                End If
            End If
            marketcon.Close()

            ' One empty row is appended after the report. FixedRows = 1 keeps the header row
            ' fixed, and the current cell moves to row 1, column 0.
            frm1.MSHFlexGrid1.Rows = frm1.MSHFlexGrid1.Rows + 1
            frm1.MSHFlexGrid1.FixedRows = 1
            frm1.MSHFlexGrid1.Row = 1
            frm1.MSHFlexGrid1.Col = 0
            ' The log entry receives the form caption and at most the first 200 characters of the
            ' report title.
            Call WriteUserlog(frm1.Text, Mid(frm1.Label3.Text, 1, 200), constring, LoginOperator)

            frm1 = Nothing
        End If
    End Sub
End Class
