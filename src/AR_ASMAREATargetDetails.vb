' Builds an ASM/area target detail report in the grid of the passed form. It settles the date
' range from the arguments or the company year, then lets the user pick ASMs, areas, amount
' options and, optionally, product categories through SK_FrmCusparty. It then queries asmtarget
' and its detail lines for those choices. MSHFlexGrid1 gets a product column, one quantity/amount
' column pair per month in the range, and a final total pair. Records arrive ordered by ASM (then
' by category when grouping) and product, and the loop watches those keys change to insert header
' rows, product rows, and GROUP, ASM and GRAND TOTAL rows. Three arrays indexed by grid column
' carry the running totals at category, ASM and report level.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class PmsMGTReportNet4

    Public Sub AR_ASMAREATargetDetails(ByVal myform As Object, ByVal constring As String, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String)
        ' Because of On Error Resume Next, a failing statement is skipped and execution carries on
        ' with the next one, so a failed query, field read or grid call does not stop the report.
        On Error Resume Next

        Dim DateFlag As Object, lCol As Object
        Dim Errs As New clsPmsErrorLog
        Dim ConN As New ADODB.Connection
        ' The connection stays open through both selection dialogs and the report query, and every
        ' exit path below closes it before returning.
        ConN.Open(constring)
        Dim x As String
        Dim cname2 As String, cname4 As String, cname6 As String, cname8 As String, cname2a As String, cname4a As String
        Dim cname5 As String, cname7 As String, cname9 As String, cname4b As String
        Dim cfld1 As String, cfld2 As String, cfld3 As String, cfld4 As String, cfld5 As String
        Dim tic As Integer, msr As Integer, Area As Integer, ProdCatFlag As Integer, RecCnt As Integer, ColNo As Integer
        Dim oldrow As Integer, oldrow1 As Integer, ProdRow As Integer, fldfld As Integer
        Dim Smsr As String, PrevSmsr As String, SArea As String
        Dim ChkSmsr As String, ChkArea As String, ChkMonth As String, cnsFld As String, SCaption As String, RptTitle As String, SelCaption As String
        Dim ChkProd As String, ChkProd0 As String, Smonth As String, ProdCat As String, ProdCatLevel As String, ProdCatOld As String, ChkProdCat As String
        Dim cntProd As Double, cntProdCat As Double, cntAsm As Double, flg0 As Double
        Dim CurrAmount As Double, CnsAmt As Double, CalAmount As Double, Quantity As Double
        Dim Sql As String, SqlWhere As String
        ' RecC is reused: first to count LevelProducts rows, then for the main report query.
        Dim RecC As Recordset = New Recordset, Rec1 As Recordset = New Recordset
        Dim cnsArr() As Object, CurrCnsAmt() As Object, CurrCnsAmount() As Object
        Dim frm As Object = myform

        ' cdt1 and cdt2 are not locals, so the range settled here is held at class level, not just
        ' inside this method.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim mssql1 As Recordset
        If DateFlag = False Then
            mssql1 = New Recordset
            x = "SELECT yearfrom, yearto,prefix From company"
            mssql1.Open(x, ConN, CursorTypeEnum.adOpenStatic)
            ' A Date left at its default compares equal to "12:00:00 AM" under Option Strict Off,
            ' so an unset start or end date counts as missing and the company year range from the
            ' company table is used instead.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = mssql1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = mssql1.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = mssql1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            mssql1.Close()
            ' A return value of 5 from Sk_CallDateDialog ends the report before anything is shown.
            If Sk_CallDateDialog(constring, 0) = 5 Then ConN.Close() : Exit Sub
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then ConN.Close() : Exit Sub
            End If
        End If
        ' These strings are built from the settled range in month/day/year form.
        p_Dt1 = Format(cdt1, "MM/dd/yyyy")
        p_Dt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        ' This guard ends the method if neither the arguments nor the company table gave valid
        ' dates.
        If VB.IsDate(cdt1) = False Then ConN.Close() : Exit Sub
        If VB.IsDate(cdt2) = False Then ConN.Close() : Exit Sub

        ' These strings are the positional arguments for the first selection dialog: the ASM list
        ' query with its caption, the area list query with its caption, and the two amount
        ' options. After the call, the code reads the options back from rows 1 and 2 of
        ' MSHFlexGrid3.
        Sql = "Select asmname From asm order by asmname" : cname2a = "A.S.M NAME" : cfld2 = "3000" : cfld1 = "1"
        cname2 = "Select areaname From area order by areaname" : cname4 = "AREA NAME" : cfld3 = "3000" : cfld4 = "1"
        cname4a = "TARGET AMT BY RATE,ROUNDED AMT FIGURE" : cname8 = "SELECT" : cfld5 = "3000" : cname6 = "1"

        ' The number of rows in LevelProducts decides whether the category selection is offered at
        ' all. With zero rows the caption is empty and no category step follows.
        RecC.Open("Select * From LevelProducts", ConN, CursorTypeEnum.adOpenStatic)
        tic = RecC.RecordCount
        RecC.Close()
        If tic > 0 Then
            SelCaption = "PRODUCT CATEGORY SELECTION"
        Else
            SelCaption = ""
        End If
        RptTitle = "Select ASM Area Wise Report"
        Call Sk_LoadCusparty(Sql, 0, cname2a, cfld2, cfld1, 1, ConN, 0, "", SelCaption, cname2, 0, cname4, cfld3, cfld4, 1, ConN, cname4a, 1, cname8, cfld5, cname6, 1, ConN, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RptTitle, "", "", False)

        ' If the dialog's reject box is checked, the report is abandoned and only the connection
        ' is closed.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            ConN.Close()
        Else
            ' Column 1 holds the tick (1 = selected) and column 2 holds the name. Each single
            ' quote is doubled so that the name survives inside an SQL literal. For example, an
            ' area name with an apostrophe becomes one quoted item with two apostrophes. An empty
            ' list later means no ASM filter at all.
            For lCol = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(lCol, 1) = 1 Then
                    If ChkSmsr = "" Then
                        ChkSmsr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(lCol, 2), "'", "''") & "'"
                    Else
                        ChkSmsr = ChkSmsr & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(lCol, 2), "'", "''") & "'"
                    End If
                End If
            Next
            ' Area names are gathered the same way into ChkArea. With none ticked, all areas are
            ' included.
            For lCol = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(lCol, 1) = 1 Then
                    If ChkArea = "" Then
                        ChkArea = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(lCol, 2), "'", "''") & "'"
                    Else
                        ChkArea = ChkArea & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(lCol, 2), "'", "''") & "'"
                    End If
                End If
            Next
            ' Row 1 of the options grid sets msr, which picks the rate-based amount (quantity
            ' times rate). Row 2 sets the flag held in Area, which rounds amount cells to whole
            ' numbers. These names stand for options, not for an ASM or an area.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then msr = 1 Else msr = 0
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then Area = 1 Else Area = 0
            ' The second dialog runs only when LevelProducts has rows and Check1 is ticked. It
            ' offers four category levels, each linked to its parent by a level number column.
            If Val(tic) > 0 And SK_FrmCusparty.Check1.Checked = True Then

                Sql = "Select Sname,Sno From ProdLevel1 Order By Sname" : cname2a = "CATEGORY-LEVEL1,NO" : cfld2 = "3000,1" : cfld1 = "1,1"
                cname2 = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname 2=1" : cname4 = "CATEGORY-LEVEL2,NO,Level1no" : cfld3 = "3000,1,1" : cfld4 = "1,1,1"
                cname4a = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname 2=1" : cname8 = "CATEGORY-LEVEL3,NO,Level2no" : cfld5 = "3000,1,1" : cname6 = "1,1,1"
                cname7 = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname 2=1" : cname9 = "CATEGORY-LEVEL4,NO,Level3no" : cname4b = "3000,1,1" : cname5 = "1,1,1"
                Call Sk_LoadCusparty(Sql, 0, cname2a, cfld2, cfld1, 1, ConN, 0, "", "GROUP BY PRODUCT CATEGORY", cname2, 0, cname4, cfld3, cfld4, 1, ConN, cname4a, 0, cname8, cfld5, cname6, 1, ConN, cname7, 0, cname9, cname4b, cname5, 1, ConN, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
                If SK_FrmCusparty.cbCheckReject.Checked = True Then ConN.Close() : Exit Sub
                ' A category list with only its header row means there is nothing to choose from,
                ' so the report stops.
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then ConN.Close() : Exit Sub
                ProdCat = 0
                ' ProdCat becomes 5 if any level-4 category is ticked. While it stays 0, the next
                ' loop takes every row, so ticking nothing means all categories.
                For lCol = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(lCol, 1)) = 1 Then ProdCat = 5 : Exit For
                Next
                ' Column 3 of MSHFlexGrid4 supplies the numbers that the report query matches
                ' against LevelProducts.Levelno. For example, ticking rows with numbers 4 and 9
                ' gives "4,9".
                For lCol = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If Val(ProdCat) = 0 Or Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(lCol, 1)) = 1 Then
                        If ProdCatLevel = "" Then
                            ProdCatLevel = Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(lCol, 3))
                        Else
                            ProdCatLevel = ProdCatLevel & "," & Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(lCol, 3))
                        End If
                    End If
                Next
                ' ProdCatFlag = 1 switches on category header rows and GROUP TOTAL rows in the
                ' loop below.
                If SK_FrmCusparty.Check1.Checked = True Then
                    ProdCatFlag = 1
                Else
                    ProdCatFlag = 0
                End If
            End If
            ' The dialog is closed only after all its grids have been read, since every choice
            ' above comes from its controls.
            SK_FrmCusparty.Close()

            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "ASM/AREA TARGET DETAIL FROM " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
            myform.Text = "ASM/AREA TARGET DETAIL"
            myform.Show()

            ' The grid is reset to one header row plus one blank row and a single product column.
            ' Month columns are then appended to the right of it.
            frm.MSHFlexGrid1.Clear()
            frm.MSHFlexGrid1.Rows = 2
            frm.MSHFlexGrid1.set_Cols(1)
            frm.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            frm.MSHFlexGrid1.set_ColWidth(0, 3500)
            frm.MSHFlexGrid1.set_ColAlignment(0, 1)
            frm.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            Dim cdt01 As Date, cdt02 As Date
            ' The loop starts at the first of the start month, while the end stays as given. A
            ' range ending mid-month still includes that month.
            cdt01 = DateSerial(Year(cdt1), Month(cdt1), 1)
            cdt02 = cdt2

            ' Months step from the first of the start date's month, so every month up to the end
            ' date gets its columns. For example, 15 Apr to 10 Jun gives Apr, May and Jun.
            Do While cdt01 <= cdt02
                cnsFld = Format(cdt01, "MMM yy")
                ColNo = frm.MSHFlexGrid1.get_Cols()
                ' Each month adds two columns: TGT(Q) for quantity and AMT for amount. Both get
                ' the month label as a header caption, which the record loop later uses to find
                ' the month. For April to June this gives columns 1-2, 3-4 and 5-6.
                frm.MSHFlexGrid1.set_Cols(ColNo + 2)
                frm.MSHFlexGrid1.set_TextMatrix(0, ColNo, cnsFld & "-TGT(Q)")
                frm.MSHFlexGrid1.set_ColWidth(ColNo, 1700)
                frm.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
                frm.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 1)
                frm.MSHFlexGrid1.set_ColHeaderCaption(0, ColNo, cnsFld)
                frm.MSHFlexGrid1.set_TextMatrix(0, ColNo + 1, "AMT")
                frm.MSHFlexGrid1.set_ColWidth(ColNo + 1, 1700)
                frm.MSHFlexGrid1.set_ColAlignment(ColNo + 1, 7)
                frm.MSHFlexGrid1.set_ColAlignmentFixed(ColNo + 1, 1)
                frm.MSHFlexGrid1.set_ColHeaderCaption(0, ColNo + 1, cnsFld)
                ' ChkMonth collects the same quoted month labels for the SQL filter, so the grid
                ' columns and the selected months always match.
                If ChkMonth = "" Then
                    ChkMonth = "'" & cnsFld & "'"
                Else
                    ChkMonth = ChkMonth & "," & "'" & cnsFld & "'"
                End If
                cdt01 = DateAdd("m", 1, cdt01)
            Loop
            ' The TOTAL pair goes after all month pairs. In the April–June example it takes
            ' columns 7 and 8, making 9 columns in all.
            ColNo = frm.MSHFlexGrid1.get_Cols()
            frm.MSHFlexGrid1.set_Cols(ColNo + 2)
            frm.MSHFlexGrid1.set_TextMatrix(0, ColNo, "TOTAL-TGT(Q)")
            frm.MSHFlexGrid1.set_ColWidth(ColNo, 1700)
            frm.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
            frm.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 1)
            frm.MSHFlexGrid1.set_TextMatrix(0, ColNo + 1, "AMT")
            frm.MSHFlexGrid1.set_ColWidth(ColNo + 1, 1700)
            frm.MSHFlexGrid1.set_ColAlignment(ColNo + 1, 7)
            frm.MSHFlexGrid1.set_ColAlignmentFixed(ColNo + 1, 1)

            ' fldfld is the last column index (8 in the example). The arrays are sized to it, so
            ' any grid column index can be used directly as an array index.
            fldfld = frm.MSHFlexGrid1.get_Cols() - 1

            ReDim cnsArr(fldfld), CurrCnsAmt(fldfld), CurrCnsAmount(fldfld)

            ' The month filter compares the database's formatted month text with labels made by
            ' the VB Format call. The two formats must produce identical text, or rows are
            ' dropped.
            SqlWhere = "Format(asmtarget.targetmonth,'MMM yy') In (" & ChkMonth & ") "
            If LTrim(RTrim(ChkSmsr)) <> "" Then
                SqlWhere = SqlWhere & " And asm.asmname In (" & ChkSmsr & ")"
            End If
            If LTrim(RTrim(ChkArea)) <> "" Then
                SqlWhere = SqlWhere & " And area.areaname In (" & ChkArea & ")"
            End If

            ' Only category grouping adds the LevelProducts and ProdLevel4 joins and the Levelno
            ' filter.
            If LTrim(RTrim(ProdCatLevel)) <> "" Then
                If ProdCatFlag = 1 Then
                    ' Ordering by ASM, then category, then product, then month keeps each
                    ' category's products together. The category break detection below relies on
                    ' that order.
                    RecC.Open("SELECT asm.asmname As MSR, area.areaname As HQR, product.pname As Product, Sum(asmtargetdetail.quantity) AS Qty, Sum(asmtargetdetail.quantity * asmtargetdetail.rate) AS Amt, Sum(asmtargetdetail.Amount) AS Amount, Format(asmtarget.targetmonth,'MMM YY') As SMonth,ProdLevel4.Sname As PCategory " & _
                              " FROM (((((asmtarget INNER JOIN asmtargetdetail ON asmtarget.targetno = asmtargetdetail.targetno) INNER JOIN product ON asmtargetdetail.pno = product.pno1) LEFT JOIN area ON asmtarget.areano = area.areano) LEFT JOIN asm ON asmtarget.asmno = asm.asmno) LEFT JOIN LevelProducts On Product.Pno1 = LevelProducts.Pno1) LEFT JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " & _
                            " Where " & SqlWhere & " And LevelProducts.Levelno In (" & ProdCatLevel & ") GROUP BY asm.asmname,ProdLevel4.Sname, area.areaname, product.pname, asmtarget.targetmonth Order BY asm.asmname,ProdLevel4.Sname,Product.Pname,asmtarget.targetmonth", ConN, CursorTypeEnum.adOpenStatic)
                Else
                    ' This branch uses the same joins and filter but orders by ASM, product and
                    ' month, without the category.
                    RecC.Open("SELECT asm.asmname As MSR, area.areaname As HQR, product.pname As Product, Sum(asmtargetdetail.quantity) AS Qty, Sum(asmtargetdetail.quantity * asmtargetdetail.rate) AS Amt, Sum(asmtargetdetail.Amount) AS Amount, Format(asmtarget.targetmonth,'MMM YY') As SMonth,ProdLevel4.Sname As PCategory " & _
                              " FROM (((((asmtarget INNER JOIN asmtargetdetail ON asmtarget.targetno = asmtargetdetail.targetno) INNER JOIN product ON asmtargetdetail.pno = product.pno1) LEFT JOIN area ON asmtarget.areano = area.areano) LEFT JOIN asm ON asmtarget.asmno = asm.asmno) LEFT JOIN LevelProducts On Product.Pno1 = LevelProducts.Pno1) LEFT JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " & _
                             " Where " & SqlWhere & " And LevelProducts.Levelno In (" & ProdCatLevel & ") GROUP BY asm.asmname,ProdLevel4.Sname, area.areaname, product.pname, asmtarget.targetmonth Order BY asm.asmname,Product.Pname,asmtarget.targetmonth", ConN, CursorTypeEnum.adOpenStatic)
                End If
            Else
                ' Without categories, the query groups by ASM, area, product and month and orders
                ' by ASM, product and month. Every product of one ASM therefore arrives as a
                ' consecutive run.
                RecC.Open("SELECT asm.asmname As MSR, area.areaname As HQR, product.pname As Product, Sum(asmtargetdetail.quantity) AS Qty, Sum(asmtargetdetail.quantity * asmtargetdetail.rate) AS Amt, Sum(asmtargetdetail.Amount) AS Amount, Format(asmtarget.targetmonth,'MMM YY') As SMonth " & _
                          " FROM (((asmtarget INNER JOIN asmtargetdetail ON asmtarget.targetno = asmtargetdetail.targetno) INNER JOIN product ON asmtargetdetail.pno = product.pno1) LEFT JOIN area ON asmtarget.areano = area.areano) LEFT JOIN asm ON asmtarget.asmno = asm.asmno " & _
                            " Where " & SqlWhere & " GROUP BY asm.asmname, area.areaname, product.pname, asmtarget.targetmonth Order BY asm.asmname,Product.Pname,asmtarget.targetmonth", ConN, CursorTypeEnum.adOpenStatic)

            End If

            ' The static cursor is what makes RecordCount available here. With zero records, only
            ' the header and blank rows are shown.
            RecCnt = RecC.RecordCount
            If RecCnt > 0 Then
                Do While Not RecC.EOF
                    ' A null ASM or area name is treated as an empty string, so ASM-less records
                    ' form one group with an empty name.
                    If Not IsDBNull(RecC.Fields("MSR").Value) Then Smsr = RecC.Fields("MSR").Value Else Smsr = ""
                    If Not IsDBNull(RecC.Fields("HQR").Value) Then SArea = RecC.Fields("HQR").Value Else SArea = ""
                    ' When the ASM changes, the previous ASM's pending totals are written first.
                    ' Its last category gets a GROUP TOTAL and the ASM gets an ASM TOTAL. Only
                    ' after that come the new ASM's yellow name row and area row. On the first
                    ' record, PrevSmsr is empty and the counters are 0, so no totals are written.
                    If Smsr <> PrevSmsr Then
                        ' A GROUP TOTAL is written only when the category held more than one
                        ' product, since a single product row already shows its own figures.
                        If cntProd > 1 And ProdCatFlag = 1 Then
                            oldrow = frm.MSHFlexGrid1.Rows
                            frm.MSHFlexGrid1.Rows = oldrow + 1
                            frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, "GROUP TOTAL")
                            For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                                If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then
                                    ' Total rows fill only the AMT columns from CurrCnsAmount.
                                    ' Quantity cells in total rows stay blank.
                                    frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Format(Val(CurrCnsAmount(lCol)), "########0.00"))
                                End If
                            Next
                            oldrow1 = frm.MSHFlexGrid1.get_Cols() - 1
                            frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1, Format(Val(CurrCnsAmount(oldrow1)), "########0.00"))
                            ' When the rounding option is set, every AMT cell in the total row is
                            ' rounded to a whole number. For example, 150.50 becomes 150 and
                            ' 150.51 becomes 151.
                            If Val(Area) > 0 Then
                                For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                                    If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Math.Round(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, lCol))))
                                Next
                            End If
                        End If
                        ' cntProdCat counts categories when grouping and products otherwise. So
                        ' the ASM TOTAL appears only when the ASM had more than one of them.
                        If cntProdCat > 1 Then
                            oldrow = frm.MSHFlexGrid1.Rows
                            frm.MSHFlexGrid1.Rows = oldrow + 1
                            frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, "ASM TOTAL")
                            For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                                If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then
                                    frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Format(Val(cnsArr(lCol)), "########0.00"))
                                End If
                            Next
                            oldrow1 = frm.MSHFlexGrid1.get_Cols() - 1
                            frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1, Format(Val(cnsArr(oldrow1)), "########0.00"))
                            If Val(Area) > 0 Then
                                For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                                    If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Math.Round(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, lCol))))
                                Next
                            End If
                        End If

                        oldrow = frm.MSHFlexGrid1.Rows
                        frm.MSHFlexGrid1.Rows = oldrow + 1
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, Smsr)
                        frm.MSHFlexGrid1.Row = oldrow : frm.MSHFlexGrid1.Col = 0
                        frm.MSHFlexGrid1.CellBackColor = Color.Yellow
                        oldrow = frm.MSHFlexGrid1.Rows
                        frm.MSHFlexGrid1.Rows = oldrow + 1
                        ' The area row shows the area of the ASM's first record only, even if
                        ' later records for that ASM carry another area.
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, "AREA : " & SArea)
                        frm.MSHFlexGrid1.Row = oldrow : frm.MSHFlexGrid1.Col = 0
                        frm.MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' Resetting these counters, keys and the ASM-level and category-level
                        ' arrays starts the new ASM from zero. CurrCnsAmt is never reset, so it
                        ' keeps the grand total.
                        cntProdCat = 0
                        cntAsm = cntAsm + 1
                        ChkProd0 = ""
                        ChkProdCat = ""
                        cntProd = 0
                        For lCol = LBound(cnsArr) To UBound(cnsArr)
                            cnsArr(lCol) = 0
                            CurrCnsAmount(lCol) = 0
                        Next
                    End If
                    If Not IsDBNull(RecC.Fields("MSR").Value) Then PrevSmsr = RecC.Fields("MSR").Value Else PrevSmsr = ""
                    If ProdCatFlag = 1 Then
                        ' A category change writes the previous category's GROUP TOTAL, then a
                        ' bold category row. It also resets the product count, the product keys
                        ' and the category sums.
                        ProdCatOld = RecC.Fields("PCategory").Value
                        If ProdCatOld <> ChkProdCat Then
                            If cntProd > 1 Then
                                oldrow = frm.MSHFlexGrid1.Rows
                                frm.MSHFlexGrid1.Rows = oldrow + 1
                                frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, "GROUP TOTAL")
                                For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                                    If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then
                                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Format(Val(CurrCnsAmount(lCol)), "########0.00"))
                                    End If
                                Next
                                oldrow1 = frm.MSHFlexGrid1.get_Cols() - 1
                                frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1, Format(Val(CurrCnsAmount(oldrow1)), "########0.00"))
                                If Val(Area) > 0 Then
                                    For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                                        If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Math.Round(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, lCol))))
                                    Next
                                End If
                            End If

                            oldrow = frm.MSHFlexGrid1.Rows
                            frm.MSHFlexGrid1.Rows = oldrow + 1
                            frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, ProdCatOld)
                            frm.MSHFlexGrid1.Row = oldrow : frm.MSHFlexGrid1.Col = 0
                            frm.MSHFlexGrid1.CellFontBold = True
                            cntProd = 0
                            cntProdCat = cntProdCat + 1
                            ChkProd = ""
                            ChkProd0 = ""
                            For lCol = LBound(cnsArr) To UBound(cnsArr)
                                CurrCnsAmount(lCol) = 0
                            Next
                        End If
                        ChkProdCat = RecC.Fields("PCategory").Value
                    End If

                    ' A new product name starts a new product row. Before that, if rounding is on,
                    ' the previous product row's AMT cells are rounded. ProdRow remembers that row
                    ' for this step and for the final one after the loop.
                    ChkProd = RecC.Fields("Product").Value
                    If ChkProd <> ChkProd0 Then
                        If Val(Area) > 0 And Val(ProdRow) > 0 Then
                            For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                                If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then
                                    frm.MSHFlexGrid1.set_TextMatrix(ProdRow, lCol, Math.Round(Val(frm.MSHFlexGrid1.get_TextMatrix(ProdRow, lCol))))
                                End If
                            Next
                        End If
                        oldrow = frm.MSHFlexGrid1.Rows
                        frm.MSHFlexGrid1.Rows = oldrow + 1
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, ChkProd)
                        ' The new row starts with "0.00" in AMT columns and 0 in quantity columns,
                        ' so the additions below always begin from a number.
                        For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                            If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then
                                frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, "0.00")
                            Else
                                frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, 0)
                            End If
                        Next
                        If ProdCatFlag = 1 Then
                            cntProd = cntProd + 1
                        Else
                            cntProdCat = cntProdCat + 1
                        End If
                        ' From here, oldrow points at the current product row, and later records
                        ' for the same product add into it.
                        ProdRow = oldrow
                    End If
                    ChkProd0 = RecC.Fields("Product").Value
                    Smonth = RecC.Fields("Smonth").Value
                    ' The search stops before the TOTAL pair and returns the first column whose
                    ' header caption matches the record's month, ignoring case and spaces. Both
                    ' columns of a month share that caption, so the match is always the TGT(Q)
                    ' column, and flg0 + 1 is its AMT.
                    For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 3
                        SCaption = frm.MSHFlexGrid1.get_ColHeaderCaption(0, lCol)
                        If UCase(LTrim(RTrim(Smonth))) = UCase(LTrim(RTrim(SCaption))) Then
                            flg0 = lCol
                            Exit For
                        End If
                    Next
                    If Not IsDBNull(RecC.Fields("Qty").Value) Then Quantity = RecC.Fields("Qty").Value Else Quantity = 0
                    ' Each amount is rounded to two decimals through Format before use. A null is
                    ' counted as 0.
                    If Not IsDBNull(RecC.Fields("Amt").Value) Then CurrAmount = Format(RecC.Fields("Amt").Value, "########0.00") Else CurrAmount = 0
                    If Not IsDBNull(RecC.Fields("Amount").Value) Then CalAmount = Format(RecC.Fields("Amount").Value, "########0.00") Else CalAmount = 0

                    ' The msr option chooses the summed quantity-times-rate figure. Otherwise the
                    ' stored Amount total is used.
                    If msr = 1 Then CnsAmt = CurrAmount Else CnsAmt = CalAmount

                    ' A quantity strictly between 0 and 1 counts as 1, and any other value is
                    ' truncated toward zero. So 0.4 gives 1, 2.7 gives 2, and -1.5 gives -1.
                    If Val(Quantity) > 0 And Val(Quantity) < 1 Then Quantity = 1 Else Quantity = Fix(Val(Quantity))

                    If flg0 > 0 Then
                        ' The quantity is added, formatted with up to four decimals, then passed
                        ' through Val so the cell holds a plain number. For example, 3 + 2 gives
                        ' "5.0", which becomes 5.
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, flg0, Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, flg0)) + Val(Quantity))
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, flg0, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, flg0)), "########0.0###"))
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, flg0, Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, flg0)))
                        ' Amounts are added and kept with two decimals. For example, 120.5 + 30 is
                        ' stored as "150.50".
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, flg0 + 1, Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, flg0 + 1)) + Val(CnsAmt))
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, flg0 + 1, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, flg0 + 1)), "########0.00"))
                        ' The same quantity and amount go into all three arrays at the month's
                        ' columns. cnsArr holds the ASM total, CurrCnsAmt the grand total, and
                        ' CurrCnsAmount the current category.
                        cnsArr(flg0) = Val(cnsArr(flg0)) + Val(Quantity)
                        cnsArr(flg0) = Format(Val(cnsArr(flg0)), "########0.0###")
                        cnsArr(flg0) = Val(cnsArr(flg0))
                        cnsArr(flg0 + 1) = Val(cnsArr(flg0 + 1)) + Val(CnsAmt)
                        cnsArr(flg0 + 1) = Format(Val(cnsArr(flg0 + 1)), "########0.0###")
                        CurrCnsAmt(flg0) = Val(CurrCnsAmt(flg0)) + Val(Quantity)
                        CurrCnsAmt(flg0) = Format(Val(CurrCnsAmt(flg0)), "########0.0###")
                        CurrCnsAmt(flg0) = Val(CurrCnsAmt(flg0))
                        CurrCnsAmt(flg0 + 1) = Val(CurrCnsAmt(flg0 + 1)) + Val(CnsAmt)
                        CurrCnsAmt(flg0 + 1) = Format(Val(CurrCnsAmt(flg0 + 1)), "########0.0###")
                        CurrCnsAmount(flg0) = Val(CurrCnsAmount(flg0)) + Val(Quantity)
                        CurrCnsAmount(flg0) = Format(Val(CurrCnsAmount(flg0)), "########0.0###")
                        CurrCnsAmount(flg0) = Val(CurrCnsAmount(flg0))
                        CurrCnsAmount(flg0 + 1) = Val(CurrCnsAmount(flg0 + 1)) + Val(CnsAmt)
                        CurrCnsAmount(flg0 + 1) = Format(Val(CurrCnsAmount(flg0 + 1)), "########0.0###")
                        ' oldrow1 is the TOTAL TGT(Q) column (7 in the April–June example). Every
                        ' record is also added there and into the three arrays at that column.
                        oldrow1 = frm.MSHFlexGrid1.get_Cols() - 2
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1, Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, oldrow1)) + Val(Quantity))
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, oldrow1)), "########0.0###"))
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1, Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, oldrow1)))
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1 + 1, Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, oldrow1 + 1)) + Val(CnsAmt))
                        frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1 + 1, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, oldrow1 + 1)), "########0.00"))
                        cnsArr(oldrow1) = Val(cnsArr(oldrow1)) + Val(Quantity)
                        cnsArr(oldrow1) = Format(Val(cnsArr(oldrow1)), "########0.0###")
                        cnsArr(oldrow1) = Val(cnsArr(oldrow1))
                        cnsArr(oldrow1 + 1) = Val(cnsArr(oldrow1 + 1)) + Val(CnsAmt)
                        cnsArr(oldrow1 + 1) = Format(Val(cnsArr(oldrow1 + 1)), "########0.0###")
                        CurrCnsAmt(oldrow1) = Val(CurrCnsAmt(oldrow1)) + Val(Quantity)
                        CurrCnsAmt(oldrow1) = Format(Val(CurrCnsAmt(oldrow1)), "########0.0###")
                        CurrCnsAmt(oldrow1) = Val(CurrCnsAmt(oldrow1))
                        CurrCnsAmt(oldrow1 + 1) = Val(CurrCnsAmt(oldrow1 + 1)) + Val(CnsAmt)
                        CurrCnsAmt(oldrow1 + 1) = Format(Val(CurrCnsAmt(oldrow1 + 1)), "########0.0###")
                        CurrCnsAmount(oldrow1) = Val(CurrCnsAmount(oldrow1)) + Val(Quantity)
                        CurrCnsAmount(oldrow1) = Format(Val(CurrCnsAmount(oldrow1)), "########0.0###")
                        CurrCnsAmount(oldrow1) = Val(CurrCnsAmount(oldrow1))
                        CurrCnsAmount(oldrow1 + 1) = Val(CurrCnsAmount(oldrow1 + 1)) + Val(CnsAmt)
                        CurrCnsAmount(oldrow1 + 1) = Format(Val(CurrCnsAmount(oldrow1 + 1)), "########0.0###")
                    End If

                    RecC.MoveNext()
                Loop
                ' The last product row has no following product to trigger its rounding, so it is
                ' rounded here.
                If Val(Area) > 0 And Val(ProdRow) > 0 Then
                    For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                        If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then
                            frm.MSHFlexGrid1.set_TextMatrix(ProdRow, lCol, Math.Round(Val(frm.MSHFlexGrid1.get_TextMatrix(ProdRow, lCol))))
                        End If
                    Next
                End If
                ' The last category and the last ASM are still open when the records run out, so
                ' their GROUP TOTAL and ASM TOTAL rows are written after the loop.
                If cntProd > 1 And ProdCatFlag = 1 Then
                    oldrow = frm.MSHFlexGrid1.Rows
                    frm.MSHFlexGrid1.Rows = oldrow + 1
                    frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, "GROUP TOTAL")
                    For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                        If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then
                            frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Format(Val(CurrCnsAmount(lCol)), "########0.00"))
                        End If
                    Next
                    oldrow1 = frm.MSHFlexGrid1.get_Cols() - 1
                    frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1, Format(Val(CurrCnsAmount(oldrow1)), "########0.00"))
                    If Val(Area) > 0 Then
                        For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                            If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Math.Round(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, lCol))))
                        Next
                    End If
                End If
                If cntProdCat > 1 Then
                    If cntAsm <= 1 Then oldrow = frm.MSHFlexGrid1.Rows
                    frm.MSHFlexGrid1.Rows = oldrow + 1
                    oldrow = frm.MSHFlexGrid1.Rows
                    frm.MSHFlexGrid1.Rows = oldrow + 1
                    frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, "ASM TOTAL")
                    For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                        If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then
                            frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Format(Val(cnsArr(lCol)), "########0.00"))
                        End If
                    Next
                    oldrow1 = frm.MSHFlexGrid1.get_Cols() - 1
                    frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1, Format(Val(cnsArr(oldrow1)), "########0.00"))
                    If Val(Area) > 0 Then
                        For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                            If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Math.Round(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, lCol))))
                        Next
                    End If
                End If
                ' A GRAND TOTAL from CurrCnsAmt follows a blank spacer row, and only when more
                ' than one ASM was listed.
                If cntAsm > 1 Then
                    oldrow = frm.MSHFlexGrid1.Rows
                    frm.MSHFlexGrid1.Rows = oldrow + 1
                    oldrow = frm.MSHFlexGrid1.Rows
                    frm.MSHFlexGrid1.Rows = oldrow + 1
                    frm.MSHFlexGrid1.set_TextMatrix(oldrow, 0, "GRAND TOTAL")
                    For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                        If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then
                            frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Format(Val(CurrCnsAmt(lCol)), "########0.00"))
                        End If
                    Next
                    oldrow1 = frm.MSHFlexGrid1.get_Cols() - 1
                    frm.MSHFlexGrid1.set_TextMatrix(oldrow, oldrow1, Format(Val(CurrCnsAmt(oldrow1)), "########0.00"))
                    If Val(Area) > 0 Then
                        For lCol = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                            If frm.MSHFlexGrid1.get_TextMatrix(0, lCol) = "AMT" Then frm.MSHFlexGrid1.set_TextMatrix(oldrow, lCol, Math.Round(Val(frm.MSHFlexGrid1.get_TextMatrix(oldrow, lCol))))
                        Next
                    End If
                End If
            End If
            ' The connection is closed once all records are read, and nothing after this point
            ' uses it.
            ConN.Close()

            ' An extra blank row ends the grid. Making row 0 fixed keeps the month headers in
            ' place, and the selection is set to the first data cell.
            frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1
            frm.MSHFlexGrid1.FixedRows = 1
            frm.MSHFlexGrid1.Row = 1 : frm.MSHFlexGrid1.Col = 0

            ' The log entry takes the form caption and at most the first 200 characters of the
            ' report heading.
            WriteUserlog(frm.Text, Mid(frm.Label3.Text, 1, 200), constring, LoginOperator)
            frm = Nothing
        End If
    End Sub

End Class
