' Collects the options for a group-wise projection report and then runs it. It picks a
' month-aligned date range, from the company's financial year or a date dialog. It then shows a
' selection form for product groups, a rate column and an optional product-category filter. The
' chosen values go into the next row of DispRecord and are passed to Sk_PROJECTIONREPORT_100210.
' The new stack count and the record array are returned together in a ListDictionary. Each cancel
' or empty selection closes the connection and exits with no return value.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsMGTReportNet4

    Function Sk_PROJECTIONREPORT_100210_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String) As Object

        ' A failing statement is skipped and execution continues, so a failed query or grid read
        ' leaves its variable unchanged instead of stopping the method.
        On Error Resume Next

        Dim v As Object
        Dim op As Object
        Dim ashishes1 As Object
        Dim ashishes2 As Object
        Dim ASHISHES3 As Object
        Dim ASHISHES4 As Object
        Dim ASHISHES5 As Object
        Dim ASHISHES6 As Object
        Dim ASHISHES7 As Object
        Dim ASHISHES8 As Object
        Dim ASHISHES40 As Object
        Dim ASHISHES41 As Object
        Dim ASHISHES42 As Object
        Dim ASHISHES43 As Object
        Dim ASHISHES60 As Object
        Dim ASHISHES61 As Object
        Dim ASHISHES62 As Object
        Dim ASHISHES63 As Object
        Dim ASHISHES64 As String
        Dim ASHISHES98 As Object
        Dim ASHISHES116 As Object
        Dim ASHISHES121 As Object
        Dim ASHISHES123 As Object
        Dim ASHISHES124 As Object
        Dim ASHISHES132 As Object
        Dim ASHISHES133 As Object
        Dim ASHISHES134 As Object
        Dim ASHISHES135 As Object
        Dim ASHISHES136 As Object
        Dim ASHISHES136A As Object
        Dim ASHISHES136B As Object
        Dim ASHISHES136C As Object
        Dim ASHISHES137 As Object
        Dim gridRow As Object
        Dim rateColumn As Object

        Dim clsErrorLog As New clsPmsErrorLog
        Dim rsCompany As ADODB.Recordset
        Dim dbcon As New ADODB.Connection
        dbcon.Open(constring)
        ' cdt1 and cdt2 are not declared in this method, so they live at class level, and every
        ' later step reads them rather than the parameters.
        cdt1 = cddt1 : cdt2 = cddt2

        If UseReportDateUniv = False Then
            'RUN THE UNIVERSAL DATE DIALOG BOX
            rsCompany = New ADODB.Recordset
            ashishes1 = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(ashishes1, dbcon, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unassigned Date equals midnight of the minimum date, which is what
            ' CDate("12:00:00 AM") yields, so this test catches dates the caller never set and
            ' falls back to the company year range.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompany.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            rsCompany.Close()
            ' The dialog is shown whenever the universal date is not used; a return of 5 abandons
            ' the report.
            v = Sk_CallDateDialog(constring, 0) : If v = 5 Then dbcon.Close() : Exit Function
        Else
            'CHECK FOR CDT1 AND CDT2
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                ' With universal dates on, the dialog appears only if either date is missing.
                v = Sk_CallDateDialog(constring, 0) : If v = 5 Then dbcon.Close() : Exit Function
            End If
        End If

        ashishes2 = Format(cdt1, "MM/dd/yyyy")
        op = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        'PUT VALIDATIONS FOR CDT1 AND CDT2
        If IsDate(cdt1) = False Then dbcon.Close() : Exit Function
        If IsDate(cdt2) = False Then dbcon.Close() : Exit Function

        'CONVERSION OF USER DATES TO VERSION OF DATES ON MONTHLY BASIS
        ashishes3 = Format(cdt1, "MM")
        ASHISHES4 = Format(cdt1, "yyyy")
        ' Snaps the start back to day 1 of its month, so a start on the 15th becomes the 1st.
        cdt1 = DateSerial(CInt(ASHISHES4), CInt(ashishes3), 1)
        ashishes5 = Format(cdt2, "MM")
        ASHISHES6 = Format(cdt2, "yyyy")
        cdt2 = DateSerial(CInt(ASHISHES6), CInt(ashishes5), 1)
        ' Steps to the 1st of the following month and back one day, giving the true month end: 30
        ' or 31, and 28 or 29 in February.
        cdt2 = DateAdd("m", 1, cdt2)
        cdt2 = DateAdd("d", -1, cdt2)
        ' The formatted text is rebuilt from the snapped dates, and these strings are what the
        ' report receives.
        ashishes2 = Format(cdt1, "MM/dd/yyyy")
        op = Format(cdt2, "MM/dd/yyyy")

        ' Builds a short month-year label for the month before the range start.
        ashishes7 = DateAdd("m", -1, cdt1)
        ashishes8 = Format(ashishes7, "MMM yy")

        'INPUT PARAMETERS

        Dim rs1TimeDt As New ADODB.Recordset
        Dim rs1TimeDT2 As New ADODB.Recordset
        ashishes40 = "Select Distinct Groupname As Grp From Product order by Groupname"
        ashishes41 = "PRODUCT GROUP"

        ashishes42 = "3000"
        ASHISHES43 = "1"

        ' The six rate names are in the same order as the rate columns tested below for
        ' MSHFlexGrid2 rows 1 to 6.
        ashishes60 = "|SL|PURCHASE RATE,SALE RATE,TRADE RATE,INST RATE,MSR RATE,MRP RATE"

        ASHISHES61 = "SELECT"
        ASHISHES62 = "3000"
        ASHISHES63 = "1"

        ASHISHES121 = "ROUNDED AMT FIGURE"

        ASHISHES133 = "SELECT"
        ASHISHES134 = "3000"
        ASHISHES135 = "1"


        ' Any row in LevelProducts turns on the category-selection option on the form and enables
        ' the second dialog further down.
        rs1TimeDt.Open("Select * From LevelProducts", dbcon, ADODB.CursorTypeEnum.adOpenStatic)
        ashishes98 = rs1TimeDt.RecordCount
        rs1TimeDt.Close()
        If ashishes98 > 0 Then
            ASHISHES64 = "PRODUCT CATEGORY SELECTION"
        Else
            ASHISHES64 = ""
        End If

        Sk_LoadCusparty(ashishes40, 0, ashishes41, ashishes42, ASHISHES43, 1, dbcon, 0, "", ASHISHES64, ashishes60, 1, ASHISHES61, ASHISHES62, ASHISHES63, 2, dbcon, ASHISHES121, 1, ASHISHES133, ASHISHES134, ASHISHES135, 1, dbcon)

        ' A ticked reject box on the form cancels the whole report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then dbcon.Close() : Exit Function

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            dbcon.Close()
            Exit Function
        End If
        ashishes123 = 0
        ' Sets the flag to 5 if at least one group row has 1 in column 1.
        For gridRow = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(gridRow, 1) = 1 Then
                ashishes123 = 5
                Exit For
            End If
        Next
        ' If nothing was ticked, every group is taken; otherwise only ticked ones. With rows A
        ' ticked and B not, the list is 'A'; with neither ticked it is 'A','B'.
        For gridRow = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If ashishes123 = 0 Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(gridRow, 1) = 1) Then
                If ashishes124 = "" Then
                    ashishes124 = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(gridRow, 2) & "'"
                Else
                    ashishes124 = ashishes124 & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(gridRow, 2) & "'"
                End If
            End If
        Next
        ' Purchase rate is the default, and later checks overwrite earlier ones, so the last
        ' ticked row wins: rows 2 and 5 both ticked give msrRate.
        rateColumn = "First(Product.Purchaserate)"
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            rateColumn = "First(Product.Purchaserate)"

        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            rateColumn = "First(Product.SaleRate)"


        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then
            rateColumn = "First(Product.Traderate)"


        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(4, 1) = 1 Then
            rateColumn = "First(Product.InstRate)"

        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(5, 1) = 1 Then
            rateColumn = "First(Product.msrRate)"


        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(6, 1) = 1 Then
            rateColumn = "First(Product.Mrp)"

        End If
        ' Reads the single tick in MSHFlexGrid3 row 1 as a 1/0 flag.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            ASHISHES116 = 1
        Else
            ASHISHES116 = 0
        End If
        ' The category dialog runs only when LevelProducts has rows and the user ticked Check1 on
        ' the first form.
        If Val(ashishes98) > 0 And SK_FrmCusparty.Check1.Checked = True Then
            'CHECKING CONDITION 1
            ashishes40 = "Select Sname,Sno From ProdLevel1 Order By Sname" : ashishes41 = "CATEGORY-LEVEL1,NO" : ashishes42 = "3000,1" : ashishes43 = "1,1"

            'SECOND LEVEL
            ashishes60 = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname::2=1" : ASHISHES61 = "CATEGORY-LEVEL2,NO,Level1no" : ASHISHES62 = "3000,1,1" : ASHISHES63 = "1,1,1"

            'THIRD LEVEL
            ASHISHES121 = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname::2=1" : ASHISHES133 = "CATEGORY-LEVEL3,NO,Level2no" : ASHISHES134 = "3000,1,1" : ASHISHES135 = "1,1,1"

            'FOURTH LEVEL
            ASHISHES136 = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname::2=1" : ASHISHES136A = "CATEGORY-LEVEL4,NO,Level3no" : ASHISHES136B = "3000,1,1" : ASHISHES136C = "1,1,1"

            'LOAD THE COMMON PORTION Of THE CUSPARTY FORM
            Sk_LoadCusparty(ashishes40, 0, ashishes41, ashishes42, ASHISHES43, 1, dbcon, 0, "", "GROUP BY PRODUCT CATEGORY", ashishes60, 0, ASHISHES61, ASHISHES62, ASHISHES63, 1, dbcon, ASHISHES121, 0, ASHISHES133, ASHISHES134, ASHISHES135, 1, dbcon, ASHISHES136, 0, ASHISHES136A, ASHISHES136B, ASHISHES136C, 1, dbcon)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                dbcon.Close()
                Exit Function
            End If

            ' Each of the four category levels must have at least one data row, or the report is
            ' abandoned.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                dbcon.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                dbcon.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                dbcon.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                dbcon.Close()
                Exit Function
            End If
            ashishes123 = 0
            ' Same rule as for groups: any tick in level 4 restricts the selection to ticked rows.
            For gridRow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(gridRow, 1) = 1 Then
                    ashishes123 = 5
                    Exit For
                End If
            Next
            ' Builds an unquoted numeric list from column 3, so values 4 and 7 give 4,7; Val turns
            ' non-numeric text into 0.
            For gridRow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If ashishes123 = 0 Or (SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(gridRow, 1) = 1) Then
                    If ASHISHES137 = "" Then
                        ASHISHES137 = Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(gridRow, 3))
                    Else
                        ASHISHES137 = ASHISHES137 & "," & Val(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(gridRow, 3))
                    End If
                End If
            Next
            If SK_FrmCusparty.Check1.Checked = True Then
                ashishes132 = 1
            Else
                ashishes132 = 0

            End If
        End If
        ' The form is closed only after all grids have been read, since every selection above
        ' comes from its controls.
        SK_FrmCusparty.Close()
        dbcon.Close()

        ' DispStack is a local copy of the caller's value; the increased count reaches the caller
        ' only through the returned dictionary.
        DispStack = DispStack + 1
        ' Column 0 packs the report name, heading and report id separated by pipes; columns 1 to
        ' 10 keep the inputs so the same report can be run again from the stored record.
        DispRecord(DispStack, 0) = "Group Wise Projection Report|PMS|" & 3 'Report Name|Heading|Report id|Custom procedure
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = CStr(ashishes2)
        DispRecord(DispStack, 6) = CStr(op)
        DispRecord(DispStack, 7) = CStr(ASHISHES137)
        DispRecord(DispStack, 8) = CStr(rateColumn)
        DispRecord(DispStack, 9) = CStr(ashishes98)
        DispRecord(DispStack, 10) = CStr(ashishes124)
        ' Runs the report with the same values just stored in DispRecord.
        Sk_PROJECTIONREPORT_100210(Form11, constring, cdt1, cdt2, ashishes2, op, ASHISHES137, rateColumn, ashishes98, ashishes124, LoginOperator)
        ' Key "1" carries the new stack count and key "2" the record array, which is the same
        ' array object the caller passed in.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11


    End Function
End Class
