Imports VB = Microsoft.VisualBasic
Imports System
Imports ADODB
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Data.SqlClient

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with one row per sample bill for the parties in P_TPROD1 dated
    ''' between p_Dt1 and p_Dt2, then adds a totals row, shows the form and logs the run. cdt1 and
    ''' cdt2 are used only for the captions, and the query uses the p_Dt strings. Only when
    ''' letterformat is 0 does the loop drive the progress window and check for a cancel.
    ''' </summary>
    Public Sub K_Disp_ReportSAMPLEB(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' While this is in force, a statement that raises an error is skipped and the next one
        ' runs, so a bad field value leaves its cell or running total unchanged instead of
        ' stopping the report.
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim vadotype As String
        Dim CN As Connection
        Dim RS As Recordset
        Dim RN As Recordset
        Dim RM As Recordset
        Dim vFn As String
        Dim Bodyvar As String
        Dim TOTa As Double
        Dim TOTP As Double
        Dim TOtal As Long
        Dim mInvNo As String

        Dim PP As Double
        Dim ITM As Double
        Dim ED As Double
        Dim qtot As Double
        Dim it As Long
        Dim mFormname As String
        Dim pNew As Boolean
        Dim P_TPROD() As String
        Dim j As Long
        Dim d As Long
        Dim qty As Double
        Dim ctemp As String
        Dim gtot As Long
        Dim c1tot As Double
        Dim c2tot As Double
        Dim c3tot As Double
        Dim c4tot As Double
        Dim c5tot As Double
        Dim c6tot As Double
        Dim c7tot As Double
        Dim Ocnt As Double
        Dim prevcomp As String
        Dim vmemname As String
        Dim cmem As String
        Dim cmemselect As String
        Dim RC As Recordset
        Dim RB As Recordset
        Dim RBO As Recordset
        Dim tacno As String
        Dim party As String
        Dim RBR As Recordset
        Dim RP As Recordset
        Dim RD As Recordset
        Dim label1 As String
        Dim RBO1 As Recordset
        Dim RBO2 As Recordset
        Dim RCC As Recordset
        Dim Xtype() As String
        Dim count1 As Long
        Dim MRSG As Long
        Dim INV_NO As String
        Dim lblhead As String
        Dim RDD As Recordset
        Dim FRST As Long
        Dim tname As String
        Dim brand As String
        Dim temp1 As String
        Dim Ledger As Boolean
        Dim RSS As Recordset
        Dim cross As String
        Dim train1 As Boolean
        Dim totaldis As Double
        Dim totadis As Double
        Dim x As Long
        Dim RR As Recordset
        Dim a6 As Long
        Dim a7 As Long
        Dim dscrpt As String
        Dim vCatg As String
        Dim lblconsigment As String
        Dim newcount As Long
        Dim nn As Integer
        Dim mCount As Integer
        Dim newname As Object
        Dim mobile As String
        Dim eff As Boolean
        Dim GCross As Double
        Dim totalamt As Double
        Dim test As Boolean
        Dim testCNT As Long
        Dim Tdtype As Double
        Dim Adtype As Double
        Dim Svtype As Double
        Dim ItemVat As Double
        Dim vitem_main As String
        Dim NoProdWTax As String
        Dim NoProdWTax_Value As Long
        Dim qty1 As String
        Dim temp As Long
        Dim temp2 As Long
        Dim ff_prodcode As String
        Dim molktype As String
        Dim RFCLDG As Recordset
        Dim partyname As String
        Dim ledger_type As String
        Dim vposname As String
        Dim vphoneno As String
        Dim vCustname As String
        Dim vproduct As String
        Dim chemistName As String
        Dim vloname As String
        Dim vlopname As String
        Dim vlophoneno As String
        Dim vType As String
        Dim vCustType As String
        Dim vCustTypeCnt As Long
        Dim strRpt As String
        Dim vTitleData As String
        Dim CompanyStr As String
        Dim vAttn As String
        Dim vReportName As String
        Dim RptDBData As String
        Dim recpothrs As String
        Dim vbClr As System.Drawing.Color
        Dim vSFCode As String
        Dim vSF_Sup_cat As String
        Dim vRecData As String
        Dim vCustCaption As String
        Dim vSf As String
        Dim echk As Boolean
        Dim vPrefix As String
        Dim vSQL1 As String
        Dim vexecute As String
        Dim mname As String
        Dim VProdCode_1 As String
        Dim Idx_1 As Integer
        Dim l_Idx_1 As Integer
        Dim iCnt_1 As Integer

        Dim vFFCode As String
        Dim OtherF_1 As String
        Dim AdjF_1 As String
        Dim DiscF_1 As String
        Dim PayF_1 As String
        Dim NoteF_1 As String
        Dim PrevF_1 As String
        Dim CrF_1 As String
        Dim DrF_1 As String
        Dim vno As Integer
        Dim vcount As Integer
        Dim aa As Integer
        Dim BB As Integer
        Dim vDline As String


        ' One connection serves both the bill query and the quantity query for each bill. It is
        ' closed at the end, and also on the cancel path.
        CN = New Connection
        CN.Open(constring)

        Dim vSQL As String
        Dim idx As Integer
        Dim RS1 As New Recordset
        Dim l_idx As Integer
        Dim Pname As String
        Dim vprodtcount As Integer
        Dim rounding, rounding1 As Boolean
        Dim PtrRd As Double
        Dim VPurchtype As String
        Dim vPTCnt As Long

        Dim RSD As Recordset
        Dim carry1 As Boolean
        Dim outputpath As String
        Dim Lgcnt As Long
        Dim vrow As Long
        Dim RSP As Recordset
        Dim rscheck As Boolean
        Dim sno As Integer
        Dim TOTH As Double


        Dim COmplimentary_flag, Manufact_flag, Category_flag As Boolean
        Dim mGroupname, mPolicy2, mPolicy1 As String
        Dim RBO4 As Recordset
        Dim ColHead As Boolean
        Dim disname As String
        Dim Adj_Concept As Boolean
        Dim confact As Double
        Dim dis As String
        Dim RHD As Recordset
        Dim vdlno As Long
        Dim defect As Boolean

        Dim mColno As Integer
        Dim rfndlgst As Boolean
        Dim cf As Short
        Dim tmpLen As Integer
        Dim TMPORD As String
        Dim rsRFC As Recordset
        Dim vShwNettAmt As Boolean
        Dim tots As Double
        Dim recdlgst As Boolean
        Dim TotDS As Double
        Dim vPFamver As Boolean
        Dim vFamname As String
        Dim vFamcode As String

        Dim vTempDate As String
        Dim RFC3 As Recordset
        Dim RFCT3 As Recordset
        Dim hold_ledger_type As String
        Dim vamt As Double
        Dim vshowdate As Boolean
        Dim vHoldTotal As Double
        Dim F_Dt1 As Date
        Dim F_Dt2 As Date
        Dim Rst_cntName As Recordset
        Dim JJ As Integer
        Dim PBrand As String
        Dim PBrand_rd As String
        Dim rPname As String
        Dim vRptOrder As Boolean
        Dim vNo_of_Count As Integer
        Dim vValue As Integer
        Dim vRptName As String
        Dim vcase As String
        Dim vundCnt As Long
        Dim vRpath As String
        Dim vStockvalue As Double
        Dim vRecvalue As Double
        Dim vStkTotvalue As Double
        Dim vStockValue_1 As Double
        Dim vRecValue_1 As Double
        Dim vTempAmt1 As Double
        Dim vStockValue_2 As Double
        Dim vRecValue_2 As Double
        Dim vTempAmt2 As Double
        Dim vBatchCode As String
        Dim vuom As String
        Dim Retval_ARR() As String
        Dim validity As String
        Dim vRunningtot As Double
        Dim vOpenval As String
        Dim vopqty As String
        Dim vRunningopqty As Double
        Dim VRunningtotval As Double
        Dim subtot As Double
        Dim stktopr As Double
        Dim netopr As Double
        Dim SubTopr As Double
        Dim vFFlag As Boolean
        Dim Canload As Boolean
        Dim prodcatg As Boolean
        Dim tax As Double
        Dim Ptr As Double
        Dim Qty_Disp As String
        Dim BCode As String
        Dim vPageHead As Boolean
        Dim Col_width As Single
        Dim vLedgHead As Boolean
        Dim vtpr As Double
        Dim vnet As Double
        Dim vLine As Boolean
        Dim vTotValue As Double

        Dim RD1 As Recordset
        Dim Fcompcnt As Long
        Dim vshort As Boolean
        Dim temp_code As String
        Dim vRmax As Double
        Dim vno_return As Boolean
        Dim vtaxpresentday As String
        Dim tax1 As Double
        Dim vprodrow As Double
        Dim TMPNAME As String
        Dim vdisc As Double
        Dim vlan As Boolean
        Dim strmailbody As String
        Dim vBodystring As String
        Dim RS4 As Recordset
        Dim RS5 As Recordset
        Dim COUNT1HO As Long
        Dim COUNT2HO As Long
        Dim vPrintd As Boolean
        Dim vgst As Double
        Dim totamt As Double
        Dim COUNT3HO As Long
        Dim vcfld As Integer
        Dim vHead As Boolean
        Dim vallct As Boolean
        Dim newdate As String
        Dim new_Cproduct As String
        Dim dailysale, monthlysale, bothsale As Boolean
        Dim dcount As Integer
        Dim mcolset As Integer
        Dim vPcode As Boolean
        Dim vOpt As Boolean
        Dim ccompcnt As Long
        Dim NEWSALES As Boolean
        Dim RS7AS As Recordset
        Dim RS7AA As Recordset
        Dim vacno As String
        Dim vFCompname As String
        Dim from_date As Object
        Dim to_date As Object
        Dim decl As Boolean
        Dim vdiscount As Double
        Dim gst_total As Double
        Dim vRank As Boolean
        Dim vlastslno As Long
        Dim vlastProddesc As String
        Dim vlastprodheader As String
        Dim compCount As Long
        Dim IV As Long
        Dim l_constring As String
        Dim RSF As Recordset
        Dim RSFF As Recordset
        Dim rsConfig As ADODB.Recordset
        Dim vinvform As Boolean
        Dim vcompcntname As String
        Dim vclsHead As String
        Dim vcompcnttext As String
        Dim vcompcnthead As String
        Dim dis2 As Double

        Dim CFFN As Integer
        Dim set_focus As Boolean
        Dim ares2 As Long
        Dim PBCnt As Long
        Dim vPLfDate1 As Date
        Dim vPLfDate2 As Date
        Dim vFlg As Integer
        Dim vgetsample As New ADODB.Recordset
        Dim strCurLoc As String
        Dim vCnt As Integer
        Dim Gst_amt As Double
        Dim Repname As String
        Dim vuser As New ADODB.Recordset
        Dim rsSampBill As New ADODB.Recordset
        Dim strPcode As String
        Dim validfrom As Date
        Dim Totaldisamt As Double
        Dim totaltaxamt As Double
        Dim TotGro As Double
        Dim Totc1 As Double
        Dim INPUT_VALUE_seperate() As String
        Dim get_idx As Integer
        Dim MCnt As Integer
        Dim totquantity As Double

        ' The label font is rebuilt from its current name and size, so only the weight changes to
        ' bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The captions show the dates as day/month/year from cdt1 and cdt2, while the query below
        ' takes p_Dt1 and p_Dt2 exactly as given.
        myform.Label3.Text = "Bill Wise Sample Report From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        myform.Text = "Bill Wise Sample Report "

        Dim TempSF As ADODB.Recordset
        Dim Parent_code As String
        Dim strEx As String
        Dim q As Long
        ' Cutting the grid back to one row and one column drops whatever an earlier report left in
        ' it before the new layout is set.
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(1)
        Dim RSGID As Recordset
        Dim PartyDtl As New Recordset
        Dim pc_Proddt As Recordset


        Dim vFiledName As String

        Dim vTitle As String
        ' P_TPROD1 goes straight inside IN(...), so it must already be a comma-separated list of
        ' party codes, and the two date strings sit unchanged between # delimiters. The LEFT JOIN
        ' keeps a bill whose party code has no party row, with an empty name and city. Rows come
        ' in date order, then by bill number.
        vSQL = "SELECT sample.*,party.pname,party.city " & _
        "FROM sample LEFT JOIN PARTY ON party.pcode=sample.pcode " & _
        "WHERE SAMPLE.PCODE IN(" & P_TPROD1 & ") AND SAMPLE.INVDATE  between # " & p_Dt1 & "# and # " & p_Dt2 & "#  order by invdate, invno"

        ' A static cursor is used because RecordCount below must give the real number of bills to
        ' size the grid before the loop.
        PartyDtl.Open(vSQL, CN, CursorTypeEnum.adOpenStatic)

        Dim hd() As String
        Dim lindex As Object
        ' ReDim (12) gives indexes 0 to 12. The grid gets UBound = 12 columns, numbered 0 to 11,
        ' which matches the twelve headings, and hd(12) stays empty.
        ReDim hd(12)
        hd(0) = "Sample No"
        hd(1) = "Date"
        hd(2) = "Party Name"
        hd(3) = "City"
        hd(4) = "Amt"
        hd(5) = "Qty"
        hd(6) = "Disc"
        hd(7) = "Tax"
        hd(8) = "Cash Disc"
        hd(9) = "Others Adj."
        hd(10) = "Gross"
        hd(11) = "Remarks"
        With myform
            vCnt = PartyDtl.RecordCount
            vcfld = PartyDtl.Fields.Count
            ' The grid needs one header row plus one row per bill. For example, 40 bills give 41
            ' rows, and mCount fills rows 1 to 40.
            .MSHFlexGrid1.Rows = vCnt + 1
            .MSHFlexGrid1.set_Cols(UBound(hd))
            For lindex = 0 To UBound(hd) - 1
                .MSHFlexGrid1.Row = 0
                .MSHFlexGrid1.Col = lindex
                .MSHFlexGrid1.Text = hd(lindex)
                ' Every column starts at 1500, and the lines after the loop widen or narrow the
                ' ones that need a different size.
                .MSHFlexGrid1.set_ColWidth(lindex, 1500)
            Next lindex
            .MSHFlexGrid1.set_ColWidth(0, 1200)
            .MSHFlexGrid1.set_ColWidth(1, 1200)
            .MSHFlexGrid1.set_ColWidth(2, 3500)
            .MSHFlexGrid1.set_ColWidth(11, 4000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)

            mCount = 0

            Dim PartyDtlCount As Long
            ' With no bills this loop never runs: the grid keeps only its header, and the totals
            ' row shows 0.00 in each money column and "Total: 0".
            While PartyDtl.EOF = False
                ' The progress window is used only when letterformat is 0. Otherwise vFlg stays 0
                ' and the loop never checks for a cancel.
                If letterformat = 0 Then
                    ' AbsolutePosition is 1 for the first bill, which calls pmsSetProcess with the
                    ' wait message and title and keeps the returned vFlg. Each later bill passes
                    ' vFlg to pmsProcessStatus. A True result closes the recordset and connection
                    ' and leaves with the rows filled so far, and the form is not shown.
                    idx = PartyDtl.AbsolutePosition
                    PartyDtlCount = idx
                    vType = "SAMPLE REPORT FROM " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(PartyDtlCount) = 1 Then
                        vFlg = pmsSetProcess("Please Wait !!! Preparing Report.....", vType)
                    Else
                        If pmsProcessStatus(vFlg, "") Then
                            PartyDtl.Close()
                            CN.Close()
                            Exit Sub
                        End If
                    End If
                    vTitle = "Gathering Information....."
                End If

                ' mCount tracks the grid row, so bill n lands in row n, just under the header.
                mCount = mCount + 1

                .MSHFlexGrid1.set_TextMatrix(mCount, 0, PartyDtl.Fields("invno").Value)
                .MSHFlexGrid1.set_TextMatrix(mCount, 1, Format(PartyDtl.Fields("invdate").Value, "dd/MM/yy"))
                .MSHFlexGrid1.set_TextMatrix(mCount, 2, PartyDtl.Fields("pname").Value)
                .MSHFlexGrid1.set_TextMatrix(mCount, 3, PartyDtl.Fields("city").Value)
                ' Each money column is written with two decimals and added to its own running
                ' total for the totals row. The quantity in column 5 is shown per bill but is not
                ' totalled.
                .MSHFlexGrid1.set_TextMatrix(mCount, 4, Format(PartyDtl.Fields("total").Value, "#######0.00"))
                Totc1 = Totc1 + PartyDtl.Fields("total").Value
                ' The bill number is quoted with any apostrophe doubled, so a value containing one
                ' still forms a valid string literal. SUM adds the quantities of all detail lines
                ' of that bill.
                vSQL = "select sum(sampledetail.quantity) as qty from sampledetail where sampledetail.invno in('" & Replace(PartyDtl.Fields("invno").Value & "", "'", "''") & "')"
                ' RS1 is reused for every bill, so it is closed after each read before the next
                ' bill opens it again.
                RS1.Open(vSQL, CN, CursorTypeEnum.adOpenStatic)
                If RS1.RecordCount > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(mCount, 5, RS1.Fields("qty").Value)
                End If
                RS1.Close()
                .MSHFlexGrid1.set_TextMatrix(mCount, 6, Format(PartyDtl.Fields("prodwisediscount").Value, "#######0.00"))
                vdisc = vdisc + PartyDtl.Fields("prodwisediscount").Value
                .MSHFlexGrid1.set_TextMatrix(mCount, 7, Format(PartyDtl.Fields("prodwisetax").Value, "#######0.00"))
                gst_total = gst_total + PartyDtl.Fields("prodwisetax").Value
                .MSHFlexGrid1.set_TextMatrix(mCount, 8, Format(PartyDtl.Fields("cashdiscount").Value, "#######0.00"))
                Totaldisamt = Totaldisamt + PartyDtl.Fields("cashdiscount").Value
                .MSHFlexGrid1.set_TextMatrix(mCount, 9, Format(PartyDtl.Fields("frieght").Value, "#######0.00"))
                totaltaxamt = totaltaxamt + PartyDtl.Fields("frieght").Value
                .MSHFlexGrid1.set_TextMatrix(mCount, 10, Format(PartyDtl.Fields("gross").Value, "#######0.00"))
                TotGro = TotGro + PartyDtl.Fields("gross").Value
                .MSHFlexGrid1.set_TextMatrix(mCount, 11, PartyDtl.Fields("remarks").Value)
                ' MCnt rises once per bill, just like mCount, and becomes the bill count shown in
                ' the totals row.
                MCnt = MCnt + 1
                PartyDtl.MoveNext()
            End While
            ' Three extra rows go after the bills, and the totals use the middle one, leaving a
            ' blank row on each side. For example, 40 bills give 41 rows, then 44 rows, with the
            ' totals in row 42.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 4, Format(Totc1, "#######0.00"))
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 6, Format(vdisc, "#######0.00"))
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 7, Format(gst_total, "#######0.00"))
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 8, Format(Totaldisamt, "#######0.00"))
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 9, Format(totaltaxamt, "#######0.00"))
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 10, Format(TotGro, "#######0.00"))
            ' CellBackColor colours only the current cell, so Row and Col are set first to mark
            ' just the cell that holds "Total:" and the bill count.
            .MSHFlexGrid1.row = .MSHFlexGrid1.Rows - 2
            .MSHFlexGrid1.col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 2, "Total: " & MCnt)
            myform.Show()
            ' One fixed row keeps the headings in view, and two fixed columns keep the sample
            ' number and date in view when the grid scrolls sideways.
            myform.MSHFlexGrid1.FixedRows = 1
            myform.MSHFlexGrid1.FixedCols = 2
            myform.MSHFlexGrid1.Focus()
            ' This runs whatever letterformat is, and vFlg is still 0 when letterformat is not 0.
            Call pmsCloseProcess(vFlg)
            ' The log receives the form caption and at most the first 200 characters of the
            ' heading label, which carries the date range.
            Call WriteUserlog(.Text, Mid$(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        ' This is reached only when the loop ran to its end, because the cancel path closes both
        ' objects itself before leaving.
        PartyDtl.Close()
        CN.Close()
    End Sub

End Class
