' Collects the inputs for the MSR-wise sales versus target report and then runs it. It first
' settles a date range, using the passed dates, the company year or a date dialog, and derives
' month-boundary dates from it. It then fills the SK_FrmCusparty selection dialog through
' Sk_LoadCusparty and reads its grids back into MSR lists, option flags and a rate basis. If
' product levels exist and the user asks for it, a second dialog collects category codes. The
' results are pushed as a new row of DispRecord and passed to SK_MSRWiseSalevsTarget_100210. The
' updated stack counter and array come back in a ListDictionary.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports System.Collections.Specialized

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' DispStack is passed ByVal, so incrementing it changes only the local copy, and the caller
    ''' gets the new count from key "1" of the returned dictionary. DispRecord is an array, so
    ''' writes to its elements reach the caller's array.
    ''' </summary>
    Function SK_MSRWiseSalevsTarget_100210_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String) As Object

        ' With this in place, a runtime error such as a failed query or an empty grid cell moves
        ' on to the next statement instead of ending the function, so later values can stay at
        ' their defaults.
        On Error Resume Next
        Dim udate As Object
        Dim TDayUseReportDate As Object
        Dim tDate1 As Object
        Dim TDate2 As Object

        Dim tyear As Object
        Dim cYear As Object
        Dim th_cdt1 As Object
        Dim timon As Object
        Dim t_cdt1 As Object
        Dim F_cdt2 As Object
        Dim g_cdt1 As Object

        Dim Logic As Object
        Dim ARepByMsg As Object
        Dim DescTX As Object
        Dim DescCD As Object

        Dim sSql As Object
        Dim Orderqu As Object
        Dim actrate As Object
        Dim msrInvFlag As Object

        Dim Sql1 As Object
        Dim Sql2 As Object
        Dim OrderqueLabel As Object
        Dim DescTXLabel As Object

        Dim i As Object
        Dim GrCode As Object

        Dim condValue As Object

        Dim COMPANY As Object
        Dim CountCheckLevel As Object
        Dim CategoryWise As Object

        Dim msrwisetarget As Object

        Dim clsPmsError As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' The dialog-driven exits below close this connection before leaving, and so does the
        ' normal path after the report call.
        cn.Open(constring)
        Dim rsprodlevel As New ADODB.Recordset
        Dim rsMonthWise As New ADODB.Recordset

        ' cdt1 and cdt2 are not locals of this function, so the date range set here is stored
        ' outside the call.
        cdt1 = cddt1
        cdt2 = cddt2


        ' Outside universal-date mode, a passed date that is not a date or formats as "12:00:00
        ' AM" (a bare default Date) falls back to the company's yearfrom/yearto. The date dialog
        ' is shown in every case, and a return of 5 ends the function with no result.
        If (UseReportDateUniv = False) Then ''''' NOT USING UNIV DATE
            Dim rscomp As New ADODB.Recordset
            COMPANY = "SELECT yearfrom, yearto,prefix From company"
            rscomp.Open(COMPANY, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscomp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscomp.Fields("yearto").Value
                cdt1.AddDays(+1)

                h_cdt1 = rscomp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscomp.Close() : rscomp = Nothing
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If

        Else
            ' In universal-date mode the dialog is shown only when one of the dates is unusable.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' udate and TDayUseReportDate are the start and end dates as MM/dd/yyyy strings.
        udate = Format(cdt1, "MM/dd/yyyy")
        TDayUseReportDate = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2

        ' Without both dates the function returns Nothing and runs no report.
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If
        tyear = Format(cdt1, "MM")
        cYear = Format(cdt1, "yyyy")
        ' tDate1 is the first day of the month before the start month. A start in month 3 gives
        ' day 1 of month 2. A start in month 1 gives DateSerial(year, 0, 1), which rolls back to
        ' month 12 of the previous year.
        tDate1 = DateSerial(Val(cYear), Val(tyear) - 1, 1)
        tDate1 = Format(tDate1, "MM/dd/yyyy")

        th_cdt1 = Format(cdt1, "MM")
        t_cdt1 = Format(cdt1, "yyyy")
        ' TDate2 is the day before the first of the start month, which is the last day of the
        ' previous month. A start in month 3 of a leap year gives day 29 of month 2.
        TDate2 = DateSerial(Val(t_cdt1), Val(th_cdt1), 1).AddDays(-1)
        TDate2 = Format(TDate2, "MM/dd/yyyy")

        timon = Format(cdt2, "MM")
        g_cdt1 = Format(cdt2, "yyyy")
        ' F_cdt2 is the first day of the end date's month. It goes to the report call but is not
        ' stored in DispRecord.
        F_cdt2 = DateSerial(Val(g_cdt1), Val(timon), 1)
        F_cdt2 = Format(F_cdt2, "MM/dd/yyyy")

        ' ARepByMsg lists two choices, and grid 1 rows 1 and 2 are read back after the dialog to
        ' build Sk_Y_x2.
        ARepByMsg = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        sSql = "SELECT"

        Orderqu = "3000"
        DescTX = "1"
        ' Sql1 fills the MSR list in name order. Column 2 of grid 2 is later taken as the value
        ' quoted into msrNot.
        Sql1 = "Select msrname,msrno,pcode From msr Order By msrname"
        Sql2 = "M.S.R NAME,NO,PCODE"
        OrderqueLabel = "3000,1,1"
        DescTXLabel = "1,1,1"

        ' Eight option labels are listed here; grid 3 rows 1 to 8 are read back as the eight flags
        ' further down.
        DescCD = "AMOUNT IN QTY TOTAL,ROUNDED AMT FIGURE,PRINT ASM NAME,PRINT HQR NAME,AMOUNT IN QTY-GROUP%,|SL|USE CURR INVENTORY(CUMM SEC),USE MSR-TO-MSR CONVERSION,|SL|MONTH WISE SECONDARY CAL"

        Dim Table_Name_ases1 As Object
        Dim Ctrate1 As Object
        Dim DescCD1 As Object
        Dim TmpSimpleReportCaption As String
        Dim countLevelproducts As Object

        Table_Name_ases1 = "SELECT"
        Ctrate1 = "3500"
        condValue = "1"
        ' Eight rate labels are listed here; grid 4 rows 1 to 8 are read back to set Logic.
        DescCD1 = "|SL|TRANSACTED RATE,PURCHASE RATE,SALE RATE,MSR RATE,INST RATE,TRADE RATE,MRP,INVENTORY RATE"

        Dim tableFields1 As Object
        Dim ConHeading1 As Object
        Dim Whereclause1 As Object

        tableFields1 = "SELECT"
        ConHeading1 = "3000"
        Whereclause1 = "1"

        Dim NoCat As Object
        Dim msrNot As Object

        Dim Sk_Y_x2 As Object
        ' A static cursor is used because it gives a real RecordCount. A nonzero count adds the
        ' category caption and allows the second dialog.
        rsprodlevel.Open("Select * From LevelProducts", cn, ADODB.CursorTypeEnum.adOpenStatic)
        countLevelproducts = rsprodlevel.RecordCount
        rsprodlevel.Close()
        If countLevelproducts > 0 Then
            TmpSimpleReportCaption = "PRODUCT CATEGORY SELECTION"
        Else
            TmpSimpleReportCaption = ""
        End If

        ' The dialog is filled and shown here, and every value used afterwards is read from
        ' SK_FrmCusparty's grids and controls.
        Sk_LoadCusparty(ARepByMsg, 1, sSql, Orderqu, DescTX, 1, cn, 0, "LESS BY%", TmpSimpleReportCaption, Sql1, 0, Sql2, OrderqueLabel, DescTXLabel, 1, cn, DescCD, 1, Table_Name_ases1, Ctrate1, condValue, 1, cn, DescCD1, 1, tableFields1, ConHeading1, Whereclause1, 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        End If

        ' A grid with only one row holds just its header, so there is nothing to select and the
        ' function exits.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        ' Cell text is compared with 1 loosely under Option Strict Off. Row 1 alone gives 1, row 2
        ' alone gives 2, and both or neither give 3.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                Sk_Y_x2 = 3
            Else
                Sk_Y_x2 = 1
            End If

        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                Sk_Y_x2 = 2
            Else
                Sk_Y_x2 = 3
            End If
        End If

        ' NoCat becomes 5 as soon as any MSR row is ticked. When it stays 0, the next loop takes
        ' every row.
        NoCat = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

            If (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1) Then
                NoCat = 5
                Exit For

            End If
        Next
        ' msrNot starts as Nothing, which compares equal to "", so the first value gets no leading
        ' comma. Ticked rows holding A and B produce 'A','B', ready for an SQL IN list.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If (NoCat = 0 Or SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1) Then
                If msrNot = "" Then
                    msrNot = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                Else
                    msrNot = msrNot & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                End If
            End If
        Next

        Dim msrurbantarget As Object
        Dim msrtargetflatrate As Object
        Dim msrtargetper As Object
        Dim msrtargetsalesofficerate As Object
        Dim msrtargetslabwise As Object
        Dim msrtargetFigure As Object

        Dim msrtargetratewise As Object

        msrtargetFigure = Val(SK_FrmCusparty.Text1.Text)
        CountCheckLevel = 0

        ' Each of grid 3's first eight rows becomes a 0/1 flag, with 1 only when the cell reads 1.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then msrwisetarget = 1 Else msrwisetarget = 0
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then msrurbantarget = 1 Else msrurbantarget = 0
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then msrtargetflatrate = 1 Else msrtargetflatrate = 0
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(4, 1) = 1 Then msrtargetper = 1 Else msrtargetper = 0

        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(5, 1) = 1 Then msrtargetsalesofficerate = 1 Else msrtargetsalesofficerate = 0
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(6, 1) = 1 Then msrtargetslabwise = 1 Else msrtargetslabwise = 0
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(7, 1) = 1 Then msrtargetratewise = 1 Else msrtargetratewise = 0
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(8, 1) = 1 Then msrInvFlag = 1 Else msrInvFlag = 0

        ' Each ticked row overwrites Logic, so it ends as the number of the last ticked row from 1
        ' to 8. If no row is ticked it stays unset, and CStr gives "" later.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then Logic = 1
        actrate = "PRODUCT.PURCHASERATE"
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then Logic = 2
        actrate = "PRODUCT.PURCHASERATE"
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then Logic = 3
        actrate = "PRODUCT.SALERATE"
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(4, 1) = 1 Then Logic = 4
        actrate = "PRODUCT.MSRRATE"
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(5, 1) = 1 Then Logic = 5
        actrate = "PRODUCT.INSTRATE"
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(6, 1) = 1 Then Logic = 6
        actrate = "PRODUCT.TradeRATE"
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(7, 1) = 1 Then Logic = 7
        actrate = "PRODUCT.Mrp"
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(8, 1) = 1 Then Logic = 8
        actrate = "PRODUCT.SALERATE"

        ' The category dialog runs only when LevelProducts has rows and Check1 was ticked in the
        ' first dialog. The same variables are refilled to describe four category levels, and each
        ' level's query also returns its parent level number.
        If Val(countLevelproducts) > 0 And SK_FrmCusparty.Check1.Checked Then
            ARepByMsg = "Select Sname,Sno From ProdLevel1 Order By Sname"
            sSql = "CATEGORY-LEVEL1,NO"
            Orderqu = "3000,1"
            DescTX = "1,1"
            Sql1 = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname::2=1"
            Sql2 = "CATEGORY-LEVEL2,NO,Level1no"
            OrderqueLabel = "3000,1,1"
            DescTXLabel = "1,1,1"

            DescCD = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname::2=1"
            Table_Name_ases1 = "CATEGORY-LEVEL3,NO,Level2no"
            Ctrate1 = "3000,1,1"
            condValue = "1,1,1"

            DescCD1 = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname::2=1"
            tableFields1 = "CATEGORY-LEVEL4,NO,Level3no"
            ConHeading1 = "3000,1,1"
            Whereclause1 = "1,1,1"

            SK_FrmCusparty.Check1.Checked = True

            Sk_LoadCusparty(ARepByMsg, 0, sSql, Orderqu, DescTX, 1, cn, 0, "", "GROUP BY PRODUCT CATEGORY", Sql1, 0, Sql2, OrderqueLabel, DescTXLabel, 1, cn, DescCD, 0, Table_Name_ases1, Ctrate1, condValue, 1, cn, DescCD1, 0, tableFields1, ConHeading1, Whereclause1, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked Then
                cn.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            ' All four level grids must have data rows, or the function exits.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            ' Grid 4 (level 4) is handled like the MSR list. No ticks means all rows, and
            ' otherwise only ticked rows are used. Column 3 goes through Val, so non-numeric text
            ' becomes 0, and ticked rows with 12 and 7 give GrCode "12,7".
            NoCat = 0
            CountCheckLevel = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If (SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 1) = 1) Then
                    NoCat = 5
                    Exit For
                End If
            Next
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If (NoCat = 0 Or SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 1) = 1) Then
                    If GrCode = "" Then
                        GrCode = Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3))
                    Else
                        GrCode = GrCode & "," & Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3))
                    End If
                    CountCheckLevel = CountCheckLevel + 1
                End If
            Next
            ' The CountCheckLevel passed on is grid 4's full row count, header row included, not
            ' the number of rows collected above.
            CountCheckLevel = SK_FrmCusparty.MSHFlexGrid4.Rows
            If SK_FrmCusparty.Check1.Checked Then CategoryWise = 1 Else CategoryWise = 0

        End If

        ' The dialog is closed only after all of its grids have been read.
        SK_FrmCusparty.Close()

        ' DispRecord must have a row at the new DispStack and at least 24 columns, 0 to 23. Column
        ' 0 holds the report title joined with a "|PMS|3" tag, and the other columns hold the
        ' parameters as strings.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MSR Wise Target Achievement Report|PMS|" & 3
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = CStr(udate)
        DispRecord(DispStack, 6) = CStr(TDayUseReportDate)
        DispRecord(DispStack, 7) = CStr(GrCode)

        DispRecord(DispStack, 8) = CStr(tDate1)
        DispRecord(DispStack, 9) = CStr(TDate2)

        DispRecord(DispStack, 10) = CStr(Sk_Y_x2)
        DispRecord(DispStack, 11) = CStr(CategoryWise)

        DispRecord(DispStack, 12) = CStr(msrwisetarget)
        DispRecord(DispStack, 13) = CStr(msrurbantarget)
        DispRecord(DispStack, 14) = CStr(msrtargetflatrate)
        DispRecord(DispStack, 15) = CStr(msrtargetper)
        DispRecord(DispStack, 16) = CStr(msrtargetsalesofficerate)

        DispRecord(DispStack, 17) = CStr(msrtargetslabwise)
        DispRecord(DispStack, 18) = CStr(msrtargetratewise)
        DispRecord(DispStack, 19) = CStr(msrInvFlag)
        DispRecord(DispStack, 20) = CStr(Logic)
        DispRecord(DispStack, 21) = CStr(actrate)

        DispRecord(DispStack, 22) = CStr(msrNot)
        DispRecord(DispStack, 23) = CStr(CountCheckLevel)

        ' The report is run with the collected values before the result is built.
        Call SK_MSRWiseSalevsTarget_100210(Form11, constring, cdt1, cdt2, udate, TDayUseReportDate, GrCode, tDate1, TDate2, F_cdt2, Sk_Y_x2, CategoryWise, msrwisetarget, msrurbantarget, msrtargetflatrate, msrtargetper, msrtargetsalesofficerate, msrtargetslabwise, msrtargetratewise, msrInvFlag, Logic, actrate, msrNot, CountCheckLevel, LoginOperator)

        ' retval11 is not a local of this function. Key "1" holds the updated stack counter and
        ' key "2" holds the array with its new row.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function
End Class
