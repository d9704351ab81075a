' Builds a master report of monthly amounts per area and HQ into the caller's grid, with one row
' per HQ, one column per chosen month and a final TOTAL column. It first settles a date range and
' shows a selection dialog, then reads back from SK_FrmCusparty the sale types, HQs, months,
' report sections and the area-total option the user picked. From those choices it joins up to
' sixteen SELECTs with UNION ALL into one query over target, sale, transfer-out, credit,
' inventory, money and outstanding data. The fill loop depends on the query's sort order to write
' section headers, area headers, HQ rows, area totals and section totals as the sort keys change.
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' The form comes in as Object, so every member used on myform is late-bound and resolved at
    ''' run time. cddt1 and cddt2 are passed ByVal, so the assignments to them further down stay
    ''' inside this function.
    ''' </summary>
    Function SK_MasterMonthlyReportHQR_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String)

        ' When a statement fails, it is skipped and the next one runs, whether that is a failed
        ' Open, a bad field name or a late-bound call. A failure therefore appears as an empty or
        ' partial grid instead of an exception.
        On Error Resume Next

        Dim ErrLog As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        ' This single connection serves the company lookup, the dialog and the report query, and
        ' every exit path below closes it first.
        Cn.Open(constring)
        ' The grid and captions are cleared before any dialog appears, so every early exit leaves
        ' the form blank and never shows an earlier report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        'declaration of diff variables..........
        Dim MainCnt As Integer, SupplierName As String, I As Object, J As Object, mt As Object
        ' MTypeCaption1 holds the section title of the previous record and MTypeCaption2 holds the
        ' caption for that section's total row, and section breaks compare against them.
        Dim MTypeCaption As String, MTypeCaption1 As String, MTypeCaption2 As String, Mheader As String
        Dim Sdt1 As String, Sdt2 As String, sMonth As String, SQL As String, EMonth As String, CrThis As String
        Dim listcnt As Integer, ModeCaption As String, PrMonth As String, ClMonths1 As String, Smode As String, prtcols As String
        Dim ClMonths2 As String, PartyType2 As String, DeletePartString As String, ReportName As String, NClBal As String
        Dim CheckAreaHQTR As Integer, CheckAreaTotal As Integer
        ' RowMonthTotal holds running column sums for the current area and ColMonthTotal holds
        ' them for the current section. Both are untyped arrays, so every read passes through Val.
        Dim RowMonthTotal()
        Dim ColMonthTotal()
        Dim PrMonth1 As String
        Dim CPrcols As Integer, AreaName As String, ChkAreaName As String, HQtrname As String, ChkHQtrname As String
        ' ClDebit holds the grid column of the current record's month, and ClCredit holds the
        ' inventory amount carried between months of one HQ. CrCols first counts month columns and
        ' later flags whether the carry has been folded into the current month.
        Dim ClDebit As Integer, ClCredit As Double, CrCols As Integer, ClDebit1 As Integer
        ' CountRow points at the HQ row that receives amounts, pcount1 counts the HQs in the
        ' current area, and hqrttlcount grows on each section or area change and is never reset.
        Dim CountRow As Integer, pcount1 As Integer, hqrttlcount As Integer
        Dim Primarymonth As String
        Dim MainString As String, ReportCaption As String, I1 As Double
        Dim Cpr1 As String, MRows As String, rows As String
        Dim monthcnt As Date, monthend As Date, Date2 As Date
        ' CheckString becomes nonzero once any report section is ticked, and MHArray is 1 when
        ' area total rows are wanted.
        Dim CheckString As Integer, MHArray As Integer, rowcnt As Integer, mypg1 As Integer
        Dim flag As Long, rowno As Long
        Dim TargetString1 As String, PrimaryString As String, PrimaryString1 As String, PrimaryString2 As String, CreditString As String
        Dim NetSaleString As String, NetSaleString1 As String, NetSaleCrString As String, NetSaleString2 As String
        Dim SecondaryString As String, SecondaryString1 As String, SecondaryCrString As String, SecondaryString2 As String
        Dim InventoryResultString As String, InventoryResultString1 As String, Collectionstring As String, InventoryString As String
        Dim OutstandingString As String, OutstandingString1 As String, OutstandingString2 As String

        Dim RSTemp As New ADODB.Recordset

        ' The working dates cdt1 and cdt2 start from the passed range, and every later query,
        ' caption and month list uses them.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, a missing passed date is replaced by the company's year
        ' range. A Date left at its default prints as "12:00:00 AM", so comparing against that
        ' text treats an unset date as missing.
        If UseReportDateUniv = False Then
            Dim CBlConnect As New ADODB.Recordset
            Cpr1 = "SELECT yearfrom, yearto,prefix From company"
            ' Only the current row of the company table is read, which is the first row the static
            ' cursor returns.
            CBlConnect.Open(Cpr1, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If IsDate(cdt1) = False Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False Or (cdt2 = "12:00:00 AM")) Then
                cdt1 = CBlConnect.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = CBlConnect.Fields("yearto").Value
                cdt1.AddDays(+1)
                Date2 = CBlConnect.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            CBlConnect.Close()

            ' The date dialog runs on every pass through this branch. A return value of 5 ends the
            ' report right away with the connection closed.
            If Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function

        Else
            ' With UseReportDateUniv True, the dialog is shown only when one of the passed dates
            ' is unset, and a return of 5 again ends the report.
            If IsDate(cdt1) = False Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False Or (cdt2 = "12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function
            End If
        End If


        Sdt1 = Format(cdt1, "MM/dd/yyyy")
        Sdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' The following strings configure the selection dialog. Cpr1 lists the two sale types, and
        ' the rows of the dialog's first grid are read back later in the order SALE, TRANSFEROUT.
        Cpr1 = "|SL|SALE,TRANSFEROUT"
        MRows = "1"
        rows = "3000"
        ModeCaption = "SELECT SALE TYPE"
        ' The HQ list comes from the district table. Column 2 of the returned grid holds
        ' districtname, and the report queries filter on that value later.
        SQL = "Select districtname,districtno From district Order By districtname"
        Dim cols As String
        cols = "HQtr Name,HQtr No"
        Smode = "3000,1000"

        ' Starting on day 1 makes the month steps line up. For example, a range from the 15th of
        ' one month to the 2nd of the month two later produces three labels.
        monthcnt = DateSerial(Year(cdt1), Month(cdt1), 1)
        monthend = cdt2
        ' This builds the "MMM yy" labels offered in the month list, stepping by whole months from
        ' the first day of cdt1's month while not after cdt2, so every month the range touches is
        ' listed.
        Do Until monthcnt > monthend
            sMonth = Format(monthcnt, "MMM yy")
            If CrThis = "" Then
                CrThis = sMonth
            Else
                CrThis = CrThis & "," & sMonth
            End If
            monthcnt = DateAdd("M", 1, monthcnt)
        Loop
        ' PrMonth holds the comma-separated month labels offered in the dialog here. Further down
        ' it is rebuilt as a quoted SQL list of the months the user chose.
        PrMonth = CrThis
        ClMonths1 = "MONTH"
        prtcols = "3500"
        ClMonths2 = "1"
        ' The position of each section name matters, because row mt of the returned fourth grid is
        ' mapped by number to a query: 1 target, 2 primary, 3 credit note, 4 net sale, 5 secondary
        ' sale, 6 collection, 7 inventory, 8 outstandings.
        PartyType2 = "TARGET,PRIMARY,CREDIT NOTE,NET SALE,SEC,COLLECTION,INVENTORY,OUTSTANDINGS"
        DeletePartString = ""
        NClBal = "3000"
        ReportName = "Select Invoice Type Monthly HQtr Wise"
        ' The selection form SK_FrmCusparty is filled and shown here. Every choice below is read
        ' from its grids, where column 1 holds 1 for a ticked row and column 2 holds the row's
        ' text.
        Sk_LoadCusparty(Cpr1, 1, ModeCaption, rows, MRows, 1, Cn, 0, "", "Show Area Total", SQL, 0, cols, Smode, MRows, 1, Cn, PrMonth, 1, ClMonths1, prtcols, ClMonths2, 1, Cn, PartyType2, 1, DeletePartString, NClBal, MRows, 1, Cn, "", 0, 0, 0, 0, 0, 0, 0, True, ReportName, "", "", False)


        ' A ticked reject box means the user cancelled, so the report stops before any grid work.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Cn.Close() : Exit Function

        ' And binds tighter than Or in VB, so this reads as "both ticked, or both unticked". In
        ' either case CheckAreaHQTR is 3, and the queries below then combine Sale and Transferout
        ' rows. A value of 1 selects the Sale queries alone, and 2 selects the Transferout queries
        ' alone.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            CheckAreaHQTR = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            CheckAreaHQTR = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            CheckAreaHQTR = 2
        End If

        ' CheckAreaTotal is reused here as a count of ticked HQ rows.
        CheckAreaTotal = 0

        ' A grid that holds only its header row has no HQs to report, so the function returns.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then Cn.Close() : Exit Function

        ' SupplierName becomes a quoted, comma-separated list for an SQL In clause, with each
        ' single quote doubled. For example, a name A'B becomes 'A''B'.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1) = 1 Then
                If SupplierName = "" Then
                    SupplierName = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") & "'"
                Else
                    SupplierName = SupplierName & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") & "'"
                End If
                listcnt = listcnt + 1
                CheckAreaTotal = CheckAreaTotal + 1
            End If
        Next

        ' When no HQ is ticked, every listed HQ goes into the filter.
        If CheckAreaTotal = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SupplierName = "" Then
                    SupplierName = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") & "'"
                Else
                    SupplierName = SupplierName & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") & "'"
                End If
                listcnt = listcnt + 1
            Next
        End If
        ' From this point the report grid of the passed form is rebuilt, and all of its access is
        ' late-bound.
        With myform
            ' The counter and PrMonth are reset so they can collect the month choices in the same
            ' way the HQ choices were collected.
            CheckAreaTotal = 0
            PrMonth = ""
            .MSHFlexGrid1.Clear()
            ' The grid starts with the header row and one spare row, and every later row is
            ' appended by growing Rows.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)
            CrCols = 0
            .MSHFlexGrid1.set_TextMatrix(0, 0, "AREA / HQtr")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            ' Without months there would be no amount columns, so the report stops here, after the
            ' grid has already been reset.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then Cn.Close() : Exit Function
            ' Each ticked month becomes one grid column whose header text is the month label. The
            ' fill loop later finds a record's column by matching its sMonth against these
            ' headers, so both sides must use the same "MMM yy" form.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 1) = 1 Then
                    CPrcols = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(CPrcols + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, CPrcols, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2))
                    .MSHFlexGrid1.set_ColWidth(CPrcols, 1500)
                    .MSHFlexGrid1.set_ColAlignment(CPrcols, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(CPrcols, 7)
                    CrCols = CrCols + 1
                    If PrMonth = "" Then
                        PrMonth = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2), "'", "''") & "'"
                    Else
                        PrMonth = PrMonth & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2), "'", "''") & "'"
                    End If
                    listcnt = listcnt + 1
                    CheckAreaTotal = CheckAreaTotal + 1
                End If
            Next
            ' When no month is ticked, every listed month gets a column.
            If CheckAreaTotal = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    CPrcols = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(CPrcols + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, CPrcols, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2))
                    .MSHFlexGrid1.set_ColWidth(CPrcols, 1500)
                    .MSHFlexGrid1.set_ColAlignment(CPrcols, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(CPrcols, 7)
                    CrCols = CrCols + 1
                    If PrMonth = "" Then
                        PrMonth = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2), "'", "''") & "'"
                    Else
                        PrMonth = PrMonth & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2), "'", "''") & "'"
                    End If
                    listcnt = listcnt + 1
                Next
            End If

            ' TOTAL is always the last column, and the fill loop locates it as get_Cols - 1 rather
            ' than storing its index.
            CPrcols = .MSHFlexGrid1.get_Cols

            .MSHFlexGrid1.set_Cols(CPrcols + 1)
            .MSHFlexGrid1.set_TextMatrix(0, CPrcols, "TOTAL")
            .MSHFlexGrid1.set_ColWidth(CPrcols, 1500)
            .MSHFlexGrid1.set_ColAlignment(CPrcols, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(CPrcols, 7)

            ' With CrCols months, both arrays run from 0 to CrCols, which gives one slot per month
            ' plus one for TOTAL, and a grid column maps to slot column - 1. For example, 3 months
            ' give grid columns 1 to 4, and TOTAL at column 4 uses slot 3.
            ReDim RowMonthTotal(CrCols)
            ReDim ColMonthTotal(CrCols)

            ' Primarymonth is the label of the month before the start of the range. It is used
            ' only by the inventory query that supplies the carried amount, so a start in one
            ' month reads the inventory of the month before it.
            PrMonth1 = DateAdd("M", -1, cdt1)
            Primarymonth = Format(CDate(PrMonth1), "MMM yy")

            ' MainString starts out holding a target query limited to district number 0, so every
            ' section chosen below is appended after UNION ALL. Its rows carry Type2 M, and the
            ' fill loop adds no amount for that code.
            MainString = "SELECT '0' As Type3,'0' As Type1,'REPORT FOR TARGET' As Type,'M' As Type2,Format(target.targetmonth,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                         "(target.targetmonth,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(targetdetail.quantity*targetdetail.rate) AS Amount FROM (target LEFT " & vbCr & vbCrLf & _
                         "JOIN targetdetail ON target.targetno = targetdetail.targetno) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON target.districtno = " & vbCr & vbCrLf & _
                         "district.districtno Where Format(target.targetmonth,'MMM yy') In (" & PrMonth & ") And val(district.districtno) = '0' GROUP BY target.targetmonth, area.areaname, " & vbCr & vbCrLf & _
                         "district.districtname"

            ' Target value is quantity times rate summed per target month and HQ. Every part of
            ' the union returns the same columns in the same order: Type3, Type1, Type, Type2,
            ' sMonth, Sdate, Area, Hqr, Amount.
            TargetString1 = "SELECT '1' As Type3,'1' As Type1,'REPORT FOR TARGET' As Type,'A' As Type2,Format(target.targetmonth,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                            "(target.targetmonth,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(targetdetail.quantity*targetdetail.rate) AS Amount FROM (target LEFT " & vbCr & vbCrLf & _
                            "JOIN targetdetail ON target.targetno = targetdetail.targetno) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON target.districtno = " & vbCr & vbCrLf & _
                            "district.districtno Where Format(target.targetmonth,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") GROUP BY target.targetmonth, " & vbCr & vbCrLf & _
                            "area.areaname, district.districtname"

            ' The grouping uses the full invoice date, so each month can return one row per day.
            ' The fill loop adds all rows that share a month label into a single cell.
            PrimaryString = "SELECT '2' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') As " & vbCr & vbCrLf & _
                            "Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON " & vbCr & vbCrLf & _
                            "Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict " & vbCr & vbCrLf & _
                            "= district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") GROUP BY Sale.Invdate, area.areaname, " & vbCr & vbCrLf & _
                            "district.districtname"

            ' The parts are joined with UNION ALL, which keeps equal rows, such as two days of one
            ' month with the same HQ and amount.
            PrimaryString1 = "SELECT '3' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                             "(Transferout.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCr & vbCrLf & _
                             "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCr & vbCrLf & _
                             "Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format" & vbCr & vbCrLf & _
                             "(Transferout.Invdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") GROUP BY Transferout.Invdate, area.areaname, district.districtname"

            ' This single-line If with Else If picks the primary part from CheckAreaHQTR: Sale
            ' alone, Transferout alone, or both joined.
            If CheckAreaHQTR = 1 Then PrimaryString2 = PrimaryString Else If CheckAreaHQTR = 2 Then PrimaryString2 = PrimaryString1 Else If CheckAreaHQTR = 3 Then PrimaryString2 = PrimaryString & " UNION ALL " & PrimaryString1

            ' In the credit note section the credit amounts use Type2 A, so they are added here,
            ' while the net and secondary sections use the same data with B to subtract it.
            CreditString = "SELECT '4' As Type3,'3' As Type1,'REPORT FOR CREDIT NOTE' As Type,'A' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                           "(Credit.Creditdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT " & vbCr & vbCrLf & _
                           "JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = " & vbCr & vbCrLf & _
                           "area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") " & vbCr & vbCrLf & _
                           "GROUP BY Credit.Creditdate, area.areaname, district.districtname"

            ' Net sale combines sale or transfer-out value as A with credit value as B. For
            ' example, sales of 1000 and credits of 150 in one month leave 850 in that cell and in
            ' TOTAL.
            NetSaleString = "SELECT '5' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') " & vbCr & vbCrLf & _
                            "As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail " & vbCr & vbCrLf & _
                            "ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON " & vbCr & vbCrLf & _
                            "Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") GROUP BY " & vbCr & vbCrLf & _
                            "Sale.Invdate, area.areaname, district.districtname"

            NetSaleString1 = "SELECT '6' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                             "(Transferout.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCr & vbCrLf & _
                             "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCr & vbCrLf & _
                             "Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format" & vbCr & vbCrLf & _
                             "(Transferout.Invdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") GROUP BY Transferout.Invdate, area.areaname, district.districtname"

            NetSaleCrString = "SELECT '7' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                              "(Credit.Creditdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT " & vbCr & vbCrLf & _
                              "JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = " & vbCr & vbCrLf & _
                              "area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") " & vbCr & vbCrLf & _
                              "GROUP BY Credit.Creditdate, area.areaname, district.districtname"

            ' The credit part is always included, and the sale-type choice only decides which
            ' invoice sources come before it.
            If CheckAreaHQTR = 1 Then NetSaleString2 = NetSaleString & " UNION ALL " & NetSaleCrString Else If CheckAreaHQTR = 2 Then NetSaleString2 = NetSaleString1 & " UNION ALL " & NetSaleCrString Else If CheckAreaHQTR = 3 Then NetSaleString2 = NetSaleString & " UNION ALL " & NetSaleString1 & " UNION ALL " & NetSaleCrString

            ' Every secondary-sale part shares Type1 5 and differs only in Type2. A is sales, B is
            ' credits, C is the previous month's inventory and D is inventory in the chosen
            ' months, and the sort on Sdate and then Type2 sets the order in which the fill loop
            ' sees them.
            SecondaryString = "SELECT '8' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format(Sale.Invdate,'yyyyMM') " & vbCr & vbCrLf & _
                              "As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail " & vbCr & vbCrLf & _
                              "ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON " & vbCr & vbCrLf & _
                              "Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") GROUP BY " & vbCr & vbCrLf & _
                              "Sale.Invdate, area.areaname, district.districtname"

            SecondaryString1 = "SELECT '9' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                               "(Transferout.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCr & vbCrLf & _
                               "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCr & vbCrLf & _
                               "Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format" & vbCr & vbCrLf & _
                               "(Transferout.Invdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") GROUP BY Transferout.Invdate, area.areaname, district.districtname"

            SecondaryCrString = "SELECT '10' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                                "(Credit.Creditdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT " & vbCr & vbCrLf & _
                                "JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = " & vbCr & vbCrLf & _
                                "area.areano) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") " & vbCr & vbCrLf & _
                                "GROUP BY Credit.Creditdate, area.areaname, district.districtname"

            ' This part carries the Sdate of the month before the range, so for each HQ it sorts
            ' ahead of every reported month. Its month is normally not a grid column, which sends
            ' it to the branch that only adds to ClCredit.
            InventoryResultString = "SELECT '11' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'C' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                                    "(inventory.dateofinventory,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCr & vbCrLf & _
                                    "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district " & vbCr & vbCrLf & _
                                    "LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') = '" & Primarymonth & "' And " & vbCr & vbCrLf & _
                                    "district.districtname In (" & SupplierName & ") GROUP BY inventory.dateofinventory, area.areaname, district.districtname"

            InventoryResultString1 = "SELECT '12' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'D' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                                     "(inventory.dateofinventory,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCr & vbCrLf & _
                                     "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district " & vbCr & vbCrLf & _
                                     "LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & PrMonth & ") " & vbCr & vbCrLf & _
                                     "And district.districtname In (" & SupplierName & ") GROUP BY inventory.dateofinventory, area.areaname, district.districtname"


            ' The statement continues over three lines with the underscore character and chooses
            ' the sales parts by sale type. Both inventory parts are always appended.
            If CheckAreaHQTR = 1 Then SecondaryString2 = SecondaryString & " UNION ALL " & SecondaryCrString & " UNION ALL " & InventoryResultString & " UNION ALL " & InventoryResultString1 _
            Else If CheckAreaHQTR = 2 Then SecondaryString2 = SecondaryString1 & " UNION ALL " & SecondaryCrString & " UNION ALL " & InventoryResultString & " UNION ALL " & InventoryResultString1 _
            Else If CheckAreaHQTR = 3 Then SecondaryString2 = SecondaryString & " UNION ALL " & SecondaryString1 & " UNION ALL " & SecondaryCrString & " UNION ALL " & InventoryResultString & " UNION ALL " & InventoryResultString1

            ' Collection sums Cramount from money detail rows, placed by the payer's district.
            Collectionstring = "SELECT '13' As Type3,'6' As Type1,'REPORT FOR COLLECTION' As Type,'A' As Type2,Format(Moneydetail.mdate,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                               "(Moneydetail.mdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Moneydetail.Cramount) AS Amount FROM (Moneydetail LEFT JOIN Party On " & vbCr & vbCrLf & _
                               "Moneydetail.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format" & vbCr & vbCrLf & _
                               "(Moneydetail.mdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") GROUP BY Moneydetail.mdate, area.areaname, district.districtname"

            InventoryString = "SELECT '14' As Type3,'7' As Type1,'REPORT FOR INVENTORY' As Type,'A' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                              "(inventory.dateofinventory,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCr & vbCrLf & _
                              "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district " & vbCr & vbCrLf & _
                              "LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & PrMonth & ") " & vbCr & vbCrLf & _
                              "And district.districtname In (" & SupplierName & ") GROUP BY inventory.dateofinventory, area.areaname, district.districtname"

            ' Only invoices whose gross exceeds the paid amount are counted, and each one adds its
            ' unpaid balance of gross minus paid.
            OutstandingString = "SELECT '15' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                                "(Sale.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Sale.gross - Sale.Paid) AS Amount FROM (Sale LEFT JOIN Party On Sale.Pcode = " & vbCr & vbCrLf & _
                                "Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In " & vbCr & vbCrLf & _
                                "(" & PrMonth & ") And district.districtname In (" & SupplierName & ") And Sale.Gross > Sale.Paid GROUP BY Sale.Invdate, area.areaname, district.districtname"

            OutstandingString1 = "SELECT '16' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth,Format" & vbCr & vbCrLf & _
                                 "(Transferout.Invdate,'yyyyMM') As Sdate, area.areaname As Area, district.districtname As Hqr, Sum(Transferout.Gross - Transferout.Paid) AS Amount FROM (Transferout " & vbCr & vbCrLf & _
                                 "LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & vbCr & vbCrLf & _
                                 "Where Format(Transferout.Invdate,'MMM yy') In (" & PrMonth & ") And district.districtname In (" & SupplierName & ") And Transferout.Gross > Transferout.Paid GROUP BY " & vbCr & vbCrLf & _
                                 "Transferout.Invdate, area.areaname, district.districtname"

            If CheckAreaHQTR = 1 Then OutstandingString2 = OutstandingString Else If CheckAreaHQTR = 2 Then OutstandingString2 = OutstandingString1 Else If CheckAreaHQTR = 3 Then OutstandingString2 = OutstandingString & " UNION ALL " & OutstandingString1

            ' If any section is ticked, CheckString becomes nonzero and only ticked rows are used
            ' below. If none is ticked, it stays 0 and every section is included.
            For mt = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(mt, 1) = 1 Then
                    CheckString = 5
                    Exit For
                End If
            Next

            ' The grid row number selects the query, so this mapping must follow the order of
            ' PartyType2.
            For mt = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If CheckString = 0 Or SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(mt, 1) = 1 Then
                    If mt = 1 Then
                        If MainString = "" Then MainString = TargetString1 Else MainString = MainString & " UNION ALL " & TargetString1
                    ElseIf mt = 2 Then
                        If MainString = "" Then MainString = PrimaryString2 Else MainString = MainString & " UNION ALL " & PrimaryString2
                    ElseIf mt = 3 Then
                        If MainString = "" Then MainString = CreditString Else MainString = MainString & " UNION ALL " & CreditString
                    ElseIf mt = 4 Then
                        If MainString = "" Then MainString = NetSaleString2 Else MainString = MainString & " UNION ALL " & NetSaleString2
                    ElseIf mt = 5 Then
                        If MainString = "" Then MainString = SecondaryString2 Else MainString = MainString & " UNION ALL " & SecondaryString2
                    ElseIf mt = 6 Then
                        If MainString = "" Then MainString = Collectionstring Else MainString = MainString & " UNION ALL " & Collectionstring
                    ElseIf mt = 7 Then
                        If MainString = "" Then MainString = InventoryString Else MainString = MainString & " UNION ALL " & InventoryString
                    ElseIf mt = 8 Then
                        If MainString = "" Then MainString = OutstandingString2 Else MainString = MainString & " UNION ALL " & OutstandingString2
                    End If
                End If
            Next
            ' Area total rows are written only when this check box is ticked, while section totals
            ' are written either way.
            If SK_FrmCusparty.Check1.Checked = True Then MHArray = 1 Else MHArray = 0

            ' A new recordset is opened for the combined query. The static cursor gives
            ' RecordCount and AbsolutePosition, which the code below uses.
            RSTemp = Nothing
            RSTemp = New ADODB.Recordset
            ' The sort order drives the whole fill loop: section, then area, then HQ, then month,
            ' then sign code. Type1 values are single-digit strings, so their text order matches
            ' their numeric order.
            RSTemp.Open(MainString & " Order By Type1,Area,Hqr,Sdate,Type2", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' When the query returns no rows, the grid keeps only its header, and the form is
            ' still shown and logged.
            MainCnt = RSTemp.RecordCount

            If MainCnt > 0 Then
                rowno = RSTemp.RecordCount
                While Not RSTemp.EOF
                    ' AbsolutePosition is 1 on the first record, and that record opens the
                    ' progress window. On every later record the window is asked whether to stop,
                    ' and stopping returns at once without showing the form.
                    rowcnt = RSTemp.AbsolutePosition
                    flag = rowcnt
                    ReportCaption = "Master Monthly [AREA / HQtr] Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                    If Val(flag) = 1 Then
                        mypg1 = pmsSetProcess("Please Wait !!! Preparing Report.....", ReportCaption)
                    Else
                        If pmsProcessStatus(mypg1, "") Then
                            RSTemp.Close()
                            Cn.Close()
                            Exit Function
                        End If
                    End If

                    MTypeCaption = "Gathering Information....."
                    ' A change in the Type text marks a new report section.
                    Mheader = RSTemp.Fields("Type").Value

                    ' When a section ends, the last area's total is written if that area had more
                    ' than one HQ, and then the section total is written. hqrttlcount is 0 only
                    ' before the first record, so the first header has no total above it.
                    If Mheader <> MTypeCaption1 Then
                        If pcount1 > 1 Then
                            If MHArray = 1 Then
                                CountRow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = CountRow + 1
                                .MSHFlexGrid1.set_TextMatrix(CountRow, 0, "AREA TOTAL : ")
                                For J = 1 To .MSHFlexGrid1.get_Cols - 1
                                    .MSHFlexGrid1.set_TextMatrix(CountRow, J, Format(Val(RowMonthTotal(J - 1)), "########0.00"))
                                Next
                            End If
                        End If
                        If hqrttlcount > 1 Then
                            CountRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = CountRow + 1
                            .MSHFlexGrid1.set_TextMatrix(CountRow, 0, MTypeCaption2)
                            For J = 1 To .MSHFlexGrid1.get_Cols - 1
                                .MSHFlexGrid1.set_TextMatrix(CountRow, J, Format(Val(ColMonthTotal(J - 1)), "########0.00"))
                            Next
                        End If
                        ' A blank spacer row separates each new section from the one before it.
                        If hqrttlcount > 0 Then
                            CountRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = CountRow + 1
                        End If
                        CountRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = CountRow + 1
                        ' The section header goes in column 0 with a yellow background, and the
                        ' matching total caption is chosen just below.
                        .MSHFlexGrid1.set_TextMatrix(CountRow, 0, RSTemp.Fields("Type").Value)
                        .MSHFlexGrid1.Row = CountRow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' MTypeCaption2 keeps the total caption until the next section change or
                        ' the end of the loop writes it.
                        If RSTemp.Fields("Type").Value = "REPORT FOR TARGET" Then MTypeCaption2 = "TARGET TOTAL"
                        If RSTemp.Fields("Type").Value = "REPORT FOR PRIMARY" Then MTypeCaption2 = "PRIMARY TOTAL"
                        If RSTemp.Fields("Type").Value = "REPORT FOR CREDIT NOTE" Then MTypeCaption2 = "CREDIT NOTE TOTAL"
                        If RSTemp.Fields("Type").Value = "REPORT FOR NET SALE" Then MTypeCaption2 = "NET SALE TOTAL"
                        If RSTemp.Fields("Type").Value = "REPORT FOR SEC SALE" Then MTypeCaption2 = "SEC SALE TOTAL"
                        If RSTemp.Fields("Type").Value = "REPORT FOR COLLECTION" Then MTypeCaption2 = "COLLECTION TOTAL"
                        If RSTemp.Fields("Type").Value = "REPORT FOR INVENTORY" Then MTypeCaption2 = "INVENTORY TOTAL"
                        If RSTemp.Fields("Type").Value = "REPORT FOR OUTSTANDINGS" Then MTypeCaption2 = "OUTSTANDINGS TOTAL"

                        ' Clearing the area and HQ trackers makes the first record of a section
                        ' always open a new area and HQ, even when the names match the end of the
                        ' previous section. Both total arrays restart from zero.
                        AreaName = ""
                        ChkAreaName = ""
                        HQtrname = ""
                        ChkHQtrname = ""
                        pcount1 = 0
                        hqrttlcount = hqrttlcount + 1
                        For J = LBound(RowMonthTotal) To UBound(RowMonthTotal)
                            RowMonthTotal(J) = 0
                            ColMonthTotal(J) = 0
                        Next
                    End If

                    MTypeCaption1 = RSTemp.Fields("Type").Value

                    ' Empty area names are compared under the placeholder UNKNOWN AREA, but the
                    ' header row below writes the raw field value.
                    If RSTemp.Fields("Area").Value <> "" Then
                        AreaName = RSTemp.Fields("Area").Value
                    Else
                        AreaName = "UNKNOWN AREA"
                    End If

                    ' On a new area, the previous area's total is written in bold if that area had
                    ' more than one HQ, and then a bold area header is added. Only RowMonthTotal
                    ' is cleared, and ColMonthTotal keeps adding up across areas for the section
                    ' total.
                    If AreaName <> ChkAreaName Then
                        If pcount1 > 1 Then
                            If MHArray = 1 Then
                                CountRow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = CountRow + 1
                                .MSHFlexGrid1.row = CountRow
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(CountRow, 0, "AREA TOTAL : ")
                                For J = 1 To .MSHFlexGrid1.get_Cols - 1
                                    .MSHFlexGrid1.row = CountRow
                                    .MSHFlexGrid1.col = J
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(CountRow, J, Format(Val(RowMonthTotal(J - 1)), "########0.00"))
                                Next
                            End If
                        End If
                        CountRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = CountRow + 1
                        .MSHFlexGrid1.set_TextMatrix(CountRow, 0, RSTemp.Fields("Area").Value)
                        .MSHFlexGrid1.Row = CountRow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        HQtrname = ""
                        ChkHQtrname = ""
                        pcount1 = 0
                        hqrttlcount = hqrttlcount + 1
                        For J = LBound(RowMonthTotal) To UBound(RowMonthTotal)
                            RowMonthTotal(J) = 0
                        Next
                    End If

                    ' The tracker is updated after the comparison so that the next record is
                    ' compared against this one.
                    If RSTemp.Fields("Area").Value <> "" Then
                        ChkAreaName = RSTemp.Fields("Area").Value
                    Else
                        ChkAreaName = "UNKNOWN AREA"
                    End If

                    If RSTemp.Fields("Hqr").Value <> "" Then
                        HQtrname = RSTemp.Fields("Hqr").Value
                    Else
                        HQtrname = "UNKNOWN HQR"
                    End If

                    ' A new HQ gets its own row with every amount cell set to "0.00". CountRow
                    ' keeps pointing at this row while later records of the same HQ add to it.
                    ' Clearing EMonth forces a new month search, and clearing ClCredit starts a
                    ' fresh carry for this HQ.
                    If HQtrname <> ChkHQtrname Then
                        CountRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = CountRow + 1
                        .MSHFlexGrid1.set_TextMatrix(CountRow, 0, RSTemp.Fields("Hqr").Value)
                        sMonth = ""
                        EMonth = ""
                        ClDebit = 0
                        CrCols = 0
                        ClCredit = 0
                        For J = 1 To .MSHFlexGrid1.get_Cols - 1
                            .MSHFlexGrid1.set_TextMatrix(CountRow, J, "0.00")
                        Next
                        ' pcount1 counts HQ rows in the current area, and an area total is written
                        ' only when it is above 1.
                        pcount1 = pcount1 + 1
                    End If

                    If RSTemp.Fields("Hqr").Value <> "" Then
                        ChkHQtrname = RSTemp.Fields("Hqr").Value
                    Else
                        ChkHQtrname = "UNKNOWN HQR"
                    End If

                    ' EMonth holds the previous record's month, so the column lookup below runs
                    ' once for each run of same-month rows.
                    sMonth = RSTemp.Fields("sMonth").Value

                    ' The column search runs only when the month changes. ClDebit is set only on a
                    ' match, so after an HQ reset it stays 0 until a row's month is one of the
                    ' grid columns.
                    ' Each month takes the stock carried in ClCredit as its opening stock.
                    If sMonth <> EMonth Then
                        CrCols = 0
                        ' The comparison ignores case and spaces at either end.
                        For J = 1 To .MSHFlexGrid1.get_Cols - 1
                            CrThis = .MSHFlexGrid1.get_TextMatrix(0, J)
                            If LTrim(RTrim(UCase(sMonth))) = LTrim(RTrim(UCase(CrThis))) Then
                                ClDebit = J
                                Exit For
                            End If
                        Next
                    End If

                    EMonth = RSTemp.Fields("sMonth").Value
                    ' A left join with no detail lines can sum to null, and such a row counts as
                    ' 0.
                    If Not IsDBNull(RSTemp.Fields("Amount").Value) Then
                        I1 = RSTemp.Fields("Amount").Value
                    Else
                        I1 = 0
                    End If

                    ' Type1 5 is the SEC SALE section. The first row of this section for an HQ
                    ' in each month column adds the carried ClCredit into I1 of an A row (or takes
                    ' it from a B or D row, which is subtracted) and then follows its own Type2
                    ' rule, so the opening stock is always added. Setting CrCols to 5 stops a
                    ' second fold in that month. For example, a carried 500 followed by an A row
                    ' of 200 adds 700 to that month's cell.
                    If ClDebit > 0 Then
                        If RSTemp.Fields("Type1").Value = 5 Then
                            If CrCols = 0 Then
                                If RSTemp.Fields("Type2").Value = "A" Then I1 = Val(I1) + Val(ClCredit) Else I1 = Val(I1) - Val(ClCredit)
                                CrCols = 5
                                ClCredit = 0
                            End If
                        End If

                        ' A adds the amount to the month cell and to the TOTAL column. B subtracts
                        ' from both. C only accumulates into ClCredit and shows in no cell. D
                        ' subtracts like B and also adds its counted amount to ClCredit.
                        ' RowMonthTotal and ColMonthTotal use index column minus 1 and take the
                        ' same change as the cells.
                        If RSTemp.Fields("Type2").Value = "A" Then
                            ' The cell is updated in two steps: first the raw sum, then a
                            ' reformat. The format has no thousands separator, so Val can read the
                            ' cell back whole. For example, "1234.50" reads as 1234.5, while
                            ' "1,234.50" would read as 1.
                            .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit, Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit)) + Val(I1))
                            .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit, Format(Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit)), "########0.00"))
                            RowMonthTotal(ClDebit - 1) = Val(RowMonthTotal(ClDebit - 1)) + Val(I1)
                            ColMonthTotal(ClDebit - 1) = Val(ColMonthTotal(ClDebit - 1)) + Val(I1)
                            ' The TOTAL column moves with each A row, so it equals the sum of the
                            ' month cells in this HQ row.
                            ClDebit1 = .MSHFlexGrid1.get_Cols - 1
                            .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit1, Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit1)) + Val(I1))
                            .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit1, Format(Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit1)), "########0.00"))
                            RowMonthTotal(ClDebit1 - 1) = Val(RowMonthTotal(ClDebit1 - 1)) + Val(I1)
                            ColMonthTotal(ClDebit1 - 1) = Val(ColMonthTotal(ClDebit1 - 1)) + Val(I1)

                        Else
                            If RSTemp.Fields("Type2").Value = "B" Then
                                .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit, Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit)) - Val(I1))
                                .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit, Format(Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit)), "########0.00"))
                                RowMonthTotal(ClDebit - 1) = Val(RowMonthTotal(ClDebit - 1)) - Val(I1)
                                ColMonthTotal(ClDebit - 1) = Val(ColMonthTotal(ClDebit - 1)) - Val(I1)
                                ClDebit1 = .MSHFlexGrid1.get_Cols - 1
                                .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit1, Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit1)) - Val(I1))
                                .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit1, Format(Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit1)), "########0.00"))
                                RowMonthTotal(ClDebit1 - 1) = Val(RowMonthTotal(ClDebit1 - 1)) - Val(I1)
                                ColMonthTotal(ClDebit1 - 1) = Val(ColMonthTotal(ClDebit1 - 1)) - Val(I1)
                            Else
                                If RSTemp.Fields("Type2").Value = "C" Then
                                    ClCredit = Val(ClCredit) + Val(I1)
                                Else
                                    ' A D row lowers the month and TOTAL by its value and carries
                                    ' that value into the next month. For example, with 500
                                    ' carried in, March sales of 2000 then credit 100 then
                                    ' inventory 300 give 2500 - 100 - 300 = 2100, and 300 is
                                    ' carried into April.
                                    If RSTemp.Fields("Type2").Value = "D" Then
                                        .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit, Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit)) - Val(I1))
                                        .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit, Format(Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit)), "########0.00"))
                                        RowMonthTotal(ClDebit - 1) = Val(RowMonthTotal(ClDebit - 1)) - Val(I1)
                                        ColMonthTotal(ClDebit - 1) = Val(ColMonthTotal(ClDebit - 1)) - Val(I1)
                                        ' The carry takes the raw Amount field, not I1, so stock
                                        ' already folded into I1 is not carried twice. CInt rounds
                                        ' it to a whole number.
                                        ClCredit = CInt(Val(ClCredit) + Val(RSTemp.Fields("Amount").Value & ""))
                                        ClDebit1 = .MSHFlexGrid1.get_Cols - 1
                                        .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit1, Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit1)) - Val(I1))
                                        .MSHFlexGrid1.set_TextMatrix(CountRow, ClDebit1, Format(Val(.MSHFlexGrid1.get_TextMatrix(CountRow, ClDebit1)), "########0.00"))
                                        RowMonthTotal(ClDebit1 - 1) = Val(RowMonthTotal(ClDebit1 - 1)) - Val(I1)
                                        ColMonthTotal(ClDebit1 - 1) = Val(ColMonthTotal(ClDebit1 - 1)) - Val(I1)
                                    End If
                                End If
                            End If

                        End If
                    Else
                        ' When the month has no grid column, only C rows have an effect, adding to
                        ' the carry. This is how the inventory of the month before the range
                        ' reaches the first reported month.
                        If RSTemp.Fields("Type2").Value = "C" Then
                            ClCredit = Val(ClCredit) + Val(I1)
                        End If
                    End If

                    RSTemp.MoveNext()
                End While

                ' After the last record, the final area total is written in bold, again only when
                ' that area had more than one HQ and area totals were requested.
                If pcount1 > 1 Then
                    If MHArray = 1 Then
                        CountRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = CountRow + 1
                        .MSHFlexGrid1.row = CountRow
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(CountRow, 0, "AREA TOTAL : ")
                        For J = 1 To .MSHFlexGrid1.get_Cols - 1
                            .MSHFlexGrid1.row = CountRow
                            .MSHFlexGrid1.col = J
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(CountRow, J, Format(Val(RowMonthTotal(J - 1)), "########0.00"))
                        Next
                    End If
                End If
                ' The first record raises hqrttlcount for both a section and an area, so whenever
                ' any record was read it is at least 2 here. The final section total is then
                ' written below one blank spacer row, in yellow.
                If hqrttlcount > 1 Then
                    CountRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = CountRow + 1
                    CountRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = CountRow + 1
                    .MSHFlexGrid1.row = CountRow
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(CountRow, 0, MTypeCaption2)
                    For J = 1 To .MSHFlexGrid1.get_Cols - 1
                        .MSHFlexGrid1.row = CountRow
                        .MSHFlexGrid1.col = J
                        .MSHFlexGrid1.cellbackcolor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(CountRow, J, Format(Val(ColMonthTotal(J - 1)), "########0.00"))
                    Next
                End If
            End If

            ' The report recordset is closed if it is still open, and the reference is then
            ' released.
            If Not IsNothing(RSTemp) Then
                If RSTemp.State = 1 Then RSTemp.Close()
                RSTemp = Nothing
            End If

            ' One spare row is appended at the end, the header is fixed as the top row, and the
            ' cursor is placed on the first amount cell.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)

            ' The caption shows the range actually used, after any substitution from the company
            ' year or the date dialog.
            .Label3.Text = "Master Monthly [AREA / HQtr] Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "|| Master Monthly HQtr Wise (Other Report) ||"

            ' mypg1 stays 0 when the query returned no rows, because the progress window is opened
            ' only on the first record.
            pmsCloseProcess(mypg1)
            .Show()
            ' The user log records the form title and the first 200 characters of the caption for
            ' the operator passed in.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With

        ' The connection is closed on this normal path as well, and a full garbage collection is
        ' forced after the recordset reference is dropped.
        Cn.Close()
        RSTemp = Nothing
        GC.Collect()

    End Function
End Class
