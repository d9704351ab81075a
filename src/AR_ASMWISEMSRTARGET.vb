' Builds a month-by-month sales target grid on the caller's form, grouped by ASM and MSR and,
' optionally, by level-4 product category and product. The method first settles the report period,
' then runs one or two selection dialogs through Sk_LoadCusparty and reads the user's choices back
' from SK_FrmCusparty's grids. Those choices shape both the grid's columns and a grouped query
' over target and targetdetail. The query's rows arrive sorted, so a single pass can detect
' changes of ASM, MSR, category and product. Four arrays indexed by grid column carry running
' totals, which are written out as subtotal rows at each break and once more after the last
' record.
Option Strict Off
Option Explicit On
Partial Public Class PmsMGTReportNet4
	''' <summary>
	''' Reports into myform's Label3 and MSHFlexGrid1 through late binding, which Option Strict Off
	''' allows. cddt1 and cddt2 seed the shared Module1 dates, and p_Dt1 and p_Dt2 are overwritten
	''' inside from the resolved period. LoginOperator is only passed on to WriteUserlog at the end.
	''' </summary>
	Public Sub AR_ASMWISEMSRTARGET(ByVal myform As Object, ByVal constring As String, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String)
        ' Any runtime error makes execution continue at the next statement. A failed query, a
        ' missing field or a bad grid index therefore leaves the affected values unchanged instead
        ' of stopping the report, so check each step's outcome yourself when changing it.
        On Error Resume Next
        Dim DateFlag, i
        Dim objErrorLog As New clsPmsErrorLog
        Dim cn_Acc As New ADODB.Connection
        ' The connection is opened first, and each Exit Sub below, as well as the normal end,
        ' closes it before leaving.
        cn_Acc.Open(constring)
        Dim strSql, colHead, Col2, Width1, labels, Col1, valarea, ValAsmRep, prevasm, specifiedby, PCategory, totlasproductrow, mToCol, MonthStr, latestProduct, latestPCategory, tempsql, Width2, Col3, Width3, dummy, dsumm, fields, Labelstr, PCatSelected, pdct, allstring, CtrlName As String
        Dim recRange, MSRFlag, AmtEtg, Sval, PMDWisegrp, Resultcount, ColIndex, GrptotCol, GRowno, TotCols, GrpCount As Integer
        Dim selmsr, prevmsr As String
        Dim ProdCount, MSRCount, ASMCntvalue, RespRow, Rate, tote, Amount, qty As Double
        Dim dtc, dtn As Date
        Dim ColHd, Prvsmonth, discrip, selasm As String
        Dim rsobj As ADODB.Recordset
        ' These are declared without a size and ReDim'd once the grid's column count is known.
        ' Each holds per-column running totals typed as Object, so values go through Val before
        ' any arithmetic.
        Dim RowTotamt(), ASMTotAmt(), colTotAmt(), ar_targetAmt() As Object
        Dim myform1 As Object = myform

        ' The rest of the method reads the period from these shared module fields, cdt1 and cdt2,
        ' rather than from the parameters.
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        Dim PSqlstr As String
        Dim rsCompany As ADODB.Recordset
        If DateFlag = False Then

            ' The company table supplies the financial-year bounds that are used when no usable
            ' period was passed in.
            rsCompany = New ADODB.Recordset
            strSql = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(strSql, cn_Acc, ADODB.CursorTypeEnum.adOpenStatic)

            ' A date that is not a date, or that equals the default midnight value shown as
            ' 12:00:00 AM, counts as unset. If either end is unset, both ends are replaced from
            ' the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompany.Fields("yearto").Value
                cdt1.AddDays(+1)
                h_cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()

            ' Sk_CallDateDialog is shown every time in this branch. A return value of 5 abandons
            ' the report after closing the connection; any other value continues with whatever
            ' cdt1 and cdt2 now hold.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn_Acc.Close() : Exit Sub
        Else
            ' In this branch the date dialog appears only when a stored date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn_Acc.Close() : Exit Sub
            End If
        End If
        ' The resolved period is written back to the local copies of the date parameters. The
        ' header text and the month columns below use cdt1 and cdt2 directly.
        p_Dt1 = Format(cdt1, "MM/dd/yyyy")
        p_Dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' This is a last guard: if either end is still not a date after the dialog, nothing is
        ' built.
        If IsDate(cdt1) = False Then cn_Acc.Close() : Exit Sub
        If IsDate(cdt2) = False Then cn_Acc.Close() : Exit Sub

        ' These are the arguments for the first dialog: an ASM name list plus option lists that
        ' are later read back from MSHFlexGrid2 and MSHFlexGrid3. Several of these variables are
        ' only argument holders here, and they are reused with different contents for the category
        ' dialog below.
        tempsql = "Select asmname From asm order by asmname"
        colHead = "ASM NAME"
        Col2 = "3000"
        Width1 = "1"
        labels = "|SL|SUMMARY,PRODUCT WISE DETAIL"
        valarea = "AREA NAME"
        Col1 = "3000"
        Width2 = "1"
        ValAsmRep = "TARGET AMT BY RATE"
        dummy = "SELECT"
        CtrlName = "3000"
        Labelstr = "1"
        rsobj = New ADODB.Recordset
        ' The category prompt is offered only when LevelProducts has at least one row. The static
        ' cursor makes RecordCount an actual count.
        rsobj.Open("Select * From LevelProducts", cn_Acc, ADODB.CursorTypeEnum.adOpenStatic)
        recRange = rsobj.RecordCount
        rsobj.Close()
        If recRange > 0 Then
            PSqlstr = "PRODUCT CATEGORY SELECTION"
        Else
            PSqlstr = ""
        End If
        discrip = "Select Detail Or Summary ASM Wise MSR"
        Sk_LoadCusparty(tempsql, 0, colHead, Col2, Width1, 1, cn_Acc, 0, "", PSqlstr, labels, 1, valarea, Col1, Width2, 2, cn_Acc, ValAsmRep, 1, dummy, CtrlName, Labelstr, 1, cn_Acc, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, discrip, "", "", False)
        ' A checked cbCheckReject after the dialog means the user backed out. In that case the
        ' final Else only closes the connection.
        If Not (SK_FrmCusparty.cbCheckReject.Checked) Then
            ' Row 0 is the header. Each ASM row whose tick column holds 1 adds its name from
            ' column 2 to a quoted, comma-separated list for an SQL In clause, with embedded
            ' single quotes doubled. For example, ticked names A and O'B become 'A','O''B'. With
            ' nothing ticked the list stays empty and no ASM filter is applied.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If specifiedby = "" Then
                        specifiedby = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        specifiedby = specifiedby & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If
                End If
            Next
            ' Option rows 1 and 2 of MSHFlexGrid2 set AmtEtg to 1 or 2. Row 2 is tested last, so
            ' if both cells read true, 2 wins. If neither is set, AmtEtg stays 0 and neither grid
            ' layout below is built.
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) Then
                AmtEtg = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) Then
                AmtEtg = 2
            End If
            ' MSRFlag picks which money figure feeds the report: 1 uses the query's Amt (quantity
            ' times rate) and 0 uses the stored Amount.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                MSRFlag = 1
            Else
                MSRFlag = 0
            End If

            ' The second dialog runs only when category data exists and the category option was
            ' ticked. It covers four category levels, and each level's query returns the number of
            ' its parent level alongside its own name and number.
            If Val(recRange) > 0 And SK_FrmCusparty.Check1.Checked Then
                tempsql = "Select Sname,Sno From ProdLevel1 Order By Sname"
                colHead = "CATEGORY-LEVEL1,NO"
                Col2 = "3000,1"
                Width1 = "1,1"
                labels = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname 2=1"
                valarea = "CATEGORY-LEVEL2,NO,Level1no"
                Col1 = "3000,1,1"
                Width2 = "1,1,1"
                ValAsmRep = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname 2=1"
                dummy = "CATEGORY-LEVEL3,NO,Level2no"
                CtrlName = "3000,1,1"
                Labelstr = "1,1,1"
                fields = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname 2=1"
                dsumm = "CATEGORY-LEVEL4,NO,Level3no"
                Col3 = "3000,1,1"
                Width3 = "1,1,1"
                Sk_LoadCusparty(tempsql, 0, colHead, Col2, Width1, 1, cn_Acc, 0, "", "GROUP BY PRODUCT CATEGORY", labels, 0, valarea, Col1, Width2, 1, cn_Acc, ValAsmRep, 0, dummy, CtrlName, Labelstr, 1, cn_Acc, fields, 0, dsumm, Col3, Width3, 1, cn_Acc, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
                ' Cancelling this second dialog, or getting back a first list with only its header
                ' row, ends the report before anything is shown.
                If SK_FrmCusparty.cbCheckReject.Checked Then
                    cn_Acc.Close()
                    Exit Sub
                End If
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    cn_Acc.Close()
                    Exit Sub
                End If
                ' PCatSelected only records whether any level-4 row in MSHFlexGrid4 is ticked; the
                ' value 5 is just a nonzero marker.
                PCatSelected = 0
                For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 1) = 1 Then
                        PCatSelected = 5
                        Exit For
                    End If
                Next
                ' If at least one level-4 row is ticked, only the ticked rows are taken; if none
                ' is ticked, every row is taken. Column 3 goes through Val, so pdct becomes a list
                ' of numbers such as 12,15 for the LevelProducts.Levelno In filter.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If PCatSelected = 0 Or SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 1) = 1 Then
                        If pdct = "" Then
                            pdct = Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3))
                        Else
                            pdct = pdct & "," & Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3))
                        End If
                    End If
                Next

                ' PMDWisegrp turns on category grouping. The category-ordered query, the category
                ' heading rows and the GROUP TOTAL rows all depend on it being 1.
                If SK_FrmCusparty.Check1.Checked Then
                    PMDWisegrp = 1
                Else
                    PMDWisegrp = 0
                End If
            End If
            ' The dialog is closed before the report form appears; every value needed from it has
            ' already been copied into locals.
            SK_FrmCusparty.Close()
            ' Label3 keeps its font family and size but becomes bold. The title shows each end of
            ' the period as a month and two-digit year.
            myform.Label3.Font = New System.Drawing.Font(myform1.Label3.Font.name.ToString, myform1.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "MSR WISE ASM TARGET DETAIL FROM : " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
            myform.Text = "||MSR WISE ASM TARGET DETAIL||"
            myform.Show()
            ' The summary layout puts names in column 0, then one column per month, then TOTAL.
            ' For a period from 15 January to 10 March, the grid gets Jan, Feb and Mar columns
            ' plus TOTAL: 5 columns in all, with TOTAL at index 4.
            If AmtEtg = 1 Then
                myform1.MSHFlexGrid1.Clear()
                myform1.MSHFlexGrid1.Rows = 2
                myform1.MSHFlexGrid1.set_Cols(1)
                myform1.MSHFlexGrid1.set_TextMatrix(0, 0, "ASM / MSR NAME")
                myform1.MSHFlexGrid1.set_ColWidth(0, 3500)
                myform1.MSHFlexGrid1.set_ColAlignment(0, 1)
                myform1.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                dtc = DateSerial(Year(cdt1), Month(cdt1), 1)
                dtn = cdt2
                ' There is one column per calendar month, stepping a month at a time from the
                ' first of cdt1's month, so every month up to cdt2 gets its column. Prvsmonth
                ' collects the same captions as a quoted, comma-separated list for the SQL month
                ' filter.
                While dtc <= dtn
                    ColHd = Format(dtc, "MMM yy")
                    ColIndex = myform1.MSHFlexGrid1.get_Cols()
                    myform1.MSHFlexGrid1.set_Cols(ColIndex + 1)
                    myform1.MSHFlexGrid1.set_TextMatrix(0, ColIndex, ColHd)
                    myform1.MSHFlexGrid1.set_ColWidth(ColIndex, 1500)
                    myform1.MSHFlexGrid1.set_ColAlignment(ColIndex, 7)
                    myform1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndex, 1)
                    ' The record loop's month lookup compares against this header caption, not the
                    ' cell text.
                    myform1.MSHFlexGrid1.set_ColHeaderCaption(0, ColIndex, ColHd)
                    If Prvsmonth = "" Then
                        Prvsmonth = "'" & ColHd & "'"
                    Else
                        Prvsmonth = Prvsmonth & ",'" & ColHd & "'"
                    End If
                    dtc = DateAdd("m", 1, dtc)
                End While
                ' TOTAL is added after the month loop, so its index is always Cols - 1, and the
                ' record loop relies on that position.
                ColIndex = myform1.MSHFlexGrid1.get_Cols()
                myform1.MSHFlexGrid1.set_Cols(ColIndex + 1)
                myform1.MSHFlexGrid1.set_TextMatrix(0, ColIndex, "TOTAL")
                myform1.MSHFlexGrid1.set_ColWidth(ColIndex, 1700)
                myform1.MSHFlexGrid1.set_ColAlignment(ColIndex, 7)
                myform1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndex, 1)

            ElseIf AmtEtg = 2 Then
                myform1.MSHFlexGrid1.Clear()
                myform1.MSHFlexGrid1.Rows = 2
                myform1.MSHFlexGrid1.set_Cols(1)
                myform1.MSHFlexGrid1.set_TextMatrix(0, 0, "M.S.R/PRODUCT NAME")
                myform1.MSHFlexGrid1.set_ColWidth(0, 3500)
                myform1.MSHFlexGrid1.set_ColAlignment(0, 1)
                myform1.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                dtc = DateSerial(Year(cdt1), Month(cdt1), 1)
                dtn = cdt2
                While dtc <= dtn
                    ColHd = Format(dtc, "MMM yy")
                    ColIndex = myform1.MSHFlexGrid1.get_Cols()
                    myform1.MSHFlexGrid1.set_Cols(ColIndex + 2)
                    myform1.MSHFlexGrid1.set_TextMatrix(0, ColIndex, ColHd & "-TGT(Q)")
                    myform1.MSHFlexGrid1.set_ColWidth(ColIndex, 1700)
                    myform1.MSHFlexGrid1.set_ColAlignment(ColIndex, 7)
                    myform1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndex, 1)
                    myform1.MSHFlexGrid1.set_ColHeaderCaption(0, ColIndex, ColHd)
                    ' Total rows find the money columns by the AMT text on row 0. Renaming that
                    ' caption would drop those columns from the GROUP, M.S.R, A.S.M and GRAND
                    ' totals.
                    myform1.MSHFlexGrid1.set_TextMatrix(0, ColIndex + 1, "AMT")
                    myform1.MSHFlexGrid1.set_ColWidth(ColIndex + 1, 1700)
                    myform1.MSHFlexGrid1.set_ColAlignment(ColIndex + 1, 7)
                    myform1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndex + 1, 1)
                    myform1.MSHFlexGrid1.set_ColHeaderCaption(0, ColIndex + 1, ColHd)
                    If Prvsmonth = "" Then
                        Prvsmonth = "'" & ColHd & "'"
                    Else
                        Prvsmonth = Prvsmonth & ",'" & ColHd & "'"
                    End If
                    dtc = DateAdd("m", 1, dtc)
                End While
                ColIndex = myform1.MSHFlexGrid1.get_Cols()
                myform1.MSHFlexGrid1.set_Cols(ColIndex + 2)
                myform1.MSHFlexGrid1.set_TextMatrix(0, ColIndex, "TOTAL-TGT(Q)")
                myform1.MSHFlexGrid1.set_ColWidth(ColIndex, 1700)
                myform1.MSHFlexGrid1.set_ColAlignment(ColIndex, 7)
                myform1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndex, 1)
                myform1.MSHFlexGrid1.set_TextMatrix(0, ColIndex + 1, "AMT")
                myform1.MSHFlexGrid1.set_ColWidth(ColIndex + 1, 1700)
                myform1.MSHFlexGrid1.set_ColAlignment(ColIndex + 1, 7)
                myform1.MSHFlexGrid1.set_ColAlignmentFixed(ColIndex + 1, 1)
            End If

            ' All four accumulators are sized so that index i matches grid column i, from 0 to
            ' Cols-1. RowTotamt gathers the current MSR, ASMTotAmt the current ASM, colTotAmt the
            ' whole report, and ar_targetAmt the current category group.
            TotCols = myform1.MSHFlexGrid1.get_Cols() - 1
            ReDim RowTotamt(TotCols)
            ReDim ASMTotAmt(TotCols)
            ReDim colTotAmt(TotCols)
            ReDim ar_targetAmt(TotCols)

            ' The month filter reuses the month captions built above and compares them in SQL
            ' against the formatted target month, so only months shown as columns are fetched.
            allstring = "Format(target.targetmonth,'MMM yy') In (" & Prvsmonth & ")"
            If LTrim(RTrim(specifiedby)) <> "" Then
                allstring = allstring & " And asm.asmname In (" & specifiedby & ")"
            End If
            ' When a category list exists, the query adds the LevelProducts and ProdLevel4 joins
            ' and returns PCategory. With grouping on, it orders by category before product so
            ' that each category's rows arrive together; otherwise it orders by product only.
            If LTrim(RTrim(pdct)) <> "" Then
                If PMDWisegrp = 1 Then
                    rsobj.Open("SELECT asm.asmname As ASM,msr.msrname As MSR, district.districtname As HQR, product.pname As Product, Sum(targetdetail.quantity) AS Qty, Sum(targetdetail.quantity * Targetdetail.rate) AS Amt, Sum(targetdetail.Amount) AS Amount, Format(target.targetmonth,'MMM YY') As SMonth,ProdLevel4.Sname As PCategory  FROM ((((((target INNER JOIN targetdetail ON target.targetno = targetdetail.targetno) INNER JOIN product ON targetdetail.pno = product.pno1) LEFT JOIN district ON target.districtno = district.districtno) LEFT JOIN msr ON target.msrno = msr.msrno) LEFT JOIN asm ON msr.asmno = asm.asmno) LEFT JOIN LevelProducts On Product.Pno1 = LevelProducts.Pno1) LEFT JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno  Where " & allstring & " And LevelProducts.Levelno In (" & pdct & ") GROUP BY ProdLevel4.Sname,asm.asmname,msr.msrname, district.districtname, product.pname, target.targetmonth Order BY asm.asmname,Msr.msrname,ProdLevel4.Sname,Product.Pname,target.targetmonth", cn_Acc, ADODB.CursorTypeEnum.adOpenStatic)
                Else
                    rsobj.Open("SELECT asm.asmname As ASM,msr.msrname As MSR, district.districtname As HQR, product.pname As Product, Sum(targetdetail.quantity) AS Qty, Sum(targetdetail.quantity * Targetdetail.rate) AS Amt, Sum(targetdetail.Amount) AS Amount, Format(target.targetmonth,'MMM YY') As SMonth,ProdLevel4.Sname As PCategory  FROM ((((((target INNER JOIN targetdetail ON target.targetno = targetdetail.targetno) INNER JOIN product ON targetdetail.pno = product.pno1) LEFT JOIN district ON target.districtno = district.districtno) LEFT JOIN msr ON target.msrno = msr.msrno) LEFT JOIN asm ON msr.asmno = asm.asmno) LEFT JOIN LevelProducts On Product.Pno1 = LevelProducts.Pno1) LEFT JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno  Where " & allstring & " And LevelProducts.Levelno In (" & pdct & ") GROUP BY ProdLevel4.Sname,asm.asmname,msr.msrname, district.districtname, product.pname, target.targetmonth Order BY asm.asmname,Msr.msrname,Product.Pname,target.targetmonth", cn_Acc, ADODB.CursorTypeEnum.adOpenStatic)
                End If
            Else
                ' Without a category list there is no PCategory field, and the loop never reads it
                ' because PMDWisegrp stays 0. Each row is one ASM, MSR, district, product and
                ' month, with summed quantity, quantity times rate, and stored amount.
                rsobj.Open("SELECT asm.asmname As ASM,msr.msrname As MSR, district.districtname As HQR, product.pname As Product, Sum(targetdetail.quantity) AS Qty, Sum(targetdetail.quantity * Targetdetail.rate) AS Amt, Sum(targetdetail.Amount) AS Amount, Format(target.targetmonth,'MMM YY') As SMonth  FROM ((((target INNER JOIN targetdetail ON target.targetno = targetdetail.targetno) INNER JOIN product ON targetdetail.pno = product.pno1) LEFT JOIN district ON target.districtno = district.districtno) LEFT JOIN msr ON target.msrno = msr.msrno) LEFT JOIN asm ON msr.asmno = asm.asmno  Where " & allstring & " GROUP BY asm.asmname,msr.msrname, district.districtname, product.pname, target.targetmonth Order BY asm.asmname,Msr.msrname,Product.Pname,target.targetmonth", cn_Acc, ADODB.CursorTypeEnum.adOpenStatic)
            End If

            ' With zero rows, the grid keeps only its headed, empty layout.
            Resultcount = rsobj.RecordCount

            If Resultcount > 0 Then
                ' The single pass relies on the ORDER BY. A change in ASM, then MSR, then
                ' category, then product each closes the previous block's totals before a heading
                ' row opens the next block. GRowno always ends up pointing at the row that
                ' receives the current record's values.
                While Not (rsobj.EOF)
                    If Not IsDBNull(rsobj.Fields("ASM").Value) Then
                        selasm = rsobj.Fields("ASM").Value
                    Else
                        selasm = ""
                    End If
                    ' On the first record prevasm is still empty, so a named ASM opens the first
                    ' heading. A null ASM is read as an empty string, so it opens a heading only
                    ' when the preceding ASM had a name.
                    If selasm <> prevasm Then
                        ' Before the new ASM heading, any still-open group, MSR and ASM totals of
                        ' the previous ASM are written in that order. Each is written only when
                        ' its block held more than one row.
                        If GrpCount > 1 And PMDWisegrp = 1 Then
                            GRowno = myform1.MSHFlexGrid1.Rows
                            myform1.MSHFlexGrid1.Rows = GRowno + 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "GROUP TOTAL")
                            For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(ar_targetAmt(i)), "########0.00"))
                                End If
                            Next
                            GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(ar_targetAmt(GrptotCol)), "########0.00"))
                            If Val(AmtEtg) > 0 Then
                                For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                    If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                        ' The AMT cells of a GROUP TOTAL row are then rounded to
                                        ' whole units with Math.Round, which rounds halves to
                                        ' even: 1234.5 becomes 1234 and 1235.5 becomes 1236.
                                        myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Math.Round(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, i))))
                                    End If
                                Next
                            End If
                        End If
                        If ProdCount > 1 And AmtEtg = 2 Then
                            GRowno = myform1.MSHFlexGrid1.Rows
                            myform1.MSHFlexGrid1.Rows = GRowno + 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "M.S.R TOTAL")
                            For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                If AmtEtg = 1 Then
                                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(RowTotamt(i)), "########0.00"))
                                Else
                                    If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                        myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(RowTotamt(i)), "########0.00"))
                                    End If
                                End If
                            Next
                            GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(RowTotamt(GrptotCol)), "########0.00"))
                        End If
                        ' MSRCount counts the blocks opened under this ASM: MSR headings, plus
                        ' category headings when grouping. The A.S.M TOTAL appears only when the
                        ' ASM has more than one such block.
                        If MSRCount > 1 Then
                            GRowno = myform1.MSHFlexGrid1.Rows
                            myform1.MSHFlexGrid1.Rows = GRowno + 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "A.S.M TOTAL")
                            For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                If AmtEtg = 1 Then
                                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(ASMTotAmt(i)), "########0.00"))
                                Else
                                    If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                        myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(ASMTotAmt(i)), "########0.00"))
                                    End If
                                End If
                            Next
                            GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(ASMTotAmt(GrptotCol)), "########0.00"))
                        End If
                        ' This is the row arithmetic for the heading. On the first ASM, MSRCount
                        ' is 0 and GRowno is still 0, so Rows drops to 1 and then returns to 2,
                        ' placing the heading in row 1, the blank row left by the layout step.
                        ' Later, GRowno takes the current row count, so one blank spacer row is
                        ' added before the heading.
                        If MSRCount > 0 Then
                            GRowno = myform1.MSHFlexGrid1.Rows
                        End If
                        myform1.MSHFlexGrid1.Rows = GRowno + 1
                        GRowno = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = GRowno + 1
                        myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, selasm)
                        ' CellBackColor paints the cell at the current Row and Col, which is why
                        ' both are set first.
                        myform1.MSHFlexGrid1.Row = GRowno
                        myform1.MSHFlexGrid1.Col = 0
                        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' For a new ASM, all per-ASM counters and the ASM, MSR and group
                        ' accumulators are zeroed. colTotAmt is left untouched because it carries
                        ' the grand total.
                        MSRCount = 0
                        ASMCntvalue = ASMCntvalue + 1
                        ProdCount = 0
                        GrpCount = 0
                        For i = LBound(ASMTotAmt) To UBound(ASMTotAmt)
                            ASMTotAmt(i) = 0
                            RowTotamt(i) = 0
                            ar_targetAmt(i) = 0
                        Next
                    End If
                    If Not IsDBNull(rsobj.Fields("ASM").Value) Then
                        prevasm = rsobj.Fields("ASM").Value
                    Else
                        prevasm = ""
                    End If
                    If Not IsDBNull(rsobj.Fields("MSR").Value) Then
                        selmsr = rsobj.Fields("MSR").Value
                    Else
                        selmsr = ""
                    End If
                    ' When the MSR changes, the previous MSR's open group total and MSR total are
                    ' written first. The MSR heading row is bold, and in summary mode without
                    ' grouping that row also receives the MSR's monthly values.
                    If selmsr <> prevmsr Then
                        If GrpCount > 1 And PMDWisegrp = 1 Then
                            GRowno = myform1.MSHFlexGrid1.Rows
                            myform1.MSHFlexGrid1.Rows = GRowno + 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "GROUP TOTAL")
                            For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(ar_targetAmt(i)), "########0.00"))
                                End If
                            Next
                            GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(ar_targetAmt(GrptotCol)), "########0.00"))
                            If Val(AmtEtg) > 0 Then
                                For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                    If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                        myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Math.Round(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, i))))
                                    End If
                                Next
                            End If
                        End If
                        ' In summary mode with grouping, ProdCount counts categories, so an M.S.R
                        ' TOTAL follows any MSR that had more than one category.
                        If ProdCount > 1 And AmtEtg = 2 Or ProdCount > 1 And PMDWisegrp = 1 Then
                            GRowno = myform1.MSHFlexGrid1.Rows
                            myform1.MSHFlexGrid1.Rows = GRowno + 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "M.S.R TOTAL")
                            For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                If AmtEtg = 1 Then
                                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(RowTotamt(i)), "########0.00"))
                                Else
                                    If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                        myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(RowTotamt(i)), "########0.00"))
                                    End If
                                End If
                            Next
                            GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(RowTotamt(GrptotCol)), "########0.00"))
                        End If
                        GRowno = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = GRowno + 1
                        myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, selmsr)
                        If AmtEtg = 2 Or PMDWisegrp = 1 Then
                            myform1.MSHFlexGrid1.Row = GRowno
                        End If
                        myform1.MSHFlexGrid1.Col = 0
                        myform1.MSHFlexGrid1.CellFontBold = True
                        MSRCount = MSRCount + 1
                        ProdCount = 0
                        GrpCount = 0
                        ' Only the MSR and group accumulators are reset here; ASMTotAmt keeps
                        ' building until the ASM changes.
                        For i = LBound(RowTotamt) To UBound(RowTotamt)
                            RowTotamt(i) = 0
                            ar_targetAmt(i) = 0
                        Next
                    End If

                    If Not IsDBNull(rsobj.Fields("MSR").Value) Then
                        prevmsr = rsobj.Fields("MSR").Value
                    Else
                        prevmsr = ""
                    End If
                    If PMDWisegrp = 1 Then
                        ' PCategory is read only when grouping is on, which is also the only case
                        ' where the query includes that field.
                        PCategory = rsobj.Fields("PCategory").Value
                        ' When the category changes, the previous group's total is closed if it
                        ' held more than one product, and then a bold category row is added. In
                        ' summary mode that category row receives the values, and ProdCount counts
                        ' it for the M.S.R TOTAL test.
                        If PCategory <> latestPCategory Then
                            If GrpCount > 1 Then
                                GRowno = myform1.MSHFlexGrid1.Rows
                                myform1.MSHFlexGrid1.Rows = GRowno + 1
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "GROUP TOTAL")
                                For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                    If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                        myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(ar_targetAmt(i)), "########0.00"))
                                    End If
                                Next
                                GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(ar_targetAmt(GrptotCol)), "########0.00"))
                                If Val(AmtEtg) > 0 Then
                                    For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                        If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Math.Round(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, i))))
                                        End If
                                    Next
                                End If
                            End If

                            GRowno = myform1.MSHFlexGrid1.Rows
                            myform1.MSHFlexGrid1.Rows = GRowno + 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, PCategory)
                            If AmtEtg = 2 Then
                                myform1.MSHFlexGrid1.Row = GRowno
                            End If
                            myform1.MSHFlexGrid1.Col = 0
                            myform1.MSHFlexGrid1.CellFontBold = True
                            GrpCount = 0
                            ' Counting the category in MSRCount makes the A.S.M TOTAL appear even
                            ' for a single MSR with several categories.
                            MSRCount = MSRCount + 1
                            ' Clearing the last product name forces a fresh product row in the new
                            ' category, even when its first product has the same name as the last
                            ' product of the previous category.
                            latestProduct = ""
                            totlasproductrow = ""
                            For i = LBound(ASMTotAmt) To UBound(ASMTotAmt)
                                ar_targetAmt(i) = 0
                            Next
                            If AmtEtg = 1 Then
                                ProdCount = ProdCount + 1
                            End If
                        End If
                        latestPCategory = rsobj.Fields("PCategory").Value
                    End If
                    ' In detail mode only, each new product name gets its own row, pre-filled with
                    ' 0 in quantity columns and 0.00 in AMT columns, and that row receives the
                    ' values. GrpCount (with grouping) or ProdCount (without) counts these rows to
                    ' decide whether a GROUP TOTAL or an M.S.R TOTAL is needed.
                    If AmtEtg = 2 Then
                        latestProduct = rsobj.Fields("Product").Value
                        If latestProduct <> totlasproductrow Then
                            GRowno = myform1.MSHFlexGrid1.Rows
                            myform1.MSHFlexGrid1.Rows = GRowno + 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, latestProduct)
                            For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                                If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, "0.00")
                                Else
                                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, 0)
                                End If
                            Next

                            If PMDWisegrp = 1 Then
                                GrpCount = GrpCount + 1
                            Else
                                ProdCount = ProdCount + 1
                            End If
                        End If
                        totlasproductrow = rsobj.Fields("Product").Value
                    End If
                    ' This finds the grid column for the record's month. The upper bound Cols -
                    ' Sval keeps the search off the total columns: it stops at 3 in the 5-column
                    ' summary example and at 6 in the 9-column detail example. Captions are
                    ' trimmed and upper-cased before comparing, so the case difference between MMM
                    ' YY and MMM yy does not matter. In detail mode the first match is the
                    ' quantity column of the pair.
                    MonthStr = rsobj.Fields("Smonth").Value
                    If AmtEtg = 1 Then
                        Sval = 2
                    Else
                        Sval = 3
                    End If
                    For i = 1 To myform1.MSHFlexGrid1.get_Cols() - Val(Sval)
                        mToCol = CStr(myform1.MSHFlexGrid1.get_ColHeaderCaption(0, i))
                        If UCase(LTrim(RTrim(MonthStr))) = UCase(LTrim(RTrim(mToCol))) Then
                            RespRow = i
                            Exit For
                        End If
                    Next
                    If Not IsDBNull(rsobj.Fields("Qty").Value) Then
                        qty = rsobj.Fields("Qty").Value
                    Else
                        qty = 0
                    End If
                    If Not IsDBNull(rsobj.Fields("Amt").Value) Then
                        ' Money values go through Format with two decimals before being stored as
                        ' Double, which rounds each record's figure, for example 10.456 to 10.46.
                        Rate = Format(rsobj.Fields("Amt").Value, "########0.00")
                    Else
                        Rate = 0
                    End If
                    If Not IsDBNull(rsobj.Fields("Amount").Value) Then
                        Amount = Format(rsobj.Fields("Amount").Value, "########0.00")
                    Else
                        Amount = 0
                    End If
                    If MSRFlag = 1 Then
                        tote = Rate
                    Else
                        tote = Amount
                    End If
                    ' Quantities are counted in whole units. A fraction between 0 and 1 counts as
                    ' 1, and anything else is truncated toward zero, so 0.4 becomes 1, 2.7 becomes
                    ' 2 and -0.5 becomes 0.
                    If Val(qty) > 0 And Val(qty) < 1 Then
                        qty = 1
                    Else
                        qty = Fix(Val(qty))
                    End If
                    ' RespRow holds a column index here. The record's value is added to the
                    ' receiving row's month cell and total cell, and to the same columns of all
                    ' four accumulators, so every subtotal level stays in step.
                    If RespRow > 0 Then
                        If AmtEtg = 1 Then
                            ' Each sum is formatted with up to four decimals and then read back
                            ' with Val, which caps precision at four places and drops the text
                            ' form. For example, 100 plus 25.5 gives 125.5, and a sum of 125 stays
                            ' 125.
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, RespRow, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, RespRow)) + Val(tote))
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, RespRow, Format(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, RespRow)), "########0.0###"))
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, RespRow, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, RespRow)))

                            RowTotamt(RespRow) = Val(RowTotamt(RespRow)) + Val(tote)
                            RowTotamt(RespRow) = Format(Val(RowTotamt(RespRow)), "########0.0###")
                            RowTotamt(RespRow) = Val(RowTotamt(RespRow))

                            ASMTotAmt(RespRow) = Val(ASMTotAmt(RespRow)) + Val(tote)
                            ASMTotAmt(RespRow) = Format(Val(ASMTotAmt(RespRow)), "########0.0###")
                            ASMTotAmt(RespRow) = Val(ASMTotAmt(RespRow))

                            colTotAmt(RespRow) = Val(colTotAmt(RespRow)) + Val(tote)
                            colTotAmt(RespRow) = Format(Val(colTotAmt(RespRow)), "########0.0###")
                            colTotAmt(RespRow) = Val(colTotAmt(RespRow))

                            ar_targetAmt(RespRow) = Val(ar_targetAmt(RespRow)) + Val(tote)
                            ar_targetAmt(RespRow) = Format(Val(ar_targetAmt(RespRow)), "########0.0###")
                            ar_targetAmt(RespRow) = Val(ar_targetAmt(RespRow))

                            ' In summary mode the row total goes in the last column, TOTAL.
                            GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, GrptotCol)) + Val(tote))
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, GrptotCol)), "########0.0###"))
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, GrptotCol)))

                            RowTotamt(GrptotCol) = Val(RowTotamt(GrptotCol)) + Val(tote)
                            RowTotamt(GrptotCol) = Format(Val(RowTotamt(GrptotCol)), "########0.0###")
                            RowTotamt(GrptotCol) = Val(RowTotamt(GrptotCol))

                            ASMTotAmt(GrptotCol) = Val(ASMTotAmt(GrptotCol)) + Val(tote)
                            ASMTotAmt(GrptotCol) = Format(Val(ASMTotAmt(GrptotCol)), "########0.0###")
                            ASMTotAmt(GrptotCol) = Val(ASMTotAmt(GrptotCol))

                            colTotAmt(GrptotCol) = Val(colTotAmt(GrptotCol)) + Val(tote)
                            colTotAmt(GrptotCol) = Format(Val(colTotAmt(GrptotCol)), "########0.0###")
                            colTotAmt(GrptotCol) = Val(colTotAmt(GrptotCol))

                            ar_targetAmt(GrptotCol) = Val(ar_targetAmt(GrptotCol)) + Val(tote)
                            ar_targetAmt(GrptotCol) = Format(Val(ar_targetAmt(GrptotCol)), "########0.0###")
                            ar_targetAmt(GrptotCol) = Val(ar_targetAmt(GrptotCol))
                        Else
                            ' Detail mode adds the whole-unit quantity to the month's quantity
                            ' column and the money value to the AMT column beside it, at RespRow +
                            ' 1. In the 9-column example, a February record updates columns 3 and
                            ' 4 and the totals at columns 7 and 8.
                            If AmtEtg = 2 Then
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, RespRow, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, RespRow)) + Val(qty))
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, RespRow, Format(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, RespRow)), "########0.0###"))
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, RespRow, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, RespRow)))

                                RowTotamt(RespRow) = Val(RowTotamt(RespRow)) + Val(qty)
                                RowTotamt(RespRow) = Format(Val(RowTotamt(RespRow)), "########0.0###")
                                RowTotamt(RespRow) = Val(RowTotamt(RespRow))

                                ASMTotAmt(RespRow) = Val(ASMTotAmt(RespRow)) + Val(qty)
                                ASMTotAmt(RespRow) = Format(Val(ASMTotAmt(RespRow)), "########0.0###")
                                ASMTotAmt(RespRow) = Val(ASMTotAmt(RespRow))

                                colTotAmt(RespRow) = Val(colTotAmt(RespRow)) + Val(qty)
                                colTotAmt(RespRow) = Format(Val(colTotAmt(RespRow)), "########0.0###")
                                colTotAmt(RespRow) = Val(colTotAmt(RespRow))

                                ar_targetAmt(RespRow) = Val(ar_targetAmt(RespRow)) + Val(qty)
                                ar_targetAmt(RespRow) = Format(Val(ar_targetAmt(RespRow)), "########0.0###")
                                ar_targetAmt(RespRow) = Val(ar_targetAmt(RespRow))

                                ' AMT cells are kept as two-decimal text, and the AMT accumulators
                                ' as formatted text, without the Val step. The total rows pass
                                ' these values through Val when writing them.
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, RespRow + 1, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, RespRow + 1)) + Val(tote))
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, RespRow + 1, Format(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, RespRow + 1)), "########0.00"))

                                RowTotamt(RespRow + 1) = Val(RowTotamt(RespRow + 1)) + Val(tote)
                                RowTotamt(RespRow + 1) = Format(Val(RowTotamt(RespRow + 1)), "########0.0###")

                                ASMTotAmt(RespRow + 1) = Val(ASMTotAmt(RespRow + 1)) + Val(tote)
                                ASMTotAmt(RespRow + 1) = Format(Val(ASMTotAmt(RespRow + 1)), "########0.0###")

                                colTotAmt(RespRow + 1) = Val(colTotAmt(RespRow + 1)) + Val(tote)
                                colTotAmt(RespRow + 1) = Format(Val(colTotAmt(RespRow + 1)), "########0.0###")

                                ar_targetAmt(RespRow + 1) = Val(ar_targetAmt(RespRow + 1)) + Val(tote)
                                ar_targetAmt(RespRow + 1) = Format(Val(ar_targetAmt(RespRow + 1)), "########0.0###")

                                ' Cols - 2 is the TOTAL-TGT(Q) column and Cols - 1 is its AMT
                                ' column.
                                GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 2
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, GrptotCol)) + Val(qty))
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, GrptotCol)), "########0.0###"))
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, GrptotCol)))

                                RowTotamt(GrptotCol) = Val(RowTotamt(GrptotCol)) + Val(qty)
                                RowTotamt(GrptotCol) = Format(Val(RowTotamt(GrptotCol)), "########0.0###")
                                RowTotamt(GrptotCol) = Val(RowTotamt(GrptotCol))

                                ASMTotAmt(GrptotCol) = Val(ASMTotAmt(GrptotCol)) + Val(qty)
                                ASMTotAmt(GrptotCol) = Format(Val(ASMTotAmt(GrptotCol)), "########0.0###")
                                ASMTotAmt(GrptotCol) = Val(ASMTotAmt(GrptotCol))

                                colTotAmt(GrptotCol) = Val(colTotAmt(GrptotCol)) + Val(qty)
                                colTotAmt(GrptotCol) = Format(Val(colTotAmt(GrptotCol)), "########0.0###")
                                colTotAmt(GrptotCol) = Val(colTotAmt(GrptotCol))

                                ar_targetAmt(GrptotCol) = Val(ar_targetAmt(GrptotCol)) + Val(qty)
                                ar_targetAmt(GrptotCol) = Format(Val(ar_targetAmt(GrptotCol)), "########0.0###")
                                ar_targetAmt(GrptotCol) = Val(ar_targetAmt(GrptotCol))

                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol + 1, Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, GrptotCol + 1)) + Val(tote))
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol + 1, Format(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, GrptotCol + 1)), "########0.00"))

                                RowTotamt(GrptotCol + 1) = Val(RowTotamt(GrptotCol + 1)) + Val(tote)
                                RowTotamt(GrptotCol + 1) = Format(Val(RowTotamt(GrptotCol + 1)), "########0.0###")

                                ASMTotAmt(GrptotCol + 1) = Val(ASMTotAmt(GrptotCol + 1)) + Val(tote)
                                ASMTotAmt(GrptotCol + 1) = Format(Val(ASMTotAmt(GrptotCol + 1)), "########0.0###")

                                colTotAmt(GrptotCol + 1) = Val(colTotAmt(GrptotCol + 1)) + Val(tote)
                                colTotAmt(GrptotCol + 1) = Format(Val(colTotAmt(GrptotCol + 1)), "########0.0###")

                                ar_targetAmt(GrptotCol + 1) = Val(ar_targetAmt(GrptotCol + 1)) + Val(tote)
                                ar_targetAmt(GrptotCol + 1) = Format(Val(ar_targetAmt(GrptotCol + 1)), "########0.0###")
                            End If
                        End If
                    End If
                    rsobj.MoveNext()
                End While
                ' After the last record no break occurs, so the final group, MSR and ASM totals
                ' are written here under the same conditions used inside the loop.
                If GrpCount > 1 And PMDWisegrp = 1 Then
                    GRowno = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = GRowno + 1
                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "GROUP TOTAL")
                    For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                        If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(ar_targetAmt(i)), "########0.00"))
                        End If
                    Next
                    GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(ar_targetAmt(GrptotCol)), "########0.00"))
                    If Val(AmtEtg) > 0 Then
                        For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                            If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Math.Round(Val(myform1.MSHFlexGrid1.get_TextMatrix(GRowno, i))))
                            End If
                        Next
                    End If
                End If
                If ProdCount > 1 And AmtEtg = 2 Then
                    GRowno = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = GRowno + 1
                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "M.S.R TOTAL")
                    For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                        If AmtEtg = 1 Then
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(RowTotamt(i)), "########0.00"))
                        Else
                            If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(RowTotamt(i)), "########0.00"))
                            End If
                        End If
                    Next
                    GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(RowTotamt(GrptotCol)), "########0.00"))
                End If

                If MSRCount > 1 Then
                    GRowno = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = GRowno + 1
                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "A.S.M TOTAL")
                    For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                        If AmtEtg = 1 Then
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(ASMTotAmt(i)), "########0.00"))
                        Else
                            If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(ASMTotAmt(i)), "########0.00"))
                            End If
                        End If
                    Next
                    GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(ASMTotAmt(GrptotCol)), "########0.00"))
                End If
                ' A GRAND TOTAL, preceded by one blank row, is added only when more than one ASM
                ' heading was opened. It reads colTotAmt, which no break ever resets.
                If ASMCntvalue > 1 Then
                    GRowno = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = GRowno + 1
                    GRowno = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = GRowno + 1
                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, 0, "GRAND TOTAL")
                    For i = 1 To myform1.MSHFlexGrid1.get_Cols() - 1
                        If AmtEtg = 1 Then
                            myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(colTotAmt(i)), "########0.00"))
                        Else
                            If myform1.MSHFlexGrid1.get_TextMatrix(0, i) = "AMT" Then
                                myform1.MSHFlexGrid1.set_TextMatrix(GRowno, i, Format(Val(colTotAmt(i)), "########0.00"))
                            End If
                        End If
                    Next
                    GrptotCol = myform1.MSHFlexGrid1.get_Cols() - 1
                    myform1.MSHFlexGrid1.set_TextMatrix(GRowno, GrptotCol, Format(Val(colTotAmt(GrptotCol)), "########0.00"))
                End If
            End If
            ' The connection is closed before the final layout steps, which only touch the grid.
            cn_Acc.Close()
            ' One trailing empty row is added, row 0 is fixed as the header, and the current cell
            ' moves to the top-left data cell.
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
            myform1.MSHFlexGrid1.FixedRows = 1
            myform1.MSHFlexGrid1.Row = 1
            myform1.MSHFlexGrid1.Col = 0
            ' The run is logged with the form title and at most the first 200 characters of the
            ' Label3 caption.
            WriteUserlog(myform1.Text, Mid(myform1.Label3.Text, 1, 200), constring, LoginOperator)
            ' This clears only the local reference; the form was already shown through myform.
            myform1 = Nothing
        Else
            ' The user cancelled at the first dialog, so nothing is drawn and only the connection
            ' is closed.
            cn_Acc.Close()
        End If
    End Sub
End Class
