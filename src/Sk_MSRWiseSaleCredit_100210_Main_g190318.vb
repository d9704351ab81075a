' Gathers the options for a per-MSR sale and credit report and passes them to the report routine.
' It first settles a date range from the passed dates, the company's year bounds or a date dialog.
' It then fills the shared selection form SK_FrmCusparty through Sk_LoadCusparty and reads the
' ticks back from its grids into flags and comma-separated number lists. When product levels exist
' and the form's Check1 is ticked, the same form is shown a second time to collect a category
' list. The range becomes a list of quoted month labels, and all of it goes to
' Sk_MSRWiseSaleCredit_100210_g190318.
Partial Public Class PmsMGTReportNet4
    Public Sub Sk_MSRWiseSaleCredit_100210_Main_g190318(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)

        ' Because errors are resumed, a failed query or grid read leaves its variable unchanged
        ' and the method carries on instead of stopping.
        On Error Resume Next

        Dim sqlstring, fromDate, toDate, grid1Source, grid1Captions, grid1Widths, grid1Flags, grid2Source, grid2Captions, grid2Widths, grid2Flags, grid3Source, grid3Captions, grid3Widths, grid3Flags, cursorType As Object
        Dim levelCount, h_rprc, h_arng, i, msrList, h_round, h_asm, h_hqr, h_conv, grid4Source, grid4Captions, grid4Widths, grid4Flags, categoryList, h_rhamt, monthDate, lastDate, monthText, monthList As Object

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2


        Dim rsMGTR_MSRCredit As ADODB.Recordset
        Dim rsMGTR_MSRCredit2 As ADODB.Recordset
        Dim categoryTitle As String
        Dim rssqlQuery As ADODB.Recordset

PROC_100210_1:
        If UseReportDateUniv = False Then
            rssqlQuery = New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rssqlQuery.Open(sqlstring, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' If either end cannot be read as a date or is a bare midnight value, there is no
            ' range, so both ends fall back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rssqlQuery.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rssqlQuery.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rssqlQuery.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssqlQuery.Close()
            ' On this path the date dialog is always shown. cdt1 and cdt2 are read again below, so
            ' whatever they hold after this call is the range the report uses.
            Sk_CallDateDialog(constring, 0)
        Else
            ' When a shared report date is in use, the dialog appears only if either end is still
            ' missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If

        ' fromDate and toDate are fixed here as month/day/year strings and are passed on alongside
        ' the raw dates.
        fromDate = Format(cdt1, "MM/dd/yyyy")
        toDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Sub
        If Not IsDate(cdt2) Then Exit Sub

        rsMGTR_MSRCredit = New ADODB.Recordset
        rsMGTR_MSRCredit2 = New ADODB.Recordset

PROC_100210_2:
        ' Each grid is described by a source (a query or a fixed comma-separated list), captions,
        ' widths and flags. grid1 offers two sale kinds, grid2 lists the MSRs and grid3 holds four
        ' yes/no options.
        grid1Source = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        grid1Captions = "SELECT"
        grid1Widths = "3000"
        grid1Flags = "1"
        grid2Source = "Select msrname,msrno,pcode From msr Order By msrname"
        grid2Captions = "M.S.R NAME,NO,PCODE"
        grid2Widths = "3000,1,1"
        grid2Flags = "1,1,1"
        grid3Source = "ROUNDED AMT FIGURE,PRINT ASM NAME,PRINT HQR NAME,USE MSR-TO-MSR CONVERSION"
        grid3Captions = "SELECT"
        grid3Widths = "3500"
        grid3Flags = "1"

        ' A static cursor gives a real RecordCount. A nonzero count of LevelProducts rows turns on
        ' the category title in the form and later allows the category pass.
        rsMGTR_MSRCredit.Open("Select * From LevelProducts", cn, ADODB.CursorTypeEnum.adOpenStatic)
        levelCount = rsMGTR_MSRCredit.RecordCount
        rsMGTR_MSRCredit.Close()
        If levelCount > 0 Then
            categoryTitle = "PRODUCT CATEGORY SELECTION"
        Else
            categoryTitle = ""
        End If

        Sk_LoadCusparty(grid1Source, 1, grid1Captions, grid1Widths, grid1Flags, 1, cn, 0, "", categoryTitle, grid2Source, 0, grid2Captions, grid2Widths, grid2Flags, 1, cn, grid3Source, 1, grid3Captions, grid3Widths, grid3Flags, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

PROC_100210_3:

        ' A ticked reject box skips all reading and goes straight to closing the connection.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else

            ' A grid holding only its header row offers nothing to choose, so the report is
            ' abandoned.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Sub
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Sub

ZEP:
            ' A tick on row 1 alone gives h_rprc 1 and a tick on row 2 alone gives 2. Both ticked
            ' or neither ticked gives 3, so an empty choice is read as both.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    h_rprc = 3
                Else
                    h_rprc = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    h_rprc = 2
                Else
                    h_rprc = 3
                End If

            End If

            ' h_arng becomes 5 as soon as any MSR row is ticked. The next loop then keeps only
            ' ticked rows, while no ticks at all keeps every row.
            h_arng = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    h_arng = 5
                    Exit For
                End If
            Next
            ' For example, ticks on two rows whose third column holds 7 and 12 give msrList
            ' "7,12". Val turns non-numeric text into 0.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If h_arng = 0 Or SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If msrList = "" Then
                        msrList = CStr(Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)))
                    Else
                        msrList = msrList & "," & Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3))
                    End If
                End If
            Next

            ' Rows 1 to 4 of grid3 follow the order of grid3Source: rounding, ASM name, HQR name
            ' and MSR-to-MSR conversion.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                h_round = 1  'rounded amt figure
            Else
                h_round = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                h_asm = 1  'print asm name
            Else
                h_asm = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                h_hqr = 1   'print hqr name
            Else
                h_hqr = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(4, 1) = 1 Then
                h_conv = 1  'use msr to msr conversion
            Else
                h_conv = 0
            End If

ZPREPROD:
            ' The category pass runs only when levels exist and Check1 was ticked on the first
            ' form. Otherwise categoryList stays empty when it is passed on.
            If Val(levelCount) > 0 And SK_FrmCusparty.Check1.Checked = True Then
                grid1Source = "Select Sname,Sno From ProdLevel1 Order By Sname"
                grid1Captions = "CATEGORY-LEVEL1,NO"
                grid1Widths = "3000,1"
                grid1Flags = "1,1"
                grid2Source = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname::2=1"
                grid2Captions = "CATEGORY-LEVEL2,NO,Level1no"
                grid2Widths = "3000,1,1"
                grid2Flags = "1,1,1"
                grid3Source = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname::2=1"
                grid3Captions = "CATEGORY-LEVEL3,NO,Level2no"
                grid3Widths = "3000,1,1"
                grid3Flags = "1,1,1"
                grid4Source = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname::2=1"
                grid4Captions = "CATEGORY-LEVEL4,NO,Level3no"
                grid4Widths = "3000,1,1"
                grid4Flags = "1,1,1"

                ' The form is reused with four linked level grids. A reject or any empty grid here
                ' closes the connection and ends without a report.
                Sk_LoadCusparty(grid1Source, 0, grid1Captions, grid1Widths, grid1Flags, 1, cn, 0, "", "GROUP BY PRODUCT CATEGORY", grid2Source, 0, grid2Captions, grid2Widths, grid2Flags, 1, cn, grid3Source, 0, grid3Captions, grid3Widths, grid3Flags, 1, cn, grid4Source, 0, grid4Captions, grid4Widths, grid4Flags, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    cn.Close()
                    Exit Sub
                End If

                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Sub
                If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Sub
                If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then cn.Close() : Exit Sub
                If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then cn.Close() : Exit Sub

ZAREA:
                ' The same all-or-ticked rule used for MSRs applies here, built from the third
                ' column of the fourth level grid.
                h_arng = 0
                For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                        h_arng = 5
                        Exit For
                    End If
                Next
                For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If h_arng = 0 Or SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                        If categoryList = "" Then
                            categoryList = CStr(Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)))
                        Else
                            categoryList = categoryList & "," & Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3))
                        End If
                    End If

                Next
                If SK_FrmCusparty.Check1.Checked = True Then
                    h_rhamt = 1
                Else
                    h_rhamt = 0
                End If

            End If

            ' The form is closed only after every grid value needed has been read from it.
            SK_FrmCusparty.Close()

            ' For 15 Jan 2019 to 10 Mar 2019 the loop starts at 1 Jan and yields 'Jan 19','Feb
            ' 19','Mar 19', then stops when 1 Apr passes 10 Mar.
            monthDate = DateSerial(Year(cdt1), Month(cdt1), 1)
            lastDate = cdt2
            ' Months step from the first day of the start month, so every month the range touches
            ' is listed.
            Do While Not (monthDate > lastDate)
                monthText = Format(monthDate, "MMM yy")
                If monthList = "" Then
                    monthList = "'" & monthText & "'"
                Else
                    monthList = monthList & ",'" & monthText & "'"
                End If

                monthDate = DateAdd("m", 1, CDate(monthDate))
            Loop

            ' The month labels, the dates in both raw and string form, both number lists and the
            ' option flags are handed over together.
            Sk_MSRWiseSaleCredit_100210_g190318(Form11, constring, monthList, cdt1, cdt2, fromDate, toDate, categoryList, msrList, h_rprc, h_round, h_asm, h_hqr, h_conv, LoginOperator)
        End If
        ' This line is reached both after a report has run and after the first form was rejected.
        cn.Close()


    End Sub

End Class
