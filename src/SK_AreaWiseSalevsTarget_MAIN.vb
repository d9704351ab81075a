' Collects the settings for an area-wise sale against target report through the shared
' SK_FrmCusparty selection form, then runs AreaWiseSalevsTarget and records the run on a display
' stack. Control runs in this order: settle the date range, falling back to the company financial
' year; show a first dialog for invoice type, areas and options; show a second dialog for four
' product-category levels only when LevelProducts has rows; turn the ticks into lists; then hand
' everything to the report. cdt1, cdt2 and retval11 are not declared here and persist outside this
' method.
Imports ADODB

Partial Public Class PmsMGTReportNet4


#Region "Level Wise SaleTrp vs Target"

    ''' <summary>
    ''' Returns a ListDictionary with key "1" holding the incremented DispStack and key "2" the
    ''' DispRecord array. DispStack arrives ByVal, so this is the only way its new value reaches the
    ''' caller. Every early exit returns Nothing.
    ''' </summary>
    Function SK_AreaWiseSalevsTarget_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String _
                            , Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement, such as a failed query or a missing grid cell, is skipped and
        ' execution goes on, so the row-count checks below are what stop a bad run.
        On Error Resume Next
        Dim myadoconn As ADODB.Connection
        Dim agfromdate As String
        Dim agtodate As String
        Dim thisfromdate As Date
        Dim cusptables As String
        Dim cuspflds As String
        Dim cusptxts As String
        Dim cuspflds1 As String
        Dim cuspwhich1 As String
        Dim ReportsOn As String
        Dim cuspflds2 As String
        Dim cuspwhere2 As String
        Dim cuspflds3 As String
        Dim cuspwhere3 As String
        Dim cuspflds4 As String
        Dim cusptxts2 As String
        Dim cuspsel2 As String
        Dim cusptables4 As String
        Dim cuspflds5 As String
        Dim cusptxts4 As String
        Dim cuspsel4 As String
        Dim zone As Double
        Dim rscount As Double
        Dim addlesscaption As Double
        Dim zonelistid As String
        Dim prodlevellistid As String
        Dim targetitem As String
        Dim i As Integer

        Dim rsXML As String
        Dim errlog As New clsPmsErrorLog

        myadoconn = New ADODB.Connection
        myadoconn.Open(constring)
        ' Clears the output grid and captions so results from an earlier run are not left on
        ' screen.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2

        Dim reportheading As String

        Dim salestaxtype As String
        Dim Targetper As String


        ' An unset Date equals the default value that "12:00:00 AM" converts to, so a blank date
        ' and a non-date both take the company yearfrom and yearto here.
        If UseReportDateUniv = False Then
            Dim rsc As ADODB.Recordset
            rsc = New ADODB.Recordset
            rsXML = "SELECT yearfrom, yearto,prefix From company"
            rsc.Open(rsXML, myadoconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            If (Not IsDate(cdt1)) Or (cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2)) Or (cdt2 = "12:00:00 AM") Then
                cdt1 = rsc("yearfrom").Value
                CDate(cdt1).AddDays(-1)
                cdt2 = rsc("yearto").Value
                CDate(cdt1).AddDays(1)
                thisfromdate = rsc("yearfrom").Value
                CDate(cdt1).AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsc.Close()
            ' In this branch the date dialog always appears, and a result of 5 ends the run.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                myadoconn.Close()
                Exit Function
            End If
        Else
            ' With the universal report date, the dialog appears only when either date is missing.
            If (Not IsDate(cdt1)) Or (cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2)) Or (cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    myadoconn.Close()
                    Exit Function
                End If
            End If
        End If

        ' Month first, each part two digits, four-digit year. These strings go both to the report
        ' and into the display record.
        agfromdate = Format(cdt1, "MM/dd/yyyy")
        agtodate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim rscmf As ADODB.Recordset
        Dim rsprod As ADODB.Recordset
        rsprod = New ADODB.Recordset
        rscmf = New ADODB.Recordset

        ' Sets up the first dialog: the pipe-separated invoice types, the area list query with its
        ' caption and width, and the grouping options.
        cusptables = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        cuspflds = "SELECT"
        cusptxts = "3000"
        cuspflds1 = "1"
        cuspflds2 = "Select areaname From area Order By areaname"
        cuspflds3 = "AREA NAME"
        cusptxts2 = "3000"
        cuspsel2 = "1"
        cuspflds4 = "GROUP BY HQtr,HQtr SUB-TOTAL,AMOUNT IN QTY TOTAL"
        cuspwhere2 = "SELECT"
        cuspwhere3 = "3000"
        cuspwhich1 = "1"

        ' Only the row count of LevelProducts is used. It decides both the category heading and
        ' whether the category dialog can appear.
        rsprod.Open("Select * From LevelProducts", myadoconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        rscount = rsprod.RecordCount
        rsprod.Close()
        If rscount > 0 Then
            reportheading = "PRODUCT CATEGORY SELECTION"
        Else
            reportheading = ""
        End If


        Sk_LoadCusparty(cusptables, 1, cuspflds, cusptxts, cuspflds1, 1, myadoconn, 0, "LESS BY%", reportheading, cuspflds2, 0, cuspflds3, cusptxts2, cuspsel2, 1, myadoconn, cuspflds4, 1, cuspwhere2, cuspwhere3, cuspwhich1, 1, myadoconn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Area Wise Report ", "", "", False)

        ' Cancelling, or any grid left with only its header row, ends the run with nothing shown.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            myadoconn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            myadoconn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            myadoconn.Close()
            Exit Function
        End If
        ' From the first two option rows, only row 1 ticked gives 1, only row 2 ticked gives 2,
        ' and both or neither give 3.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                ReportsOn = 3
            Else
                ReportsOn = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                ReportsOn = 2
            Else
                ReportsOn = 3
            End If
        End If
        ' zone becomes 5 when at least one area is ticked. If none is, the next loop takes every
        ' row, so no ticks means all areas.
        zone = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                zone = 5
                Exit For
            End If
        Next i
        ' Builds a quoted, comma-separated list of the area names in column 2, for example
        ' 'East','West', in the form an SQL IN list takes.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If zone = 0 Or SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If zonelistid = "" Then
                    zonelistid = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                Else
                    zonelistid = zonelistid & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                End If
            End If
        Next i
        addlesscaption = Val(SK_FrmCusparty.Text1.Text)
        ' Rows 1 to 3 of the third grid each become 1 when ticked and 0 otherwise.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            targetitem = 1
        Else
            targetitem = 0
        End If

        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            salestaxtype = 1
        Else
            salestaxtype = 0
        End If

        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
            Targetper = 1
        Else
            Targetper = 0
        End If


        ' The category dialog appears only when LevelProducts has rows and Check1 is ticked.
        ' Otherwise prodlevellistid stays empty.
        If Val(rscount) > 0 And SK_FrmCusparty.Check1.Checked = True Then
            cusptables = "Select Sname,Sno From ProdLevel1 Order By Sname"
            cuspflds = "CATEGORY-LEVEL1,NO"
            cusptxts = "3000,1"
            cuspflds1 = "1,1"
            cuspflds2 = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname::2=1"
            cuspflds3 = "CATEGORY-LEVEL2,NO,Level1no"
            cusptxts2 = "3000,1,1"
            cuspsel2 = "1,1,1"

            cuspflds4 = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname::2=1"
            cuspwhere2 = "CATEGORY-LEVEL3,NO,Level2no"
            cuspwhere3 = "3000,1,1"
            cuspwhich1 = "1,1,1"

            cusptables4 = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname::2=1"
            cuspflds5 = "CATEGORY-LEVEL4,NO,Level3no"
            cusptxts4 = "3000,1,1"
            cuspsel4 = "1,1,1"
            Sk_LoadCusparty(cusptables, 0, cuspflds, cusptxts, cuspflds1, 1, myadoconn _
                    , 0, "", "", cuspflds2, 0, cuspflds3, cusptxts2, cuspsel2, 1, myadoconn, cuspflds4, 0, cuspwhere2 _
                    , cuspwhere3, cuspwhich1, 1, myadoconn, cusptables4, 0, cuspflds5, cusptxts4, cuspsel4, 1, myadoconn _
                    , "", 0, 0, 0, 0, 0, 0, 0, False, "Select Level Wise Report", "", "", False)

            ' In this second dialog all four grids must have data rows, or the run ends.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                myadoconn.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                myadoconn.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                myadoconn.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                myadoconn.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                myadoconn.Close()
                Exit Function
            End If
            ' zone is reused here for the level-4 category ticks. The area list is already built.
            zone = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                    zone = 5
                    Exit For
                End If
            Next i
            ' Takes column 3 of the level-4 rows through Val, so the list is unquoted numbers such
            ' as 4,12. The same rule applies: no ticks means every row.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If zone = 0 Or SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                    If prodlevellistid = "" Then
                        prodlevellistid = Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3))
                    Else
                        prodlevellistid = prodlevellistid & "," & Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3))
                    End If
                End If
            Next i
        End If

        ' The connection is closed before the report runs, and the report receives only the
        ' connection string.
        myadoconn.Close()

        ' Pushes this run onto the display stack. Slot 0 holds the title, a tag and 5 separated by
        ' pipes, and slots 1 to 10 hold most of the arguments given to AreaWiseSalevsTarget below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Target Achievement Report [Area]|" & "PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = agfromdate
        DispRecord(DispStack, 4) = agtodate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = reportheading
        DispRecord(DispStack, 8) = ReportsOn
        DispRecord(DispStack, 9) = zonelistid
        DispRecord(DispStack, 10) = prodlevellistid
        AreaWiseSalevsTarget(myform, constring, agfromdate, agtodate, cdt1, cdt2, reportheading, ReportsOn, zonelistid, prodlevellistid, LoginOperator, RptMenuPath, RptLegend, 0)


        ' A new retval11 replaces the previous one on each completed call.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

#End Region


End Class
