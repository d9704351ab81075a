' Sets up the "Overal Performance HQtr Target/Sale" report: it settles the report period, shows a
' selection dialog, and may show a second dialog for product category levels. The dialog's ticks
' become an invoice-type code, a quoted HQtr list, a rate choice and a product number list, which
' are passed to SK_SalevsTargetHQRWiseSub. The same arguments are pushed onto the caller's display
' stack, and retval11 returns the new stack depth and record array. Dates pass through the shared
' Module1.cdt1 and cdt2, and choices are read from the shared SK_FrmCusparty form after each
' SK_LoadCusparty call.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Imports ADODB
Imports System.math


Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Returns a ListDictionary: key 1 holds the incremented stack index and key 2 the record
    ''' array. It returns Nothing when a dialog is rejected or a grid comes back empty. DispStack is
    ''' passed by value, so the new depth reaches the caller only through this return.
    ''' </summary>
    Function SK_SalevsTargetHQRWise_MAIN _
                             (ByVal myform As Object, _
                             ByVal constring As String, _
                             ByVal UseReportDateUniv As Object, _
                             ByVal cddt1 As Date, _
                             ByVal cddt2 As Date, _
                             ByVal DispStack As Object, _
                             ByVal DispRecord As Object, _
                             ByVal LoginOperator As String, _
                             Optional ByVal RptMenuPath As String = "", _
                             Optional ByVal RptLegend As String = "", _
                             Optional ByVal letterformat As Integer = 0)


        ' Every failing statement is skipped and execution goes on. A failed connect, a missing
        ' grid row or a bad conversion does not stop the run, and later steps then work with
        ' default values.
        On Error Resume Next
        Dim WNO As Object
        Dim errlog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection

        cn.Open(constring)

        ' The target form's grid and captions are cleared before any dialog shows, so an early
        ' exit leaves the form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim sqlstr As String
        Dim kk As Date
        Dim cus1, cus2, cus4, cus5, Label4, Label5 As String
        Dim cusw4, cusw5 As String
        Dim plev1, plev2 As String
        Dim plevw1 As String
        Dim plevv3, plevv4 As String
        Dim T2 As String
        Dim cnst1 As String
        Dim SL1 As String
        Dim p As Double
        Dim Cla As String
        Dim SL2, P2, p1, p3 As String
        Dim T3 As String
        Dim T4, T5 As String
        Dim cel1, cel2 As String
        Dim fdt As String
        Dim xxx1, CntGrp As String
        Dim gg10, gg, gg2, gg1, gg3 As Double
        Dim gg20, price1, GrpByCat As Double

        Dim hcap As Long = 2000
        Dim defaultcolwid As Long = 1

        ' The dates are kept in Module1 fields, and cddt1 and cddt2 are re-read from them once the
        ' date dialog has run.
        Module1.cdt1 = cddt1

        Module1.cdt2 = cddt2

        Dim rsTmp As ADODB.Recordset
        If UseReportDateUniv = False Then
            rsTmp = New ADODB.Recordset

            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rsTmp.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic)


            ' Comparing with "12:00:00 AM" converts the string to a Date, and that matches a Date
            ' left at its default value. An unset start or end date therefore falls back to the
            ' company's yearfrom and yearto.
            If Not IsDate(CDate(Module1.cdt1)) Or CDate(Module1.cdt1) = "12:00:00 AM" Or (Not IsDate(CDate(Module1.cdt2)) Or CDate(Module1.cdt2) = "12:00:00 AM") Then
                Module1.cdt1 = CDate(rsTmp.Fields("yearfrom").Value)
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = CDate(rsTmp.Fields("yearto").Value)
                Module1.cdt1.AddDays(1)
                kk = CDate(rsTmp.Fields("yearfrom").Value)
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            rsTmp.Close()

            ' A result of 5 from the date dialog ends the run, and the connection is closed first.
            If SK_ModGlobal.Sk_CallDateDialog((constring), 0) = 5 Then cn.Close() : Exit Function
        Else
            ' When the caller supplies the dates, the dialog appears only if one of them is still
            ' unset.
            If Not IsDate(CDate(Module1.cdt1)) Or CDate(Module1.cdt1) = "12:00:00 AM" Or (Not IsDate(CDate(Module1.cdt2)) Or CDate(Module1.cdt2) = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog((constring), 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        Dim xstdt1, xstdt2 As String

        ' These MM/dd/yyyy strings go to the sub and into the stack record.
        xstdt1 = Format(Module1.cdt1, "MM/dd/yyyy")
        xstdt2 = Format(Module1.cdt2, "MM/dd/yyyy")

        cddt1 = CDate(Module1.cdt1)
        cddt2 = CDate(Module1.cdt2)

        T2 = Format(Module1.cdt1, "MM")
        T3 = Format(Module1.cdt1, "yyyy")
        ' cel1 is the first day of the month before the start month. For a January start,
        ' DateSerial turns month 0 into December of the previous year.
        cel1 = CStr(DateSerial(Val(T3), Val(T2) - 1, 1))
        cel1 = Date.Parse(cel1).ToString("MM/dd/yyyy")

        T4 = Format(Module1.cdt2, "MM")
        T5 = Format(Module1.cdt2, "yyyy")
        ' cel2 is the first day of the end month minus one day, which is the last day of the month
        ' before it. AddDays lands on 28, 29, 30 or 31 as the calendar needs.
        cel2 = CStr(DateSerial(Val(T5), Val(T4), 1).AddDays(-1))
        cel2 = Date.Parse(cel2).ToString("MM/dd/yyyy")

        ' These strings configure the first SK_LoadCusparty dialog: two invoice types, the
        ' district list from cnst1, six amount options in cus4 and eight rates in cusw4. The later
        ' row-by-row reads of MSHFlexGrid1 to 4 match these item counts.
        cus1 = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        SL1 = "SELECT"
        cus2 = "3000"
        plev1 = "1"
        cnst1 = "Select districtname From district Order By districtname"
        SL2 = "HQtr"
        P2 = "3000"
        p1 = "1"
        cus4 = "AMOUNT IN QTY TOTAL,ROUNDED AMT FIGURE,AMOUNT IN QTY-GROUP%,|SL|USE CURR INVENTORY(CUMM SEC),|SL|MONTH WISE SECONDARY CAL,WITH FREE QTY"
        Cla = "SELECT"
        cus5 = "3000"
        plev2 = "1"
        cusw4 = "|SL|TRANSACTED RATE,PURCHASE RATE,SALE RATE,MSR RATE,INST RATE,TRADE RATE,MRP,INVENTORY RATE"
        p3 = "SELECT"
        cusw5 = "3000"
        plevw1 = "1"

        Label4 = "Select Invoice Type / HQtr Wise Report"

        Dim rs988 As ADODB.Recordset
        Dim PROD As String
        rs988 = Nothing
        rs988 = New ADODB.Recordset
        rs988.Open("Select * From LevelProducts", cn, CursorTypeEnum.adOpenStatic)
        Dim cntLev As String

        ' With a static cursor, RecordCount gives the real row count. A non-zero count adds the
        ' category caption to the dialog and makes the category step possible later.
        cntLev = CStr(rs988.RecordCount)
        If Not IsNothing(rs988) Then
            If rs988.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs988.Close()
            End If
            rs988 = Nothing
        End If

        If cntLev > 0 Then
            Label5 = "PRODUCT CATEGORY SELECTION"
        Else
            Label5 = ""
        End If

        Call SK_LoadCusparty((cus1), 1, (SL1), (cus2), (plev1), 1, cn, 0, "LESS BY % ", (Label5), (cnst1), 0, (SL2), P2, (p1), 1, cn, (cus4), 1, (Cla), (cus5), (plev2), 1, cn, (cusw4), 1, (p3), (cusw5), (plevw1), 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, Label4, "", "", False)

        ' A rejected dialog skips the whole body and falls through to Exit Function, so the
        ' function returns Nothing.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then

        Else

            ' A grid holding only its header row leaves nothing to choose from, so the run stops.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If


            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            ' Rows 1 and 2 of MSHFlexGrid1 set p. Only the first ticked gives 1, only the second
            ' ticked gives 2, and both or neither give 3.
            If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
                    p = 3
                Else : p = 1
                End If
            Else
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
                    p = 2
                Else : p = 3
                End If
            End If

            plevv4 = CStr(0)
            ' plevv4 becomes 5 if any district row is ticked and otherwise stays 0. The next loop
            ' uses it to take only the ticked rows, or every row when none is ticked.
            For WNO = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(WNO, 1) = 1 Then
                    plevv4 = CStr(5)
                    Exit For
                End If
            Next

            ' Builds a quoted, comma-separated list from column 2. For rows A, B and C with only B
            ' ticked, the list is 'B'; with none ticked it is 'A','B','C'. plevv3 starts as
            ' Nothing, which VB treats as equal to "", so the first name starts the list.
            For WNO = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If plevv4 = 0 Or Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(WNO, 1) = 1 Then
                    If plevv3 = "" Then
                        plevv3 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix((WNO), 2) & "'"
                    Else
                        plevv3 = plevv3 & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix((WNO), 2) & "'"
                    End If
                End If
            Next


            xxx1 = CStr(Val(Sk_ModCusparty.SK_FrmCusparty.Text1.Text))

            CntGrp = CStr(0)

            ' Rows 1 to 6 of MSHFlexGrid3 follow the six amount options in cus4 and become 0/1
            ' flags.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                gg10 = 1
            Else
                gg10 = 0
            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                gg1 = 1
            Else
                gg1 = 0
            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                gg3 = 1
            Else
                gg3 = 0
            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(4, 1) = 1 Then
                gg2 = 1
            Else
                gg2 = 0
            End If

            ' Row 5 overrides row 4: when both are ticked, gg is 1 and gg2 is cleared.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(5, 1) = 1 Then
                gg = 1
                gg2 = 0
            Else
                gg = 0
            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(6, 1) = 1 Then
                gg20 = 1
            Else
                gg20 = 0
            End If

            ' Each ticked rate row overwrites price1, so the last ticked row of 1 to 8 wins, and
            ' price1 stays 0 if none is ticked. fdt is reassigned between the checks whatever is
            ' ticked, so the sub receives its final value, PRODUCT.SALERATE.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                price1 = 1
            End If

            fdt = "PRODUCT.PURCHASERATE"
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                price1 = 2
            End If
            fdt = "PRODUCT.PURCHASERATE"
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then
                price1 = 3
            End If
            fdt = "PRODUCT.SALERATE"
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(4, 1) = 1 Then
                price1 = 4
            End If
            fdt = "PRODUCT.MSRRATE"
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(5, 1) = 1 Then
                price1 = 5
            End If
            fdt = "PRODUCT.INSTRATE"
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(6, 1) = 1 Then
                price1 = 6
            End If
            fdt = "PRODUCT.TradeRATE"
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(7, 1) = 1 Then
                price1 = 7
            End If
            fdt = "PRODUCT.Mrp"
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(8, 1) = 1 Then
                price1 = 8
            End If

            fdt = "PRODUCT.SALERATE"
            ' The category step runs only when LevelProducts has rows and Check1 was ticked in the
            ' first dialog. It reuses the same variables to configure a four-level category picker
            ' on the same form.
            If Val(cntLev) > 0 And Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
                cus1 = "Select Sname,Sno From ProdLevel1 Order By Sname"
                SL1 = "CATEGORY-LEVEL1,NO"
                cus2 = "3000,1"
                plev1 = "1,1"
                cnst1 = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname 2=1"
                SL2 = "CATEGORY-LEVEL2,NO,Level1no"
                P2 = "3000,1,1"
                p1 = "1,1,1"
                cus4 = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname 2=1"
                Cla = "CATEGORY-LEVEL3,NO,Level2no"
                cus5 = "3000,1,1"
                plev2 = "1,1,1"
                cusw4 = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname 2=1"
                p3 = "CATEGORY-LEVEL4,NO,Level3no"
                cusw5 = "3000,1,1"
                plevw1 = "1,1,1"
                Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True
                Call SK_LoadCusparty((cus1), 0, (SL1), (cus2), (plev1), 1, cn, 0, "", "GROUP BY PRODUCT CATEGORY", (cnst1), 0, (SL2), P2, (p1), 1, cn, (cus4), 0, (Cla), (cus5), (plev2), 1, cn, (cusw4), 0, (p3), (cusw5), (plevw1), 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


                ' A reject or an empty grid in this second dialog ends the run, with the
                ' connection closed.
                If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
                    cn.Close()
                    Exit Function
                End If

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    cn.Close()
                    Exit Function
                End If

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                    cn.Close()
                    Exit Function
                End If

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                    cn.Close()
                    Exit Function
                End If

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                    cn.Close()
                    Exit Function
                End If

                plevv4 = CStr(0)
                CntGrp = CStr(0)
                For WNO = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(WNO, 1) = 1 Then
                        plevv4 = CStr(5)
                        Exit For
                    End If
                Next

                ' PROD collects the Val of column 3 for the ticked MSHFlexGrid4 rows, or for all
                ' rows when none is ticked. Ticked rows numbered 4 and 9 give "4,9", and a
                ' non-numeric cell adds 0.
                For WNO = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If plevv4 = 0 Or Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(WNO, 1) = 1 Then
                        If PROD = "" Then
                            PROD = Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(WNO, 3))
                        Else
                            PROD = PROD & "," & Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(WNO, 3))
                        End If
                        CntGrp = CntGrp + 1
                    End If
                Next
                ' The count from the loop is replaced by the grid's row count, which includes the
                ' header row. CntGrp is therefore one more than the number of category rows.
                CntGrp = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Rows
                If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked Then
                    GrpByCat = 1
                Else
                    GrpByCat = 0
                End If
            End If
            ' The dialog form is closed only after every grid on it has been read.
            Sk_ModCusparty.SK_FrmCusparty.Close()

            ' The record at the new index holds a title ending in |PMS|5 in slot 0, followed by
            ' the sub's arguments in call order. DispRecord is an array, so the caller sees these
            ' writes directly.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Overal Performance HQtr Target/Sale|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = xstdt1
            DispRecord(DispStack, 4) = xstdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(p)
            DispRecord(DispStack, 8) = plevv3
            DispRecord(DispStack, 9) = fdt
            DispRecord(DispStack, 10) = CStr(price1)
            DispRecord(DispStack, 11) = PROD
            DispRecord(DispStack, 12) = CntGrp
            DispRecord(DispStack, 13) = CStr(GrpByCat)


            ' The sub produces the report from the settled dates, the code p, the HQtr list, the
            ' rate choice and the category data.
            Call SK_SalevsTargetHQRWiseSub(myform, (constring), xstdt1, xstdt2, cdt1, cdt2, p, plevv3, fdt, price1, PROD, CntGrp, GrpByCat, LoginOperator, RptMenuPath, RptLegend, letterformat)


            ' retval11 is emptied and then replaced with a new ListDictionary, whose keys 1 and 2
            ' carry the stack index and the record array back to the caller.
            retval11.Clear()
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            cn.Close()

            Return retval11
        End If
        Exit Function
    End Function

End Class
