' Builds a detailed report of one sales executive's sales, transfer-outs and receipts into the
' grid of a caller-supplied form. The method opens an ADODB connection and settles the date range
' from the company year, the arguments or a date dialog. It then shows the SK_FrmCusparty
' selection form and reads the chosen MSR, product codes and sections from its grids. Each query
' that follows fills a titled block of grid rows ending in a Total row. The shared counter setrow,
' kept one behind the grid's Rows count, carries the write position from block to block, and the
' selection form has to be read before it is closed.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' myform is late bound under Option Strict Off, so any object passed in must expose Text,
    ''' Label3 and MSHFlexGrid1 with the members used below. constring opens the one connection that
    ''' every query shares. UseReportDateUniv decides whether an empty range falls back to the
    ''' company's year or goes straight to the date dialog.
    ''' </summary>
    Public Sub SalesExeSalesExpenseDetail_g21062019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim mssql As String
        Dim wsql As String
        Dim ssql, oldmainarea As String
        Dim mfindfield1, mfindfield2, mfindfield3, mfindfield4 As String
        Dim mfindfieldtype1, mfindfieldtype2, mfindfieldtype3, mfindfieldtype4 As String
        Dim mfindfieldwidth1, mfindfieldwidth2, mfindfieldwidth3, mfindfieldwidth4 As String
        Dim mfindfieldmul1, mfindfieldmul2, mfindfieldmul3, mfindfieldmul4 As String
        Dim mIncr, Mcond, scanfield, Mlog, nextCaption, ShowInNewPage As String
        Dim curval, mpcode, cond(4) As String
        Dim cdt1str, cdt2str As String
        Dim row, Col, msrcol, cntnew, cnt As Integer
        Dim MSRNumberArr As String
        Dim checked, grandcnt As Integer
        ' With this in force, a statement that fails is skipped and the next one runs. A query
        ' that cannot open leaves its recordset closed, and the State = 1 tests before each block
        ' then pass over that section instead of reading it.
        On Error Resume Next
        Dim RsCompany As ADODB.Recordset
        Dim Db As ADODB.Connection
        Dim RsTemp As ADODB.Recordset
        Dim RsRcpt As ADODB.Recordset
        Dim MainRs As ADODB.Recordset

        Dim Rssale, RsMaxSale, rsamc As ADODB.Recordset
        Dim RsAmcSale, RsNewSale, rsmainparty, rsppsubp As ADODB.Recordset
        Dim rsmain As ADODB.Recordset
        Dim rsitem As ADODB.Recordset
        Dim rsamcitem As ADODB.Recordset
        Dim rsnewitem As ADODB.Recordset
        Dim RsTemp1, rsMoney As ADODB.Recordset
        Dim rsrcvd As ADODB.Recordset
        Dim rsMoneyparty As ADODB.Recordset

        Db = New ADODB.Connection '// Database Connection 

        Db.Open(constring)

        RsCompany = New ADODB.Recordset
        RsTemp = New ADODB.Recordset
        RsRcpt = New ADODB.Recordset
        MainRs = New ADODB.Recordset
        Rssale = New ADODB.Recordset
        rsitem = New ADODB.Recordset
        rsamcitem = New ADODB.Recordset
        rsnewitem = New ADODB.Recordset
        rsppsubp = New ADODB.Recordset
        RsTemp1 = New ADODB.Recordset

        rsmain = New ADODB.Recordset
        rsMoney = New ADODB.Recordset
        rsrcvd = New ADODB.Recordset
        rsmainparty = New ADODB.Recordset
        rsMoneyparty = New ADODB.Recordset

        RsAmcSale = New ADODB.Recordset
        RsNewSale = New ADODB.Recordset
        RsMaxSale = New ADODB.Recordset
        rsamc = New ADODB.Recordset

        Dim cdt1times, cdt2times As Date

        ' cdt1 and cdt2 hold the working range that the title and every query below read.
        cdt1 = cddt1 : cdt2 = cddt2

        Dim pcnt, Mcnt, TotalRow, mNameRange As Integer
        Dim MRange As String
        Dim MSRList, ppList As String

        ' A Date argument left unset equals CDate("12:00:00 AM"), the default Date value. IsDate
        ' is true for any Date, so the emptiness test rests on that midnight comparison. In this
        ' branch an empty range is taken from the company table's yearfrom and yearto.
        If UseReportDateUniv = False Then
            Dim RsCompany1 As ADODB.Recordset

            RsCompany1 = New ADODB.Recordset

            wsql = "SELECT yearfrom, yearto,prefix From company"
            RsCompany1.Open(wsql, Db, ADODB.CursorTypeEnum.adOpenStatic)

            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = RsCompany1("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RsCompany1("yearto").Value
                cdt1.AddDays(1)
                cdt2times = RsCompany1("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            RsCompany1.Close()

            ' A dialog result of 5 ends the report before anything is drawn, and the connection is
            ' closed first. In this branch the dialog runs whatever the dates are. In the other
            ' branch it runs only when a date is still empty.
            If Sk_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                Db.Close()
                Exit Sub
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then

                If Sk_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    Db.Close()
                    Exit Sub
                End If

            End If
        End If

        cdt1str = Format(cdt1, "MM/dd/yyyy")
        cdt2str = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2

        ' These arguments describe the selection form. mssql lists the two section choices that
        ' come back as rows 1 and 2 of its MSHFlexGrid1. MsrSQL supplies the MSR list (name,
        ' number) and ppsql the product list (name, pno1), each with column captions, widths in
        ' twips and flags.
        mssql = "|SL|Distribution,Transferout" 'Party Type
        wsql = "Select:"
        ssql = "3000"
        mfindfield1 = "1" : mfindfield2 = "" : mfindfield3 = ""

        mfindfieldtype1 = "1" : mfindfieldtype2 = "" : mfindfieldtype3 = "" : mfindfieldtype4 = ""

        mfindfieldwidth1 = "1000" : mfindfieldwidth2 = "3000" : mfindfieldwidth3 = "" : mfindfieldwidth4 = ""
        mfindfieldmul1 = "1" : mfindfieldmul2 = "1" : mfindfieldmul3 = "" : mfindfieldmul4 = ""
        Mcond = "Or" : Mlog = "/" : scanfield = "party.pname" : nextCaption = "MSR" : ShowInNewPage = ""
        Dim MsrSQL, Msrwidth, MsrMul, MsrFld, ppsql, ppwidth, ppMul, ppFld As String
        MsrSQL = "select msrname,msrno from msr order by msrname" : MsrFld = "MSR,CODE" : Msrwidth = "3000,1000" : MsrMul = "1,1"
        ppsql = "select product.pname,product.pno1 from product order by pname" : ppFld = "PRODUCT,PCODE" : ppwidth = "4000,1000" : ppMul = "1,1"
        Sk_LoadCusparty(mssql, 1, wsql, ssql, mfindfield1, 1, Db, 0, mfindfield2, "", MsrSQL, 0, MsrFld, Msrwidth, MsrMul, 2, Db, ppsql, 0, ppFld, ppwidth, ppMul, 1, Db, "", 0, ShowInNewPage, "", "", 0, , "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A ticked reject box means the user cancelled the selection, so the report stops and the
        ' connection is closed.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Db.Close()
            Exit Sub
        End If

        Dim rowloop, Prevrow, LastRow As Integer
        Dim WCurLine, Wdoubleline As String

        WCurLine = 1 : Wdoubleline = 2
        Prevrow = 0

        row = 0
        checked = 0
        Dim MSRNo, PcodeNo As Long
        MSRNo = 0
        PcodeNo = 0

        ' Column 1 holds 1 on ticked rows and column 3 holds the code. MSRNo is overwritten on
        ' each ticked row, so the last ticked MSR wins. For example, ticked rows with codes 4 and
        ' 9 leave MSRNo = 9.
        For row = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(row, 1) = 1 Then
                MSRNo = Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(row, 3))
                cnt = cnt + 1 : checked = checked + 1
            End If
        Next

        ' MSRNo stays 0 when no row is ticked, and also when the ticked row's code gives 0 through
        ' Val. Either way there is no executive to report on.
        If MSRNo = 0 Then
            MsgBox("No MSR Selected, So Exiting!!")
            Db.Close()
            Exit Sub
        End If

        ' ppList takes msr.pcode from the row whose msrno equals MSRNo, or 0 when there is none.
        ' Every query compares salespersonno against it.
        PcodeNo = MSRNo
        If rsppsubp.State = 1 Then rsppsubp.Close()
        ' Str puts a leading space before a positive number, and LTrim/RTrim strip it. MSRNo 9
        ' therefore gives "select * from msr where msrno = 9". The same trimming is used wherever
        ' a number is placed in SQL below.
        rsppsubp.Open("select * from msr where msrno = " & LTrim(RTrim(Str(MSRNo))), Db, ADODB.CursorTypeEnum.adOpenStatic)
        If rsppsubp.EOF = False Then
            ppList = rsppsubp.Fields("pcode").Value
        Else
            ppList = 0
        End If

        Dim cntsale, cntAmc As Integer
        ' Row 1 of the section grid switches on the three sale blocks (cntsale = 1). Row 2
        ' switches on the transfer-out block (cntAmc = 2). An unticked row leaves its flag at 0
        ' and its blocks are skipped.
        cntsale = 0 : cntAmc = 0 : cntNew = 0

        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            cntsale = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            cntAmc = 2
        End If

        checked = 0

        ' The product codes of ticked rows are joined with commas and pasted unquoted into "pno1
        ' in (...)". Ticked codes 12 and 15 give "12,15", so the codes must be numeric.
        For row = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(row, 1) = 1 Then
                If MSRNumberArr = "" Then
                    MSRNumberArr = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(row, 3)
                Else
                    MSRNumberArr = MSRNumberArr & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(row, 3)
                End If
                cnt = cnt + 1 : checked = checked + 1
            End If
        Next

        ' When no product is ticked, every row's code is taken. An untouched product list
        ' therefore means all products rather than none.
        If checked = 0 Then
            For row = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If MSRNumberArr = "" Then
                    MSRNumberArr = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(row, 3)
                Else
                    MSRNumberArr = MSRNumberArr & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(row, 3)
                End If
            Next
        End If

        ' All choices now sit in MSRNo, ppList, MSRNumberArr and the section flags, so the
        ' selection form can be closed before the report is built.
        SK_FrmCusparty.Close()

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)

        myform.Text = "Sales Exe. Wise Sales Vs. Expense Report (Detail)"
        ' The title shows the dates day first. The SQL below writes them month first on its own,
        ' so the display format can change without touching the queries.
        myform.Label3.Text = "Sales Exe. Wise Sales Vs. Expense Report (Detail)" & " From " & Format(cdt1, "dd/MM/yyyy") & " " & "To" & " " & Format(cdt2, "dd/MM/yyyy")
        wsql = "select * from company"
        ' The first row of this company recordset supplies the City column of every detail row in
        ' all blocks. City therefore repeats the same value on each line rather than varying by
        ' party.
        RsCompany.Open(wsql, Db, ADODB.CursorTypeEnum.adOpenStatic)
        Dim TotSalGross, totsal, totAmc, totnew, tototcharge, totAmcCharge, totncharge, Totallbs, GrandtotalBs, Totalamc As Double

        Dim setrow, UlCol, setcol As Integer
        setrow = 2
        setcol = 1
        TotSalGross = 0 : GrandtotalBs = 0 : totnew = 0 : totsal = 0 : totAmc = 0 : Totalamc = 0

        Dim ambsdatest1, ambsdatest2 As Date
        Dim ambsdatest11, ambsdatest22, cdt1temp, cdt2temp As Date
        ambsdatest1 = cdt1
        ambsdatest2 = cdt2
        ambsdatest11 = ambsdatest1
        ambsdatest22 = ambsdatest2

        ' Rows = 2 leaves header row 0 and the first data row 1, and six columns give indexes 0 to
        ' 5. HedArr index 0 is left empty, so the header loop reads HedArr(setcol + 1): column 0
        ' gets "No." and column 5 gets "Remarks".
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(6)

        Dim HedArr(6) As String

        HedArr(1) = "No."
        HedArr(2) = "Date"
        HedArr(3) = "Party Name"
        HedArr(4) = "City"
        HedArr(5) = "Gross"
        HedArr(6) = "Remarks"

        setcol = 0

        For setcol = 0 To 5
            myform.MSHFlexGrid1.set_TextMatrix(0, setcol, HedArr(setcol + 1))
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 4000)
        myform.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 3000)

        ' Alignment 1 is left-centre and 7 is right-centre, so only the Gross column (4) lines up
        ' its amounts on the right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)

        Dim rowst1, rowst2, rowst3, rowst4 As String

        rowst1 = 1 : rowst2 = 2 : rowst3 = 3 : rowst4 = 4
        Dim setx, settype As String

        ' setrow returns to 1, the first row under the header, and is the row the next block
        ' writes to.
        setrow = 1 : setcol = 0 : setx = "Doubleline" : settype = "True"

        Dim cnti As Integer
        Dim TotalCharge, AMCcharge, Newcharge, TotGross, amtgross, AMCcharge1, Newcharge1 As Double

        Dim TotalDC, TotalGross, TotalNew As Double

        ' The three sale queries split invoices by two tests: whether the party belongs to MSRNo,
        ' and whether salespersonno equals ppList. Both true goes to the first block, party only
        ' to the second, and salesperson only to the third. An invoice matching neither is not
        ' shown. Every query also needs at least one saledetail line whose pno1 is among the
        ' selected products.
        If cntsale = 1 Then
            If rssale.State = 1 Then rssale.Close()

            ' The date literal is written month first with the invariant culture, so 5 March 2019
            ' yields #03-05-2019#, the month-first #...# form. Every query below builds it the
            ' same way, whatever the machine's date settings.
            rssale.Open("select sale.*,party.pname from sale left join party on sale.pcode=party.pcode where (((invdate between #" & cdt1.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# and #" & cdt2.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#) and (party.pcode in (select party.pcode from party where msrno=" & LTrim(RTrim(Str(MSRNo))) & "))) and (salespersonno=" & LTrim(RTrim(Str(ppList))) & ") and (invno in (select saledetail.invno from saledetail where pno1 in (" & MSRNumberArr & ")))) order by invdate", Db, ADODB.CursorTypeEnum.adOpenStatic)

            '*****************************************************************************************
            '                       For Sale (New Prg.) Detail Printing
            '*****************************************************************************************
            If rssale.State = 1 AndAlso rssale.RecordCount > 0 Then
                ' Each block first writes its heading row and then one row per record. The grid's
                ' Rows count grows by the same step as setrow, so Rows stays setrow + 1 and the
                ' next write always has a row to land in. Any new block must advance both
                ' together.
                rssale.MoveFirst()
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "SALES (New Prg.) Information")
                setrow = setrow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                While rssale.EOF = False
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 0, rssale.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 1, rssale.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, rssale.Fields("pname").Value)
                    If IsDBNull(RsCompany.Fields("city").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(setrow, 3, RsCompany.Fields("city").Value)
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, rssale.Fields("gross").Value)

                    ' TotSalGross gathers only the current block. Invoices with gross 1200.50 and
                    ' 800 print a Total of 2000.50.
                    TotSalGross = TotSalGross + rssale.Fields("gross").Value

                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 5, rssale.Fields("remarks").Value)
                    setrow = setrow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rssale.MoveNext()
                End While

                myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "Total:")
                ' "########0.00" prints two decimals and at least one integer digit, so 2000.5
                ' shows as "2000.50" and 0.4 as "0.40".
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, Format(TotSalGross, "########0.00"))

                ' The block total is added to GrandtotalBs and then zeroed, so the next block
                ' starts from nothing.
                GrandtotalBs = GrandtotalBs + TotSalGross : TotSalGross = 0

                ' Stepping by two leaves a blank row after the first block. The later blocks step
                ' by one.
                setrow = setrow + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            End If
            '================================================================================================================
            '============================================ AMC Charge Information===================================================
            '================================================================================================================
            If rssale.State = 1 Then rssale.Close()
            ' The party still belongs to MSRNo, but the invoice was entered under a different
            ' salespersonno. This makes the block the complement of the first within this MSR's
            ' parties.
            rssale.Open("select sale.*,party.pname from sale left join party on sale.pcode=party.pcode where (((invdate between #" & cdt1.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# and #" & cdt2.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#) and (party.pcode in (select party.pcode from party where msrno=" & LTrim(RTrim(Str(MSRNo))) & "))) and (salespersonno<>" & LTrim(RTrim(Str(ppList))) & ") and (invno in (select saledetail.invno from saledetail where pno1 in (" & MSRNumberArr & ")))) order by invdate", Db, ADODB.CursorTypeEnum.adOpenStatic)

            If rssale.State = 1 AndAlso rssale.RecordCount > 0 Then
                rssale.MoveFirst()
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "AMC (Life Time) Information")
                setrow = setrow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                While rssale.EOF = False
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 0, rssale.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 1, rssale.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, rssale.Fields("pname").Value.ToString)
                    If IsDBNull(RsCompany.Fields("city").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(setrow, 3, RsCompany.Fields("city").Value)
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, rssale.Fields("gross").Value)

                    TotSalGross = TotSalGross + rssale.Fields("gross").Value

                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 5, rssale.Fields("remarks").Value)
                    setrow = setrow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rssale.MoveNext()
                End While

                myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "Total:")
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, Format(TotSalGross, "########0.00"))

                GrandtotalBs = GrandtotalBs + TotSalGross : TotSalGross = 0
                setrow = setrow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
            '================================================================================================================
            '============================================ Other Sales Information===================================================
            '================================================================================================================
            If rssale.State = 1 Then rssale.Close()
            ' Here the salesperson matches but the party belongs to another MSR, so the block
            ' catches sales made for parties outside this executive's list.
            rssale.Open("select sale.*,party.pname from sale left join party on sale.pcode=party.pcode where (((invdate between #" & cdt1.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# and #" & cdt2.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#) and (party.pcode in (select party.pcode from party where msrno<>" & LTrim(RTrim(Str(MSRNo))) & "))) and (salespersonno=" & LTrim(RTrim(Str(ppList))) & ") and (invno in (select saledetail.invno from saledetail where pno1 in (" & MSRNumberArr & ")))) order by invdate", Db, ADODB.CursorTypeEnum.adOpenStatic)

            If rssale.State = 1 AndAlso rssale.RecordCount > 0 Then
                rssale.MoveFirst()
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "OTHER SALES Information")
                setrow = setrow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                While rssale.EOF = False
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 0, rssale.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 1, rssale.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, rssale.Fields("pname").Value.ToString)
                    If IsDBNull(RsCompany.Fields("city").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(setrow, 3, RsCompany.Fields("city").Value)
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, rssale.Fields("gross").Value)

                    TotSalGross = TotSalGross + rssale.Fields("gross").Value

                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 5, rssale.Fields("remarks").Value)
                    setrow = setrow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rssale.MoveNext()
                End While

                myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "Total: ")
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, Format(TotSalGross, "########0.00"))

                GrandtotalBs = GrandtotalBs + TotSalGross : TotSalGross = 0
                setrow = setrow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
        End If
        '================================================================================================================
        '================================================== Transfer Out Information START=====================================
        '================================================================================================================
        If cntAmc = 2 Then
            If rssale.State = 1 Then rssale.Close()

            rssale.Open("select TRANSFEROUT.*,party.pname from TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode where (((invdate between #" & cdt1.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# and #" & cdt2.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#) and (party.pcode in (select party.pcode from party where msrno=" & LTrim(RTrim(Str(MSRNo))) & "))) and (salespersonno<>" & LTrim(RTrim(Str(ppList))) & ") and (invno in (select TRANSFEROUTdetail.invno from TRANSFEROUTdetail where pno1 in (" & MSRNumberArr & ")))) order by invdate", Db, ADODB.CursorTypeEnum.adOpenStatic)

            If rssale.State = 1 AndAlso rssale.RecordCount > 0 Then
                rssale.MoveFirst()
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 0, "TransferOut Information")
                setrow = setrow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                While rssale.EOF = False
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 0, rssale.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 1, rssale.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, rssale.Fields("pname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 3, RsCompany.Fields("city").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, rssale.Fields("gross").Value)

                    TotSalGross = TotSalGross + rssale.Fields("gross").Value

                    myform.MSHFlexGrid1.TextMatrix(setrow, 5) = rssale.Fields("remarks").Value
                    setrow = setrow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rssale.MoveNext()
                End While

                myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "Total:")
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, Format(TotSalGross, "########0.00"))

                GrandtotalBs = GrandtotalBs + TotSalGross : TotSalGross = 0
                setrow = setrow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
        End If
        '============================================ Transfer Out Information End==========================================

        '================================================================================================================
        '================================================================================================================

        myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "Grand Total : ")
        ' The Grand Total row is written even when every block was empty, and then shows 0.00. It
        ' covers only the sale and transfer-out blocks above, because the receipt blocks come
        ' after it.
        myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, Format(GrandtotalBs, "########0.00"))

        setrow = setrow + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        '=====================================================================================================
        '=============================== Payment Received on Sales Detailed Information ======================
        '=====================================================================================================
        If rsMoney.State = 1 Then rsMoney.Close()

        Dim strMoney As String

        ' Each moneydetail line dated in the range becomes a row when its party has accounttype 1
        ' and its money header carries salespersonno equal to ppList. The square brackets keep the
        ' table name money from clashing with the SQL keyword.
        strMoney = "select [money].narration, moneydetail.*,party.pname from ([money] left join moneydetail on money.mno=moneydetail.mno) left join party on moneydetail.pcode=party.pcode where (([money].mdate between #" & cdt1.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# and #" & cdt2.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#) and (party.pcode in (select party.pcode from party where accounttype=1)) and ([money].mno in (select [money].mno from [money] where salespersonno=" & LTrim(RTrim(Str(ppList))) & "))) order by [money].[mdate],[money].mno"

        rsMoney.Open(strMoney, Db, ADODB.CursorTypeEnum.adOpenStatic)

        If rsMoney.State = 1 AndAlso rsMoney.RecordCount > 0 Then
            rsMoney.MoveFirst()
            myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "Payment Received On Sales")
            setrow = setrow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            While rsMoney.EOF = False
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 0, rsMoney.Fields("mno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 1, rsMoney.Fields("mdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, rsMoney.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 3, RsCompany.Fields("city").Value)
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, rsMoney.Fields("cramount").Value)
                ' cramount is the credited amount of each receipt line, and totnew sums it for
                ' this block's Total row before being zeroed for the next block.
                totnew = totnew + rsMoney.Fields("cramount").Value
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 5, rsMoney.Fields("narration").Value)
                setrow = setrow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rsMoney.MoveNext()
            End While

            myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "Total:")
            myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, Format(totnew, "########0.00"))
            totsal = totsal + totnew : totnew = 0
            setrow = setrow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        '''''''''''''''''''''''''''''''''''''AMC>'''''''''''''
        If rsrcvd.State = 1 Then rsrcvd.Close()
        ' Same salesperson test as the previous block, but parties are filtered by msrno = MSRNo
        ' instead of accounttype. A receipt whose party meets both conditions is listed in both
        ' blocks. ppList is joined in as text here rather than through Str.
        rsrcvd.Open("select [money].narration, moneydetail.*,party.pname from ([money] left join moneydetail on [money].mno=moneydetail.mno) left join party on moneydetail.pcode=party.pcode where (([money].mdate between #" & cdt1.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# and #" & cdt2.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#) and ([money].mno in (select [money].mno from [money] where salespersonno=" & ppList & ")) and (party.pcode in (select party.pcode from party where msrno=" & LTrim(RTrim(Str(MSRNo))) & "))) order by [money].[mdate],[money].mno", Db, ADODB.CursorTypeEnum.adOpenStatic)

        If rsrcvd.State = 1 AndAlso rsrcvd.RecordCount > 0 Then
            rsrcvd.MoveFirst()
            myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "Payment Received On AMC")
            setrow = setrow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            While rsrcvd.EOF = False
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 0, rsrcvd.Fields("mno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 1, rsrcvd.Fields("mdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, rsrcvd.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 3, RsCompany.Fields("city").Value)
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, rsrcvd.Fields("cramount").Value)
                totnew = totnew + rsrcvd.Fields("cramount").Value
                If RsTemp.State = 1 Then RsTemp.Close()
                RsTemp.Open("select * from party where pcode = " & mpcode, , ADODB.CursorTypeEnum.adOpenUnspecified)
                myform.MSHFlexGrid1.set_TextMatrix(setrow, 5, rsrcvd.Fields("narration").Value)
                setrow = setrow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rsrcvd.MoveNext()
            End While

            ' This Total covers only the AMC receipts. The receipt totals are not added into the
            ' Grand Total already written above.
            myform.MSHFlexGrid1.set_TextMatrix(setrow, 2, "Total:")
            myform.MSHFlexGrid1.set_TextMatrix(setrow, 4, Format(totnew, "########0.00"))
            totsal = totsal + totnew : totnew = 0
            setrow = setrow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        ' Apart from the early exits after the date dialog, the selection form and the MSR check,
        ' this is the only place the connection is closed.
        Db.Close()
    End Sub

End Class
